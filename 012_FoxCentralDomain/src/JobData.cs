/*
 * Describes a data set: its title, source file, whether it has a header row, per-column options
 * and the jobs that use it.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace FoxCentral.Domain
{
    public class JobData
    {
        [DisplayName("Data set id")]
        public int Id { get; set; }

        [DisplayName("Name")]
        public string DataSetTitle { get; set; }

        public File DataFile { get; set; }

        public bool HasHeaders { get; set; }

        public List<ColumnOption> ColumnOptions { get; set; }

        public List<Job> Jobs { get; set; }
    }
}
