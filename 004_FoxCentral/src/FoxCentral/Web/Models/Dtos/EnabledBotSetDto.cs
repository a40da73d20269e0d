/*
 * Holds a set of bot ids, where duplicates collapse, plus an AtLeastOneBotEnabled flag.
 */
using System.Collections.Generic;

namespace FoxCentral.Web.Models.Dtos
{
    public class EnabledBotSetDto
    {
        public HashSet<int> LegalBotsSet { get; set; }
        public bool AtLeastOneBotEnabled { get; set; }
    }
}
