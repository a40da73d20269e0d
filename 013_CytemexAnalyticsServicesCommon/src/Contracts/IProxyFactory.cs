/*
 * Declares a factory that returns the IWebProxy to use for outgoing requests.
 */
using System.Net;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IProxyFactory
    {
        IWebProxy GetWebProxy();
    }
}
