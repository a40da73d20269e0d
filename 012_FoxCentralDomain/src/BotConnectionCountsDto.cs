/*
 * Signed counterpart of BotConnectionCounts that converts itself to the unsigned form.
 */
using System;

namespace FoxCentral.Domain
{
    public class BotConnectionCountsDto
    {       
        public int TotalBots { get; set; }
        public int TotalUsers { get; set; }
        public int TotalMachines { get; set; }

        /// <summary>
        /// Convert.ToUInt32 throws OverflowException on a negative count, so all three values must
        /// be zero or more; for example, 5 becomes 5u.
        /// </summary>
        public BotConnectionCounts ConvertToBotConnectionCounts()
        {
            return new BotConnectionCounts()
            {
                TotalBots = Convert.ToUInt32(TotalBots),
                TotalMachines = Convert.ToUInt32(TotalMachines),
                TotalUsers = Convert.ToUInt32(TotalUsers)
            };
        }
    }
}
