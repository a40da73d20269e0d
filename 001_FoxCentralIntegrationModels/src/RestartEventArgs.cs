/*
 * Event data for a restart, holding a new hosting URL that may be left null.
 */
using System;

namespace FoxCentral.Integration.Models {
    public class RestartEventArgs : EventArgs
    {
        public string NewRpaHostingUrl { get; set; }
    }

}
