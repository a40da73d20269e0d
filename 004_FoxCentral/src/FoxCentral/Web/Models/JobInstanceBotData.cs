/*
 * Tracks one bot's part in a job instance: its id, status, a stack of status tags and when that
 * state last changed.
 */
using System;
using System.Collections.Generic;
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Models
{
    public class JobInstanceBotData
    {
        public int BotId { get; set; }
        public JobInstanceBotStatus Status { get; set; }
        public Stack<string> StatusTags { get; set; }
        public DateTimeOffset StateLastModified { get; set; }

        public void UpdateLastModified()
        {
            // Keeps the local offset; DateTimeOffset comparisons use the underlying instant, so
            // ordering against UTC values still holds.
            this.StateLastModified = DateTimeOffset.Now;
        }
    }
}
