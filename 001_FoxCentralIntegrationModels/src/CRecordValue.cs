/*
 * Pairs an untyped value with a tag naming its type; nothing here checks that the two match.
 */
namespace FoxCentral.Integration.Models
{
    public enum CRecordDataType {
        String = 0,
        Int,
        Boolean,
        DateTimeOffset,
        Decimal,
        /// <summary>
        /// Aliases share values, so INTEGER, Number and Int all parse to 1.
        /// </summary>
        STRING = String,
        INTEGER = Int,
        BOOLEAN = Boolean,
        DATETIME = DateTimeOffset,
        DECIMAL = Decimal,
        Number = Int,
        Datetime = DateTimeOffset
    }

    public class CRecordValue
    {
        public CRecordDataType Type { get; set; }
        public object Value { get; set; }
    }
}
