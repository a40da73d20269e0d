/*
 * Builds, checks and resolves connection strings for the two application databases, RPACentralWeb
 * and RPACentralKeys, on SQL Server or, where the configuration picks it, PostgreSQL. The
 * constructor reads the provider choice once and passes it to each static helper, so the instance
 * methods build, parse and open connections in that database's form. The static entry points take
 * the SQL Server form instead. Validation has two stages: ValidateConnectionStrings only parses
 * the strings and checks server and database names, while ValidateSqlConnection opens a real
 * connection and then queries the user's permissions. GetDbConnectionString uses the registry's
 * SQL configuration mode to choose between a caller's default string and strings from stored
 * credentials.
 */
using FoxCentral.Infrastructure.Common.Autofac;
using FoxCentral.Infrastructure.Common.Constants;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Npgsql;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Common.Helpers
{
    public class DatabaseHelper : IDatabaseHelper
    {
        /// <summary>
        /// Created from the injected factory; only connection failures in ValidateSqlConnection are
        /// logged through it.
        /// </summary>
        private readonly ILogger<DatabaseHelper> logger;
        /// <summary>
        /// Source of the stored connection strings and server credentials that
        /// GetDbConnectionString uses in advanced mode.
        /// </summary>
        private readonly ISqlConfigurationProvider sqlConfigurationProvider;
        /// <summary>
        /// Reads the SQL configuration mode, which decides whether GetDbConnectionString returns
        /// the caller's default or stored values.
        /// </summary>
        private readonly IRegistryHelper registryHelper;
        // DatabaseProvider, the setting the contexts read: PostgreSQL's connections and permissions where it picks PostgreSQL.
        private readonly bool postgreSql;

        /// <summary>
        /// Every dependency except the configuration is required and throws ArgumentNullException
        /// when null; a null configuration leaves the helper on SQL Server, since IsPostgreSql
        /// never matches a null setting.
        /// </summary>
        public DatabaseHelper(
            ISqlConfigurationProvider sqlConfigurationProvider,
            IRegistryHelper registryHelper,
            ILoggerFactory loggerFactory,
            IConfiguration configuration = null)
        {
            // Read once here, so a later change to the DatabaseProvider setting has no effect on
            // this instance.
            this.postgreSql = DbOptionUtil.IsPostgreSql(configuration);
            this.sqlConfigurationProvider = sqlConfigurationProvider ?? throw new ArgumentNullException(nameof(sqlConfigurationProvider));
            this.registryHelper = registryHelper ?? throw new ArgumentNullException(nameof(registryHelper));
            // The factory is only needed to create the typed logger and is not kept.
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.logger = loggerFactory.CreateLogger<DatabaseHelper>();
        }

        /// <inheritdoc/>
        public string BuildConnectionString(string serverName, string dbName, string username, string password)
        {
            // Every part is required; a blank value in any of them throws rather than producing a
            // partial string.
            if (string.IsNullOrWhiteSpace(serverName) || string.IsNullOrWhiteSpace(dbName) ||
                string.IsNullOrWhiteSpace(username) || string.IsNullOrWhiteSpace(serverName) || string.IsNullOrWhiteSpace(password))
            {
                throw new ArgumentException("Not enough information to build a connection string.");
            }

            // PostgreSQL strings use Npgsql's keywords, so the same four inputs give different
            // text for each provider.
            if (postgreSql)
            {
                return new NpgsqlConnectionStringBuilder { Host = serverName, Database = dbName, Username = username, Password = password }.ConnectionString;
            }

            // For example, server "db01", database "RPACentralWeb", user "app" and password "pw"
            // give a string with Data Source=db01 and Initial Catalog=RPACentralWeb plus the user
            // and password entries.
            var builder = new SqlConnectionStringBuilder
            {
                DataSource = serverName,
                InitialCatalog = dbName,
                UserID = username,
                Password = password,
            };

            return builder.ConnectionString;
        }

        /// <inheritdoc/>
        public SqlConnectionTestResultDto ValidateConnectionStrings(string rpacWebConnectionString, string rpacKeysConnectionString)
        {
            // Both entry points share one static implementation; the instance one reads the
            // strings in the configured database's form.
            return ValidateConnectionStringsPrivate(rpacWebConnectionString, rpacKeysConnectionString, postgreSql);
        }

        /// <inheritdoc/>
        public static SqlConnectionTestResultDto ValidateConnectionStringsStatic(string rpacWebConnectionString, string rpacKeysConnectionString)
        {
            // Takes the default provider flag of false, so strings are always parsed as SQL Server
            // strings here, whatever the configuration says.
            return ValidateConnectionStringsPrivate(rpacWebConnectionString, rpacKeysConnectionString);
        }

        /// <inheritdoc/>
        public async Task<DatabaseValidationResult> ValidateSqlConnection(string connectionString)
        {
            // Passes this helper's own logger and provider flag, so failures are logged and
            // PostgreSQL strings open an Npgsql connection.
            return await ValidateSqlConnection(connectionString, this.logger, postgreSql);
        }

        /// <inheritdoc/>
        public string GetDbConnectionString(string connectionStringName, string defaultConnectionString)
        {
            // Both arguments are checked before the registry is read, so even in advanced mode the
            // default string must be non-blank.
            if (string.IsNullOrWhiteSpace(connectionStringName))
            {
                throw new ArgumentException("'connectionStringName' cannot be null or whitespace.", nameof(connectionStringName));
            }

            if (string.IsNullOrWhiteSpace(defaultConnectionString))
            {
                throw new ArgumentException("'defaultConnectionString' cannot be null or whitespace.", nameof(defaultConnectionString));
            }

            // The mode comes from the registry, where a product key turns an unset mode into
            // Basic; only Advanced consults stored credentials.
            var sqlConfig = registryHelper.GetSqlConfiguration();
            if (sqlConfig == SqlConfiguration.Advanced)
            {
                // Name matching ignores case, so "foxcentraldb" selects the web database just as
                // FoxCentralDb does.
                if (connectionStringName.Equals(DbConnectionStringNames.FoxCentralDb, StringComparison.CurrentCultureIgnoreCase))
                {
                    // Stored full connection strings take priority; only when they are not both
                    // set is a string built from the stored server name, user and password.
                    if (sqlConfigurationProvider.IsRpacDbConnectionStringsSet())
                    {
                        return sqlConfigurationProvider.GetRpacDbConnectionStrings().rpacWebConnectionString;
                    }

                    // The database name given here is the one ValidateConnectionStrings demands
                    // for the web string, so built strings pass that check.
                    return GetConnectionStringFromServerInfo("RPACentralWeb");
                }
                else if (connectionStringName.Equals(DbConnectionStringNames.FoxCentralKeysDb, StringComparison.CurrentCultureIgnoreCase))
                {
                    if (sqlConfigurationProvider.IsRpacDbConnectionStringsSet())
                    {
                        return sqlConfigurationProvider.GetRpacDbConnectionStrings().rpacKeysConnectionString;
                    }

                    // The same fallback for the keys database, built with the database name
                    // RPACentralKeys.
                    return GetConnectionStringFromServerInfo("RPACentralKeys");
                }
                else
                {
                    // In advanced mode, any name other than the two in DbConnectionStringNames is
                    // rejected instead of falling back to the default.
                    throw new InvalidOperationException("Invalid connection string name.");
                }
            }
            else
            {
                // Basic and NotSet both reach here and return the caller's default string
                // unchanged.
                return defaultConnectionString;
            }
        }

        /// <inheritdoc/>
        public static async Task<DatabaseValidationResult> ValidateSqlConnectionNoLog(string connectionString)
        {
            // No logger and the default provider flag, so this always opens a SQL Server
            // connection and reports failures only through the result.
            return await ValidateSqlConnection(connectionString, null);
        }

        /// <summary>
        /// Returns Success true only when the connection opens and every required permission is
        /// present.
        /// </summary>
        private static async Task<DatabaseValidationResult> ValidateSqlConnection(string connectionString, ILogger logger, bool postgreSql = false)
        {
            // A blank string is checked before the try, so it throws ArgumentException to the
            // caller instead of coming back as a failed result.
            if (string.IsNullOrWhiteSpace(connectionString))
            {
                throw new ArgumentException("'connectionString' cannot be null or whitespace.", nameof(connectionString));
            }

            try
            {
                // Made inside the try, so a malformed string comes back as an unsuccessful result.
                using DbConnection connection = postgreSql ? new NpgsqlConnection(connectionString) : new SqlConnection(connectionString);
                // Opening the connection proves the server, credentials and database are
                // reachable, and CheckPermissions needs this open connection to run its query.
                await connection.OpenAsync();
                // once we have made sure the connection string is valid and we can connect to the database,
                // let's check if we have all permissions needed
                var missingPermissions = CheckPermissions(connection, postgreSql);
                // For example, a SQL Server user holding only SELECT and INSERT gets an error
                // listing Alter,Create Schema,Create Table,Delete,References,Update, joined by
                // commas without spaces.
                if (missingPermissions.Count > 0)
                {
                    return new DatabaseValidationResult
                    {
                        Success = false,
                        Error = "You need to grant the following SQL database user permissions: " + string.Join(",", missingPermissions.ToArray())
                    };
                }
            }
            catch (Exception e)
            {
                // Logging is skipped when no logger is given, as with ValidateSqlConnectionNoLog.
                if (logger != null)
                {
                    logger.LogError($"Failed to connect to DB when testing connection. Error: {e.Message}.");
                }

                // Any exception from opening or from the permission query, such as a refused
                // login, is reported through Error rather than thrown.
                return new DatabaseValidationResult
                {
                    Success = false,
                    Error = e.Message
                };
            }

            // Reached only when the connection opened and no permission was missing; Error is an
            // empty string rather than null.
            return new DatabaseValidationResult
            {
                Success = true,
                Error = string.Empty,
            };
        }

        /// <summary>
        /// Returns the required permission names the connected user lacks, sorted; an empty list
        /// means every one is held.
        /// </summary>
        [ExcludeFromCodeCoverage]
        private static List<string> CheckPermissions(DbConnection connection, bool postgreSql)
        {
            // The required set for SQL Server, matched against the names fn_my_permissions returns
            // after both sides are lowercased.
            string[] permission = { "Create Table", "Create Schema", "Select", "References", "Insert", "Update", "Alter", "Delete" };
            var currentPermissions = new HashSet<string>();
            List<string> missingPermissions = new List<string>();
            // fn_my_permissions with NULL and 'DATABASE' lists the permissions the current user
            // holds on the current database, one name per row.
            var commandText = "SELECT permission_name FROM fn_my_permissions(NULL, 'DATABASE')";
            if (postgreSql)
            {
                // PostgreSQL has, of these, creating tables (in the current schema) and schemas (in
                // the database).
                permission = new[] { "Create Table", "Create Schema" };
                // Each SELECT returns its label as a row only when its privilege check is true, so
                // the result has the same shape as the SQL Server query: one name per held
                // permission.
                commandText = "SELECT 'Create Table' WHERE has_schema_privilege(current_schema(), 'CREATE') UNION ALL SELECT 'Create Schema' WHERE has_database_privilege(current_database(), 'CREATE')";
            }
            var cmd = connection.CreateCommand();
            cmd.CommandText = commandText;

            // read all the current permissions into a hashset
            var reader = cmd.ExecuteReader();
            // The first column of every row is read as a string, and lowercasing it lets "CREATE
            // TABLE" from SQL Server match "Create Table" in the required list.
            while (reader.Read())
            {
                currentPermissions.Add(reader.GetString(0).ToLower());
            }

            // diff current and required permissions
            foreach (var perm in permission)
            {
                // Required names are lowercased the same way for the lookup, but the original
                // spelling is what goes into the list shown to the user.
                if (!currentPermissions.Contains(perm.ToLower()))
                {
                    missingPermissions.Add(perm);
                }
            }

            // Sorting fixes the order in the error message independently of the order of the
            // required array.
            missingPermissions.Sort();
            return missingPermissions;
        }

        /// <summary>
        /// Builds a connection string for the given database from the stored server name, user name
        /// and password, in the configured provider's form.
        /// </summary>
        private string GetConnectionStringFromServerInfo(string databaseName)
        {
            var (serverName, username, password) = sqlConfigurationProvider.GetRpacDbServerInfo();
            // A missing part throws InvalidOperationException here, before BuildConnectionString
            // would throw its own ArgumentException.
            if (string.IsNullOrWhiteSpace(serverName) || string.IsNullOrWhiteSpace(username) || string.IsNullOrWhiteSpace(password))
            {
                throw new InvalidOperationException("Trying to construct connection string for $FoxCentralDb but server name or username or password is missing.");
            }

            return BuildConnectionString(serverName, databaseName, username, password);
        }

        /// <summary>
        /// Parses a connection string into a SqlConnectionStringBuilder for the name checks, or
        /// returns null when parsing throws; callers report null as a string not in the correct
        /// format.
        /// </summary>
        private static SqlConnectionStringBuilder GetConnectionStringBuilder(string connectionString, bool postgreSql)
        {
            try
            {
                if (postgreSql)
                {
                    // PostgreSQL's host and database, where the checks read the server and database.
                    var npgsqlBuilder = new NpgsqlConnectionStringBuilder(connectionString);
                    // Only Host and Database carry over, as DataSource and InitialCatalog; a
                    // missing value becomes an empty string, so the later blank and name checks
                    // get text rather than null.
                    return new SqlConnectionStringBuilder { DataSource = npgsqlBuilder.Host ?? string.Empty, InitialCatalog = npgsqlBuilder.Database ?? string.Empty };
                }

                // The SqlConnectionStringBuilder constructor throws on malformed syntax or unknown
                // keywords, and the catch turns that into null.
                var builder = new SqlConnectionStringBuilder(connectionString);

                return builder;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Database names are compared ignoring case, so "rpacentralweb" passes; apart from case,
        /// the name must match exactly.
        /// </summary>
        private static bool IsRpacWebDBNameCorrect(string dbName)
        {
            return dbName.Equals("RPACentralWeb", StringComparison.CurrentCultureIgnoreCase);
        }

        private static bool IsRpacKeysDBNameCorrect(string dbName)
        {
            return dbName.Equals("RPACentralKeys", StringComparison.CurrentCultureIgnoreCase);
        }

        /// <summary>
        /// Server names are compared as written, ignoring only case, so "db01" and "db01,1433"
        /// count as different servers.
        /// </summary>
        private static bool IsServerNameTheSame(SqlConnectionStringBuilder webBuilder, SqlConnectionStringBuilder keysBuilder)
        {
            return webBuilder.DataSource.Equals(keysBuilder.DataSource, StringComparison.CurrentCultureIgnoreCase);
        }

        /// <summary>
        /// Checks the two strings without connecting to anything. Each side ends as missing, not in
        /// the correct format, server name missing, wrong database name or success, tested in that
        /// order. The sides are judged independently, except that the server names are compared
        /// only once both sides pass every other check.
        /// </summary>
        private static SqlConnectionTestResultDto ValidateConnectionStringsPrivate(string rpacWebConnectionString, string rpacKeysConnectionString, bool postgreSql = false)
        {
            // Both blank is reported as two missing strings rather than thrown.
            if (string.IsNullOrWhiteSpace(rpacWebConnectionString) && string.IsNullOrWhiteSpace(rpacKeysConnectionString))
            {
                return new SqlConnectionTestResultDto
                {
                    RpacWebDBConnectionSuccess = false,
                    RpacWebDBConnectionError = "RPACentralWeb connection string is missing.",
                    RpacKeysDBConnectionSuccess = false,
                    RpacKeysDBConnectionError = "RPACentralKeys connection string is missing."
                };
            }
            else if (string.IsNullOrWhiteSpace(rpacWebConnectionString))
            {
                // Only the keys string is present, so the web side is always reported missing and
                // only the keys side is checked.
                var builder = GetConnectionStringBuilder(rpacKeysConnectionString, postgreSql);
                if (builder is null)
                {
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is missing.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is not in the correct format.",
                    };
                }
                else if (string.IsNullOrWhiteSpace(builder.DataSource))
                {
                    // For example, a keys string of "Initial Catalog=RPACentralKeys" parses but
                    // names no server, and lands here.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is missing.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "Server name is missing."
                    };
                }
                else if (!IsRpacKeysDBNameCorrect(builder.InitialCatalog))
                {
                    // An absent database name gives an empty InitialCatalog, which also fails this
                    // check.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is missing.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "You must define RPACentralKeys as the database name in the RPACentralKeys connection string."
                    };
                }

                // valid keys connection string
                return new SqlConnectionTestResultDto()
                {
                    RpacWebDBConnectionSuccess = false,
                    RpacWebDBConnectionError = "RPACentralWeb connection string is missing.",
                    RpacKeysDBConnectionSuccess = true,
                    RpacKeysDBConnectionError = string.Empty,
                };
            }
            else if (string.IsNullOrWhiteSpace(rpacKeysConnectionString))
            {
                // Mirror of the branch above: only the web string is present, so the keys side is
                // always reported missing.
                var builder = GetConnectionStringBuilder(rpacWebConnectionString, postgreSql);

                if (builder is null)
                {
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is not in the correct format.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is missing.",
                    };
                }
                else if (string.IsNullOrWhiteSpace(builder.DataSource))
                {
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "Server name is missing.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is missing."
                    };
                }
                else if (!IsRpacWebDBNameCorrect(builder.InitialCatalog))
                {
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is missing."
                    };
                }

                // valid web connection string
                return new SqlConnectionTestResultDto()
                {
                    RpacWebDBConnectionSuccess = true,
                    RpacWebDBConnectionError = string.Empty,
                    RpacKeysDBConnectionSuccess = false,
                    RpacKeysDBConnectionError = "RPACentralKeys connection string is missing.",
                };
            }
            else
            {
                // neither of these connection strings are empty
                var webBuilder = GetConnectionStringBuilder(rpacWebConnectionString, postgreSql);
                // Both strings are parsed before any result is chosen, so format errors on both
                // sides can be reported together.
                var keysBuilder = GetConnectionStringBuilder(rpacKeysConnectionString, postgreSql);

                // Both unparsable, so neither side's server or database name can be checked.
                if (webBuilder is null && keysBuilder is null)
                {
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is not in the correct format.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is not in the correct format."
                    };
                }
                else if (webBuilder is null)
                {
                    // keys builder which we already confirmed is not null
                    if (string.IsNullOrWhiteSpace(keysBuilder.DataSource))
                    {
                        // While the web string is unparsable, the web side stays "not in the
                        // correct format" in each result; only the keys side varies.
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "RPACentralWeb connection string is not in the correct format.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "Server name is missing."
                        };
                    }
                    else if (!IsRpacKeysDBNameCorrect(keysBuilder.InitialCatalog))
                    {
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "RPACentralWeb connection string is not in the correct format.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "You must define RPACentralKeys as the database name in the RPACentralKeys connection string."
                        };
                    }

                    // The keys string passes its own checks; no server comparison is made because
                    // the web side has no readable server.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "RPACentralWeb connection string is not in the correct format.",
                        RpacKeysDBConnectionSuccess = true,
                        RpacKeysDBConnectionError = string.Empty
                    };
                }
                else if (keysBuilder is null)
                {
                    // web builder which we already confirmed is not null
                    if (string.IsNullOrWhiteSpace(webBuilder.DataSource))
                    {
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "Server name is missing.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "RPACentralKeys connection string is not in the correct format."
                        };
                    }
                    else if (!IsRpacWebDBNameCorrect(webBuilder.InitialCatalog))
                    {
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "RPACentralKeys connection string is not in the correct format."
                        };
                    }

                    // The web string passes its own checks; the keys side has no readable server
                    // to compare against.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = true,
                        RpacWebDBConnectionError = string.Empty,
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "RPACentralKeys connection string is not in the correct format.",
                    };
                }
                else if (string.IsNullOrWhiteSpace(webBuilder.DataSource) && string.IsNullOrWhiteSpace(keysBuilder.DataSource))
                {
                    // Both strings parsed, but neither names a server.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "Server name is missing.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "Server name is missing.",
                    };
                }
                else if (string.IsNullOrWhiteSpace(webBuilder.DataSource))
                {
                    // keys builder is not null and has a datasource
                    if (!IsRpacKeysDBNameCorrect(keysBuilder.InitialCatalog))
                    {
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "Server name is missing.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "You must define RPACentralKeys as the database name in the RPACentralKeys connection string.",
                        };
                    }

                    // The keys side passes; with no web server name, there is nothing to compare
                    // it with.
                    var correctKeysConnectionStringAndMissingWeb = new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "Server name is missing.",
                        RpacKeysDBConnectionSuccess = true,
                        RpacKeysDBConnectionError = string.Empty,
                    };

                    return correctKeysConnectionStringAndMissingWeb;
                }
                else if (string.IsNullOrWhiteSpace(keysBuilder.DataSource))
                {
                    // web builder is not null and has a datasource
                    if (!IsRpacWebDBNameCorrect(webBuilder.InitialCatalog))
                    {
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "Server name is missing.",
                        };
                    }

                    // The web side passes and only the keys side lacks a server name.
                    var correctWebConnectionStringAndMissingKeys = new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = true,
                        RpacWebDBConnectionError = string.Empty,
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "Server name is missing.",
                    };

                    return correctWebConnectionStringAndMissingKeys;
                }


                // both builders are not null and they have a server name (data source)
                if (!IsRpacWebDBNameCorrect(webBuilder.InitialCatalog) && !IsRpacKeysDBNameCorrect(keysBuilder.InitialCatalog))
                {
                    // From here both sides have a server; database names are checked before the
                    // servers are compared, so wrong names hide a server mismatch.
                    return new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.",
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "You must define RPACentralKeys as the database name in the RPACentralKeys connection string."
                    };
                }
                else if (!IsRpacWebDBNameCorrect(webBuilder.InitialCatalog))
                {
                    // keys builder
                    var correctKeysConnectionStringAndIncorrectWeb = new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = false,
                        RpacWebDBConnectionError = "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.",
                        RpacKeysDBConnectionSuccess = true,
                        RpacKeysDBConnectionError = string.Empty,
                    };

                    // The keys side is right and the web name is wrong; the servers are not
                    // compared in this case.
                    return correctKeysConnectionStringAndIncorrectWeb;
                }
                else if (!IsRpacKeysDBNameCorrect(keysBuilder.InitialCatalog))
                {
                    // web builder
                    var correctWebConnectionStringAndIncorrectKeys = new SqlConnectionTestResultDto
                    {
                        RpacWebDBConnectionSuccess = true,
                        RpacWebDBConnectionError = string.Empty,
                        RpacKeysDBConnectionSuccess = false,
                        RpacKeysDBConnectionError = "You must define RPACentralKeys as the database name in the RPACentralKeys connection string.",
                    };

                    // The web side is right and the keys name is wrong; again, no server
                    // comparison is made.
                    return correctWebConnectionStringAndIncorrectKeys;
                }
                else
                {
                    // server names must be same for both connection strings
                    if (!IsServerNameTheSame(webBuilder, keysBuilder))
                    {
                        // For example, web "Data Source=A;Initial Catalog=RPACentralWeb" and keys
                        // "Data Source=B;Initial Catalog=RPACentralKeys" each pass alone, but both
                        // fail here with the same message.
                        return new SqlConnectionTestResultDto
                        {
                            RpacWebDBConnectionSuccess = false,
                            RpacWebDBConnectionError = "Server name on RPACentralWeb connection string and RPACentralKeys connection string must match.",
                            RpacKeysDBConnectionSuccess = false,
                            RpacKeysDBConnectionError = "Server name on RPACentralWeb connection string and RPACentralKeys connection string must match.",
                        };
                    }

                    // Only this result marks both sides successful: both parse, name a server and
                    // the right database, and the servers match.
                    return new SqlConnectionTestResultDto()
                    {
                        RpacWebDBConnectionSuccess = true,
                        RpacWebDBConnectionError = string.Empty,
                        RpacKeysDBConnectionSuccess = true,
                        RpacKeysDBConnectionError = string.Empty,
                    };
                }
            }
        }
    }
}
