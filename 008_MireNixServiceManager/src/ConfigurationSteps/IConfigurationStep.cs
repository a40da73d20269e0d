namespace MireNix.ServiceManager.ConfigurationSteps
{
    /// <summary>
    /// Describes a step in a configuration.
    /// </summary>
    public interface IConfigurationStep
    {
        /// <summary>
        /// Gets a value indicating whether a failure of this step should cause a rollback. True for a vital step, false for a nonvital step.
        /// </summary>
        bool Vital { get; }

        /// <summary>
        /// Performs the actions to establish the step.
        /// </summary>
        void Up();

        /// <summary>
        /// Rolls back the step to the old state.
        /// </summary>
        void Down();
    }
}
