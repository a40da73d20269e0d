/*
 * Chooses the user-facing message for production errors, either from an exception or from an error
 * code.
 */
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Providers;

public class ErrorMessageProvider : IErrorMessageProvider
{
    private const string HandledErrorMessage = "Looks like you have been trying to do something naughty!";
    private const string UnhandledErrorMessage = "Looks like you have encountered an unexpected error!";
    private const string Unknown = "Unknown";
    private const string CertificateBindingFailureMessage = 
        "HTTPS certificate binding failed. Please contact your system administrator.";

    private readonly Dictionary<RpaErrorCode, string> _errorMessages = new Dictionary<RpaErrorCode, string>()
    {
        { RpaErrorCode.CertificateBindingFailed, CertificateBindingFailureMessage }
    };

    public string GetProductionErrorMessage(Exception? error)
    {
        // A RioException, or any type derived from it, gets the handled message; null and every
        // other exception get the unhandled one.
        return error switch
        {
            null => UnhandledErrorMessage,
            RioException => HandledErrorMessage,
            _ => UnhandledErrorMessage
        };
    }

    public string GetProductionErrorMessage(RpaErrorCode rpaErrorCode)
    {
        // Only CertificateBindingFailed has a message; Default and any other code give "Unknown".
        return _errorMessages.TryGetValue(rpaErrorCode, out var errorMessage) ? errorMessage : Unknown;
    }
}
