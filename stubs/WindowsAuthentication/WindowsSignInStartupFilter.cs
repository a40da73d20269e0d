// Stand-in for the Windows sign-in that HTTP.sys does before the app's pipeline runs: each request is
// signed in through the "Windows" scheme; one that brings no user is answered 401 unless the host's
// HttpSysOptions allow anonymous requests.
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Server.HttpSys;
using Microsoft.Extensions.Options;

namespace Microsoft.AspNetCore.Hosting
{
    public class WindowsSignInStartupFilter : IStartupFilter
    {
        private readonly IOptions<HttpSysOptions> httpSysOptions;

        public WindowsSignInStartupFilter(IOptions<HttpSysOptions> httpSysOptions)
        {
            this.httpSysOptions = httpSysOptions;
        }

        public Action<IApplicationBuilder> Configure(Action<IApplicationBuilder> next)
        {
            return app =>
            {
                var authentication = httpSysOptions.Value.Authentication;
                if (authentication.Schemes != AuthenticationSchemes.None)
                {
                    var allowAnonymous = authentication.AllowAnonymous;
                    app.Use(async (context, nextMiddleware) =>
                    {
                        var result = await context.AuthenticateAsync(WindowsSignInHandler.SchemeName);
                        if (result.Succeeded)
                        {
                            context.User = result.Principal;
                        }
                        else if (!allowAnonymous)
                        {
                            await context.ChallengeAsync(WindowsSignInHandler.SchemeName);
                            return;
                        }
                        await nextMiddleware(context);
                    });
                }
                next(app);
            };
        }
    }
}
