using System.Collections.Generic;
using MireNix.ServiceManager.ConfigurationSteps;

namespace MireNix.ServiceManager.Managers
{
    /// <summary>
    /// Used to invoke the workflow for managing shared service configuration updates.
    /// </summary>
    public interface IConfigurationStepManager
    {
        /// <summary>
        /// Gets the steps being executed.
        /// </summary>
        LinkedList<IConfigurationStep> Steps { get; }

        /// <summary>
        /// Invokes the service manager setup process.
        /// </summary>
        void TryProcessSteps();
    }
}
