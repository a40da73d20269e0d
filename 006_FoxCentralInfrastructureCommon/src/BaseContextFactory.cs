/*
 * Builds a configuration root once per derived factory from JSON files in the working directory
 * plus user secrets.
 */
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.Common;

public abstract class BaseContextFactory
{
  protected internal IConfigurationRoot Configuration { get; }

  protected BaseContextFactory()
  {
    // appsettings.json is required, while the development file is optional.
    var builder = new ConfigurationBuilder()
      .SetBasePath(Directory.GetCurrentDirectory())
      .AddJsonFile("appsettings.json")
      .AddJsonFile("appsettings.Development.json", true)
      .AddUserSecrets(System.Reflection.Assembly.GetCallingAssembly());

    Configuration = builder.Build();
  }
}
