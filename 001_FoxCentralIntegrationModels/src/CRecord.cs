/*
 * A keyed, typed value, flagged by whether the bot added it.
 */
namespace FoxCentral.Integration.Models
{
    public class CRecord
    {
        public string Key { get; set; }
        public CRecordValue Value { get; set; }
        public bool AddedByBot { get; set; }

        public static CRecord Empty()
        {
            // Value is non-null here; its Type defaults to String, the enum's zero, and its own
            // Value to null.
            return new CRecord()
            {
                Key = "",
                Value = new CRecordValue(),
                AddedByBot = false
            };
        }
    }
}
