/*
 * Applies several authorization policies to one Razor Pages folder, calling AuthorizeFolder once
 * per policy, and returns the collection for chaining.
 */
using Microsoft.AspNetCore.Mvc.ApplicationModels;
using Microsoft.Extensions.DependencyInjection;

namespace FoxCentral.Web.Extensions
{
  public static class PageConventionExtensions
  {
    public static PageConventionCollection AddPoliciesToFolder(this PageConventionCollection conventions, string folder,
      params string[] policies)
    {
      // An empty policy list adds nothing.
      foreach (var policy in policies)
      {
        conventions.AuthorizeFolder(folder, policy);
      }

      return conventions;
    }
  }
}
