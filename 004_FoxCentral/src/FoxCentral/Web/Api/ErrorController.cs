using System;
using Microsoft.AspNetCore.Diagnostics;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace FoxCentral.Web.Api;

[ApiController]
[ApiExplorerSettings(IgnoreApi = true)]
public class ErrorController : ControllerBase
{
    private readonly ILogger<ErrorController> _logger;

    /// <summary>
    /// Initializes a new instance of the <see cref="ErrorController"/> class.
    /// </summary>
    /// <param name="loggerFactory">The logger factory.</param>
    /// <exception cref="ArgumentNullException">Thrown when the loggerFactory is null.</exception>
    public ErrorController(ILoggerFactory loggerFactory)
    {
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        _logger = loggerFactory.CreateLogger<ErrorController>();
    }

    /// <summary>
    /// Handles errors that occur in the development environment.
    /// </summary>
    /// <param name="webHostEnvironment">The web host environment.</param>
    /// <returns>An IActionResult that represents the error response.</returns>
    /// <exception cref="InvalidOperationException">Thrown when invoked in a non-development environment.</exception>
    [Route("/error-development")]
    public IActionResult ErrorDevelopment(
        [FromServices] IWebHostEnvironment webHostEnvironment)
    {
        if (webHostEnvironment.EnvironmentName != "Development")
        {
            throw new InvalidOperationException(
                "This shouldn't be invoked in non-development environments.");
        }

        var context = HttpContext.Features.Get<IExceptionHandlerPathFeature>();
        return Problem(detail: context.Error.StackTrace, title: context.Error.Message);
    }

    [Route("/error")]
    public IActionResult Error()
    {
        var context = HttpContext.Features.Get<IExceptionHandlerPathFeature>();

        // Log the exception details
        _logger.LogError(
            $"Path: {context.Path}. Error: {context.Error.Message}" +
            $"{Environment.NewLine} Trace: {context.Error.StackTrace}");

        return Problem();
    }
}
