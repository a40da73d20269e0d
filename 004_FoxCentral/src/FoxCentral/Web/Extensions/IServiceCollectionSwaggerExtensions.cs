/*
 * Registers Swagger generation with a single document named after the configured build version. It
 * feeds the generator XML doc comments from two files in the application base directory: one named
 * after the executing assembly, and a fixed domain file. It also enables Newtonsoft.Json support
 * so schemas follow that serializer.
 */
using System;
using System.IO;
using System.Reflection;

using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.OpenApi.Models;

using FoxCentral.Infrastructure.Settings;

namespace FoxCentral.Web.Extensions
{
  public static class IServiceCollectionSwaggerExtensions
  {
    /// <summary>
    /// Adds the swagger documentation.
    /// </summary>
    /// <param name="services">IServiceCollection provided by Start base class</param>
    /// <param name="configuration">configuration to base setup from</param>
    public static void AddSwaggerDocs(this IServiceCollection services, IConfiguration configuration)
    {
      BuildSettings buildSettings = configuration.GetSection(nameof(BuildSettings)).Get<BuildSettings>();

      services.AddSwaggerGen(c =>
      {
        // The build version is both the document name and its Version, so the default Swagger JSON
        // route, swagger/{documentName}/swagger.json, contains that version string.
        c.SwaggerDoc(buildSettings.BuildVersion, new OpenApiInfo
        {
          Version = buildSettings.BuildVersion,
          Title = "RPA Central API",
          Description =
            "An API for managing bots, botflows, users, and other related functions. This API requires NTLM authentication so make sure that you're logged on to a domain. If using Postman please make sure NTLM Authentication is selected for Authorization and correct username and password are entered."
        });
        // The file name follows the assembly name: an assembly named X gives X.xml.
        string xmlFile = Assembly.GetExecutingAssembly().GetName().Name + ".xml";
        string xmlPath = Path.Combine(AppContext.BaseDirectory, xmlFile);
        c.IncludeXmlComments(xmlPath);

        // xmlFile and xmlPath are reused for the second, fixed-name file.
        xmlFile = "FoxCentral.Domain.xml";
        xmlPath = Path.Combine(AppContext.BaseDirectory, xmlFile);
        c.IncludeXmlComments(xmlPath);
      });

      // Enable Newtonsoft.Json support for swagger docs
      services.AddSwaggerGenNewtonsoftSupport();
    }

  }
}
