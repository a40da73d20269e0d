using Microsoft.AspNetCore.DataProtection.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Encryption;

/// <summary>
/// Keys database: holds the data protection keys (PersistKeysToDbContext).
/// </summary>
public class KeysContext : DbContext, IDataProtectionKeyContext
{
    public KeysContext(DbContextOptions<KeysContext> options) : base(options)
    {
    }

    public DbSet<DataProtectionKey> DataProtectionKeys { get; set; } = null!;
}
