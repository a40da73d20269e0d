/*
 * Fetches the key-protect and key-unprotect certificates from the licensing service with the
 * installed API key, and mirrors them into a database cache table. The cache is read only when the
 * service cannot be reached, and then only rows passing the not-stale specification built from
 * licenseCacheTimeInSeconds are used. A successful fetch replaces the whole cache. Both cache
 * paths first check the table's existence through a raw SQL Server catalog query, and skip caching
 * or return nothing when it is absent or the check fails. The certificates, wherever they came
 * from, go to the mapper together with the API key.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.CertificateCache;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Design;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Repositories.ProtectionCertificate;

/// <summary>
/// Remote repository that directs to the licensing server
/// </summary>
[ExcludeFromCodeCoverage]
public class LicensingServerKeyProtectionCertificateRepository : IRemoteKeyProtectionCertificateRepository
{
    private readonly ILicenseAPIKeyProvider apiKeyProvider;
    private readonly ILicenseServiceClient client;
    private readonly IEncryptionCertificateMapper<EncryptionCertificates, ProtectionCertificates> encryptionCertificatesMapper;
    private readonly ILoggerFactory loggerFactory;
    private ILogger<LicensingServerKeyProtectionCertificateRepository> logger;
    private readonly IDatabaseHelper databaseHelper;
    /// <summary>
    /// The 86400-second (24-hour) default applies only when the LicensingApiSettings section is
    /// absent; a present section overrides it with whatever value it binds, including zero.
    /// </summary>
    private readonly int licenseCacheTimeInSeconds = 86400;

    public LicensingServerKeyProtectionCertificateRepository(
        ILicenseAPIKeyProvider apiKeyProvider,
        ILicenseServiceClient client,
        IEncryptionCertificateMapper<EncryptionCertificates, ProtectionCertificates> encryptionCertificatesMapper,
        IConfiguration config,
        IDatabaseHelper databaseHelper,
        ILoggerFactory loggerFactory)
    {
        this.apiKeyProvider = apiKeyProvider;
        this.client = client;
        this.encryptionCertificatesMapper = encryptionCertificatesMapper;
        this.databaseHelper = databaseHelper;
        this.loggerFactory = loggerFactory;
        this.logger = loggerFactory.CreateLogger<LicensingServerKeyProtectionCertificateRepository>();

        var licensingApiSettings = config.GetSection(nameof(LicensingApiSettings)).Get<LicensingApiSettings>();
        if (licensingApiSettings != null)
        {
            this.licenseCacheTimeInSeconds = licensingApiSettings.LicenseCacheTimeInSeconds;
        }
    }

    public async Task<ProtectionCertificates> GetCertificates()
    {
        // Checked before any network or database work, so with no key installed neither the
        // service nor the cache is consulted.
        if (!apiKeyProvider.IsSet())
        {
            throw new LicenseNotInstalledException();
        }

        var apiKey = apiKeyProvider.GetAPIKey();
        EncryptionCertificates encryptionCertificates = null;

        var certificatesFromClient = false;
        try
        {
            encryptionCertificates = await client.GetEncryptionCertificates(apiKey);
            certificatesFromClient = true;
        }
        catch (LicensingApiConnectivityException ex)
        {
            logger.LogWarning($"{ex.Message} Checking for cached certificates.");

            encryptionCertificates = GetCachedEncryptionCertificates();
        }

        // Null here covers a null reply from the service as well as an empty fallback: the table
        // is missing, the check failed, or no usable non-stale rows were found. All of these end
        // in the same exception.
        if (encryptionCertificates == null)
        {
            throw new LicensingApiException("No certificates were returned by the licensing server");
        }

        // The cache is rewritten only with data fresh from the service, so a fallback read never
        // renews the LastSync of cached rows.
        if (certificatesFromClient)
        {
            CacheCertificates(encryptionCertificates);
        }

        // The API key reaches the mapper as the password of a NetworkCredential with an empty user
        // name.
        var nc = new NetworkCredential(string.Empty, apiKey);
        return this.encryptionCertificatesMapper.Map(encryptionCertificates, nc);
    }

    /// <summary>
    /// Returns null unless the table exists and holds one non-stale key-protect row and at least
    /// one non-stale key-unprotect row. SingleOrDefault throws if more than one non-stale
    /// key-protect row matches. Each cached row becomes a certificate carrying only its Encoded
    /// text.
    /// </summary>
    private EncryptionCertificates GetCachedEncryptionCertificates()
    {
        var contextFactory = new FoxCentralContextFactory(databaseHelper);
        using (var dbContext = contextFactory.CreateDbContext(null))
        {
            if (!this.CheckIfTableExists(dbContext))
            {
                return null;
            }

            var keyProtectCertPlace = dbContext.CertificateCache.SingleOrDefault(new CertificateCacheHasCertificateTypeSpecification(CertificateType.KeyProtect).And(new CertificateCacheIsNotStaleSpecification(this.licenseCacheTimeInSeconds)));

            if (keyProtectCertPlace == null)
            {
                return null;
            }
            // The query is deferred, so it runs against the database once for Any and again for
            // the foreach.
            var keyUnProtectPlaces = dbContext.CertificateCache.Where(new CertificateCacheHasCertificateTypeSpecification(CertificateType.KeyUnprotect).And(new CertificateCacheIsNotStaleSpecification(this.licenseCacheTimeInSeconds)));
            if (!keyUnProtectPlaces.Any())
            {
                return null;
            }

            var certificates = new EncryptionCertificates
            {
                KeyProtectCertificate = new EncryptionCertificate
                {
                    Encoded = keyProtectCertPlace.Certificate,
                },
                KeyUnprotectCertificates = []
            };

            foreach (var keyUnprotectPlace in keyUnProtectPlaces)
            {
                certificates.KeyUnprotectCertificates.Add(
                    new EncryptionCertificate
                    {
                        Encoded = keyUnprotectPlace.Certificate,
                    });
            }

            return certificates;
        }
    }

    /// <summary>
    /// Clears the whole table and refills it in one SaveChanges, so after success it holds only the
    /// latest set, each row stamped with the current UTC time. When the table is missing, nothing
    /// is cleared or written.
    /// </summary>
    private void CacheCertificates(EncryptionCertificates encryptionCertificates)
    {
        var contextFactory = new FoxCentralContextFactory(databaseHelper);
        using (var dbContext = contextFactory.CreateDbContext(null))
        {
            if (!this.CheckIfTableExists(dbContext))
            {
                return;
            }

            dbContext.CertificateCache.RemoveRange(dbContext.CertificateCache);

            // The key-protect row is written only when its encoded text is non-blank, while a
            // key-unprotect row is written for every entry without that check.
            if (encryptionCertificates.KeyProtectCertificate != null && !string.IsNullOrWhiteSpace(encryptionCertificates.KeyProtectCertificate.Encoded))
            {
                var protectCertificate = new CertificateCache
                {
                    Certificate = encryptionCertificates.KeyProtectCertificate.Encoded,
                    CertificateType = CertificateType.KeyProtect,
                    LastSync = DateTime.UtcNow
                };

                dbContext.CertificateCache.Add(protectCertificate);
            }

            // The Select is lazy, so each row's LastSync is taken at the moment the foreach below
            // enumerates it.
            var unProtectCertificates = encryptionCertificates.KeyUnprotectCertificates.Select(keyUnprotectCertificate => new CertificateCache
            {
                Certificate = keyUnprotectCertificate.Encoded,
                CertificateType = CertificateType.KeyUnprotect,
                LastSync = DateTime.UtcNow,
            });

            foreach (var unProtectCert in unProtectCertificates)
            {
                dbContext.CertificateCache.Add(unProtectCert);
            }

            dbContext.SaveChanges();
        }
    }

    /// <summary>
    /// Returns true only when the database accepts a connection and sys.tables lists a dbo table
    /// with the entity's mapped name. Any exception is logged as a warning and counts as absent,
    /// which turns both cache paths into no-ops.
    /// </summary>
    private bool CheckIfTableExists(DbContext dbContext)
    {
        var exists = false;
        try
        {
            var tableName = dbContext.Model.FindEntityType(typeof(CertificateCache)).GetTableName();
            if (dbContext.Database.CanConnect())
            {
                var connection = dbContext.Database.GetDbConnection();
                // Opens the context's own connection only when it is closed, so the raw ADO.NET
                // command can run on it.
                if (connection.State.Equals(System.Data.ConnectionState.Closed))
                {
                    connection.Open();
                }

                using (var command = connection.CreateCommand())
                {
                    command.CommandText = "SELECT 1 FROM sys.tables AS T INNER JOIN sys.schemas AS S ON T.schema_id = S.schema_id WHERE S.Name = 'dbo' AND T.Name = @tableName";
                    var tableNameParameter = command.CreateParameter();
                    tableNameParameter.ParameterName = "@tableName";
                    tableNameParameter.Value = (object)tableName ?? DBNull.Value;
                    command.Parameters.Add(tableNameParameter);
                    exists = command.ExecuteScalar() != null; // returns 1 == table exists, NULL == doesn't exist
                }
            }
        }
        catch (Exception ex)
        {
            this.logger.LogWarning($"Error while validating database: {ex.Message}");
        }
        return exists;
    }
}
