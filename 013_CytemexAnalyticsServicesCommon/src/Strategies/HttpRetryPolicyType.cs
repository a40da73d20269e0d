namespace Cytemex.Analytics.Services.Common.Strategies
{
	/// <summary>
	/// Defines the types of policy for retrying before sending or receiving HTTP events.
	/// </summary>
	public enum HttpRetryPolicyType : int
	{
		/// <summary>
		/// Represents the default policy for sending and retrying in the case of failure.
		/// </summary>
		Default = 0,
		/// <summary>
		/// Represents the policy where one retry will occur before sending or receiving HTTP events.
		/// </summary>
		RetryOnce = 1,
		Exponential = Default
	}
}
