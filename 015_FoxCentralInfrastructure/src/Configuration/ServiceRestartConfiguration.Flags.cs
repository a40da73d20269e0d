using System.Collections.Generic;
using System.Linq;

namespace FoxCentral.Infrastructure.Configuration
{
    public partial class ServiceRestartConfiguration
    {
        /// <summary>
        /// Tells for each flag whether it stands among the arguments; flags take no value.
        /// </summary>
        private Dictionary<string, bool> GetFlags(string[] args, string[] flags)
        {
            return flags.ToDictionary(flag => flag, flag => args.Contains(flag));
        }
    }
}
