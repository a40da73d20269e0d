namespace Cytemex.Analytics.Services.Common.Enums
{
	/// <summary>
	/// The type of environment
	/// </summary>
	[System.Flags]
	public enum EnvironmentType : int
	{
        /// <summary>
        /// Represents Dev envoronment
        /// </summary>
        Dev = 0,

        /// <summary>
        /// Represents Test envoronment
        /// </summary>
        Test = 1,

        /// <summary>
        /// Represents Stage envoronment
        /// </summary>
        Stage = 2,

        /// <summary>
        /// Represents Prod envoronment
        /// </summary>
        Production = 3
	}
}
