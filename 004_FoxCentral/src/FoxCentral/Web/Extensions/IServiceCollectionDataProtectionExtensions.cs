using FoxCentral.Infrastructure;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Encryption;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Extensions;
using FoxCentral.Infrastructure.Factories;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Job;

using Microsoft.AspNetCore.DataProtection;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

using System;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

using Microsoft.Extensions.Logging;

namespace FoxCentral.Web.Extensions
{
  public static class IServiceCollectionDataProtectionExtensions
  {
    /// <summary>
    /// Adds the data protection certificate for use during DEV and TEST environments.
    /// </summary>
    /// <param name="services">IServiceCollection provided by Start base class</param>
    public static void AddDevelopmentDataProtection(this IServiceCollection services)
    {
      // Keys are stored in the database and wrapped with a certificate embedded in the assembly,
      // matched by its resource-name suffix.
      var builder = services.AddDataProtection().PersistKeysToDbContext<KeysContext>();
      var currentAssembly = Assembly.GetExecutingAssembly();
      var embeddedCertResourceName = currentAssembly.GetManifestResourceNames().FirstOrDefault(str => str.EndsWith("EncryptionCert.pfx"));

      // If no resource matches, the name is null, and GetManifestResourceStream throws before the
      // null check below.
      using var encryptionCertificateStream = currentAssembly.GetManifestResourceStream(embeddedCertResourceName);
      using var certStream = new System.IO.MemoryStream();

      if (encryptionCertificateStream == null)
      {
        throw new ArgumentException("Cannot find encryption certificate in assembly");
      }

      encryptionCertificateStream.CopyTo(certStream);

      var encryptionCertificate = new X509Certificate2(certStream.ToArray());

      builder.ProtectKeysWithCertificate(encryptionCertificate);
    }

    /// <summary>
    /// Adds the data protection certificate.
    /// </summary>
    /// <param name="services">IServiceCollection provided by Start base class</param>
    /// <param name="configuration">configuration to base setup from</param>
    public static async Task<bool> AddDataProtection(this IServiceCollection services, IConfiguration configuration, ILoggerFactory loggerFactory)
    {
      ProtectionCertificateFactory protectionCertificateFactory = new ProtectionCertificateFactory(configuration);
      ProtectionCertificates certificates = await protectionCertificateFactory.GetCertificate(loggerFactory);

      // With a null result, the comparison is false and the check passes; the null then fails
      // later when the certificate is used.
      if (certificates?.KeyUnprotectCertificates.Count < 1)
      {
        throw new ManagedCertificateException("No protection certificates have been found");
      }

      var registryPathConfiguration = configuration.GetSection(nameof(RpaRegistryPathConfiguration)).Get<RpaRegistryPathConfiguration>();
      var databaseHelper = new DatabaseHelper(new SqlConfigurationProvider(), new RegistryHelper(registryPathConfiguration, new RegistryWrapper(), new ProductKeyProvider()), loggerFactory, configuration);
      var mireNixContextFactory = new FoxCentralContextFactory(databaseHelper);
      // A context built by hand is used because the DI container has not been built yet at this
      // point.
      var mireNixContext = mireNixContextFactory.CreateDbContext(null);

      try
      {
        var botflowCount = 0;
        var shouldSetApplicationName = false;
        // The Jobs table is checked first so that a database that is not yet migrated does not
        // throw on the count query.
        if (CheckIfJobsTableExists(mireNixContext))
        {
          botflowCount = await mireNixContext.Jobs.Where(new JobIsNotDeletedSpecification()).CountAsync();

          if (CheckIfUseApplicationNameColumnExists(mireNixContext))
          {
            // On a table with no rows, FirstOrDefaultAsync gives false.
            shouldSetApplicationName = await mireNixContext.ApplicationState.Select(applicationState => applicationState.UseApplicationName).FirstOrDefaultAsync();
          }
        }

        var builder = services.AddDataProtection().PersistKeysToDbContext<KeysContext>();
        builder.ProtectKeysWithCertificate(certificates.KeyProtectCertificate)
          .UnprotectKeysWithAnyCertificate(certificates.KeyUnprotectCertificates.ToArray());

        if (!shouldSetApplicationName && botflowCount == 0)
        {
          // NOTE:: .SetApplicationName() must be called after .ProtectKeysWithCertificate() or it causes data protection exceptions when querying the database.
          builder.SetApplicationName("RpaCentral");
          // Clean state indicator. 
          // Setting this value indicates that when data protection has been migrated
          // to use the new application name of "RpaCentral" that the UseApplicationName database
          // flag should be set to true to show that data protection in the database was set correctly.
          // The flag should NEVER be set to true in this code if the application name is anything except "RpaCentral."
          return true;
        }
        if (shouldSetApplicationName)
        {
          builder.SetApplicationName("RpaCentral");
          return false;
        }

        // Building a temporary provider reads the default discriminator. That default comes from
        // the content root path, so a trailing separator is trimmed to keep the name stable.
        var provider = services.BuildServiceProvider();
        var dataProtectionOptions = provider.GetService<IOptions<DataProtectionOptions>>();
        string appName = dataProtectionOptions.Value.ApplicationDiscriminator;
        var appNameDisregardingEndingCharacters = appName.TrimEnd(System.IO.Path.DirectorySeparatorChar);

        builder.SetApplicationName(appNameDisregardingEndingCharacters);

        return false;
      }
      finally
      {
        // This runs on every return path, including the early returns.
        mireNixContext?.Dispose();
      }
    }

    /// <summary>
    /// Throws when the database cannot be reached or the query fails on SQL Server; only the dbo
    /// schema is searched.
    /// </summary>
    private static bool CheckIfJobsTableExists(DbContext dbContext)
    {
      var tableExists = false;
      try
      {
        var tableName = dbContext.Model.FindEntityType(typeof(Job))!.GetTableName();
        if (dbContext.Database.CanConnect())
        {
          var connection = dbContext.Database.GetDbConnection();
          if (connection.State.Equals(System.Data.ConnectionState.Closed))
          {
            connection.Open();
          }
          using var command = connection.CreateCommand();
          command.CommandText =
            "SELECT 1 FROM sys.tables AS T INNER JOIN sys.schemas AS S ON T.schema_id = S.schema_id WHERE S.Name = 'dbo' AND T.Name = @tableName";
          var tableNameParameter = command.CreateParameter();
          tableNameParameter.ParameterName = "@tableName";
          tableNameParameter.Value = (object?)tableName ?? DBNull.Value;
          command.Parameters.Add(tableNameParameter);
          tableExists = command.ExecuteScalar() != null;
        }
        else
        {
          throw new InvalidOperationException("Cannot connect to the database");
        }
      }
      // PostgreSQL has no sys.tables, so there the query fails and reads as no Jobs table.
      catch (System.Data.Common.DbException) when (dbContext.Database.IsNpgsql()) { }
      catch (Exception ex)
      {
        throw new InvalidOperationException("Unable to determine whether the Jobs table exists", ex);
      }

      return tableExists;
    }

    /// <summary>
    /// COL_LENGTH returns NULL when the column is missing, so a non-null value means the column
    /// exists.
    /// </summary>
    private static bool CheckIfUseApplicationNameColumnExists(DbContext dbContext)
    {
      var columnExists = false;
      try
      {
        if (dbContext.Database.CanConnect())
        {
          var connection = dbContext.Database.GetDbConnection();
          if (connection.State.Equals(System.Data.ConnectionState.Closed))
          {
            connection.Open();
          }
          using var command = connection.CreateCommand();
          command.CommandText =
            $@"SELECT COL_LENGTH('ApplicationState', 'UseApplicationName');";
          using var reader = command.ExecuteReader();
          if (reader.Read())
          {
            columnExists = !reader.IsDBNull(0);
          }
        }
      }
      catch (Exception) { }

      return columnExists;
    }
  }
}
