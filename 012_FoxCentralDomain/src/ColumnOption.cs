/*
 * Holds per-column settings of a JobData set: position, whether the column is selected, record
 * data type, format string and column name.
 */
using FoxCentral.Integration.Models;

namespace FoxCentral.Domain
{
    public class ColumnOption
    {
        public int Id { get; set; }

        public JobData JobData { get; set; }

        public int ColumnIndex { get; set; }

        public bool Selected { get; set; }

        public CRecordDataType DataType { get; set; }
        
        public string DataFormat { get; set; }

        public string ColumnName { get; set; }
    }
}
