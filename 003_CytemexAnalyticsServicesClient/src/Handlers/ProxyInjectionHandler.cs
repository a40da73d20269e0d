/*
 * A delegating handler that sets a proxy on its inner HttpClientHandler just before the first
 * request goes out, then passes every request on unchanged.
 */
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Client.Handlers
{
    public class ProxyInjectionHandler : DelegatingHandler
    {
        private readonly IWebProxy proxy;

        /// <summary>
        /// Set to false after the first send, so the proxy is applied at most once for each handler
        /// instance.
        /// </summary>
        private bool firstCall = true;

        public ProxyInjectionHandler(IWebProxy proxy)
        {
            this.proxy = proxy; 
        }

        protected override Task<HttpResponseMessage> SendAsync(
          HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (!this.firstCall)
            {
                return base.SendAsync(request, cancellationToken);
            }

            if (this.proxy != null)
            {
                // The inner handler must be an HttpClientHandler, or this cast throws. The proxy
                // is set before the first base.SendAsync because HttpClientHandler settings cannot
                // change once a request has been sent.
                var inner = (HttpClientHandler)this.InnerHandler;
                inner.Proxy = this.proxy;
                inner.UseProxy = true;
            }

            // The flag is cleared even when there is no proxy, so later calls skip straight to the
            // inner handler.
            this.firstCall = false;
            return base.SendAsync(request, cancellationToken);
        }
    }
}
