/*
 * Production error text from an exception or from an error code.
 */
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Providers;

public interface IErrorMessageProvider
{
    string GetProductionErrorMessage(Exception? error);
    string GetProductionErrorMessage(RpaErrorCode rpaErrorCode);
}
