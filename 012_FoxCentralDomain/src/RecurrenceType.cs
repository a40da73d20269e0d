/*
 * Says when recurrence stops; Display attributes give readable labels for two members.
 */
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public enum RecurrenceType
    {
        Forever,


        [Display(Name = "End on a date")]
        UntilEndDate,


        [Display(Name = "Exact Runs")]
        ExactRuns,
        /// <summary>
        /// The aliases map only onto values 0, 1 and 2.
        /// </summary>
        UntilNow = Forever,
        UntilDate = UntilEndDate,
        Date = UntilEndDate,
        FixedRuns = ExactRuns,
        Number = ExactRuns
    }
}
