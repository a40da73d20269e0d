namespace FoxCentral.Web.Providers;

/// <summary>
/// An error whose cause is known and handled; production users get the handled-error message.
/// </summary>
public class RioException : Exception
{
    public RioException(string message) : base(message)
    {
    }
}
