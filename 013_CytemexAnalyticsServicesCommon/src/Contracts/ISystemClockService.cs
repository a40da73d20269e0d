using System;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
	/// <summary>
	/// Interface for system clock service.
	/// </summary>
	public interface ISystemClockService
    {
		/// <summary>
		/// Get current time in UTC
		/// </summary>
		DateTimeOffset UtcNow { get; }

		/// <summary>
		/// Get current time in local system
		/// </summary>
		DateTimeOffset Now { get; }

		/// <summary>
		/// Delays execution for the specified time.
		/// </summary>
		/// <param name="delay">Delay time.</param>
		/// <param name="cancellationToken">Token that can be used to cancel the operation.</param>
		/// <returns>A Task that completes after the delay period has passed.</returns>
		Task Delay(TimeSpan delay, CancellationToken cancellationToken);

		/// <summary>
		/// Delays execution for the specified time.
		/// </summary>
		/// <param name="delay">Delay time.</param>
		/// <returns>A Task that completes after the delay period has passed.</returns>
		Task Delay(TimeSpan delay);
	}
}
