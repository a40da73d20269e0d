// Stand-in for the Windows sign-in (NTLM/Negotiate) that HTTP.sys supplies as the "Windows" scheme.
// There is no domain controller here: the user DOMAIN\name is taken from HTTP Basic credentials and the
// password is not checked (a name without a domain gets this machine's domain name). A challenge answers
// 401 asking for Basic credentials.
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Text;
using System.Text.Encodings.Web;
using Microsoft.AspNetCore.Authentication;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace Microsoft.AspNetCore.Hosting
{
    public class WindowsSignInHandler : AuthenticationHandler<AuthenticationSchemeOptions>
    {
        public const string SchemeName = "Windows";

        public WindowsSignInHandler(IOptionsMonitor<AuthenticationSchemeOptions> options, ILoggerFactory logger, UrlEncoder encoder)
            : base(options, logger, encoder)
        {
        }

        protected override Task<AuthenticateResult> HandleAuthenticateAsync()
        {
            string header = Request.Headers.Authorization;
            if (!AuthenticationHeaderValue.TryParse(header, out var value) ||
                !string.Equals(value.Scheme, "Basic", StringComparison.OrdinalIgnoreCase))
            {
                return Task.FromResult(AuthenticateResult.NoResult());
            }

            string userName;
            try
            {
                var credentials = Encoding.UTF8.GetString(Convert.FromBase64String(value.Parameter ?? string.Empty));
                var colon = credentials.IndexOf(':');
                userName = colon < 0 ? credentials : credentials.Substring(0, colon);
            }
            catch (FormatException)
            {
                return Task.FromResult(AuthenticateResult.Fail("Malformed Basic credentials."));
            }

            if (string.IsNullOrWhiteSpace(userName))
            {
                return Task.FromResult(AuthenticateResult.Fail("No user name given."));
            }

            if (!userName.Contains('\\'))
            {
                userName = Environment.UserDomainName + "\\" + userName;
            }

            var identity = new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, userName) }, "Negotiate");
            return Task.FromResult(AuthenticateResult.Success(new AuthenticationTicket(new ClaimsPrincipal(identity), Scheme.Name)));
        }

        protected override Task HandleChallengeAsync(AuthenticationProperties properties)
        {
            Response.StatusCode = 401;
            Response.Headers.WWWAuthenticate = "Basic realm=\"RPA Central\", charset=\"UTF-8\"";
            return Task.CompletedTask;
        }
    }
}
