using System;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// This is a snapshot of database space use, measured at three levels: inside the data files,
    /// against the engine cap, and against the volume free space.
    /// </summary>
    public sealed class DbCapacityOverviewDto
    {
        public string ServerName { get; set; }
        public string DatabaseName { get; set; }
        /// <summary>
        /// This is the UTC moment the figures were captured; they can be stale by the time they are
        /// shown.
        /// </summary>
        public DateTime CapturedUtc { get; set; }

        // SKU / storage
        public string Edition { get; set; }           // SERVERPROPERTY('Edition') or DATABASEPROPERTYEX
        public int EngineEdition { get; set; }        // SERVERPROPERTY('EngineEdition')
        /// <summary>
        /// When true, the data file is limited to 10 GB inside the file, whatever free space the
        /// volume has.
        /// </summary>
        public bool IsExpressEdition { get; set; }    // 10 GB inside-file CAP
        public bool IsAzureDbOrMi { get; set; }       // 32/40/128 GB style CAPs

        // In-file utilization (data only)
        public decimal? DataAllocatedMb { get; set; } // size of primary data files (MB)
        public decimal? DataUsedMb { get; set; }      // data used inside those files (MB)
        public decimal? DataFreeInsideMb { get; set; }
        /// <summary>
        /// Worked example: 750 MB used in 1000 MB allocated gives 75 percent; it is null if either
        /// input is missing.
        /// </summary>
        public decimal? FileUsedPct { get; set; }     // DataUsedMb / DataAllocatedMb

        // Capacity gate (authoritative for SQL DB/MI)
        public decimal? DbCapMb { get; set; }         // @@MAX_SIZE (MB) or InstanceMaximumStorageInMegaBytes
        /// <summary>
        /// Worked example: a 8192 MB total size with a 32768 MB cap gives 25 percent.
        /// </summary>
        public decimal? DbCapUsedPct { get; set; }    // TotalSizeMb / DbCapMb

        // Volume headroom (affects growth/log)
        public decimal? DataVolumeFreeMb { get; set; }
        public decimal? LogVolumeFreeMb { get; set; }

        // Log (addendum)
        public decimal? TotalLogSizeMb { get; set; }
        public decimal? LogUsedMb { get; set; }
        public decimal? LogFreeMb { get; set; }
        /// <summary>
        /// The log percentage is kept separate from the data figures, which cover only the data
        /// files.
        /// </summary>
        public decimal? LogUsedPct { get; set; }
    }
}
