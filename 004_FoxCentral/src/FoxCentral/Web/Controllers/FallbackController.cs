/*
 * Returns the single-page app's index.html from wwwroot as the fallback response.
 */
using System.IO;
using Microsoft.AspNetCore.Mvc;
namespace FoxCentral.Web.Controllers
{
    public class FallbackController : Controller
    {
        public IActionResult Index()
        {
            // The path is resolved against the process working directory, so a different start
            // directory changes the file that is served.
            return PhysicalFile(Path.Combine(Directory.GetCurrentDirectory(), "wwwroot", "index.html"), "text/HTML");
        }
    }
}
