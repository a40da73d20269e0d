/*
 * Shared enumerations with explicit uint values for data source kinds, dataset validation
 * failures, field data types and import scope, so the numbers stay fixed wherever they are stored
 * or compared.
 */
namespace NorroVex
{
    public enum genmDataSourceType : uint
    {
        /// <summary>
        /// Values in the 100s are catch-all choices, and values in the 200s each name one format.
        /// </summary>
        AllFiles = 100,
        AllSupportedFiles = 101,
        AccessFiles = 200,
        CSVFiles = 201,
        DBaseFiles = 202,
        ExcelFiles = 203,
        FixedWidthFiles = 204,
        SQLFiles = 205,
        XMLFiles = 206,
        MySqlFiles = 207
    }

    public enum genmDatasetValidationFailure : uint
    {
        Unknown = 0,
        MissingFile = 1,
        MissingSchema = 2,
        ColHeaderMismatch = 3,
        MissingColumns = 4,
        ExtraColumns = 5,
        DataTypeMismatch = 6,
        ImportFailure = 7,
        FileTypeMismatch = 8,
        ColumnCountDifference = 9,
        ColumnIndexDifference = 10,
        /// <summary>
        /// The names from here down are aliases that share the values of earlier members, so a
        /// switch cannot list both names of a pair as separate cases.
        /// </summary>
        None = Unknown,
        MinimumFileRequirement = MissingFile,
        ColumnHeaderDifference = ColHeaderMismatch,
        MoreColumnsInFile = ExtraColumns,
        FewerColumnsInFile = MissingColumns,
        ErrorLoadingFile = ImportFailure,
        InvalidFileType = FileTypeMismatch
    }

    public enum genmFTDataTypes : uint
    {
        Null = 0,
        Boolean = 1,
        Byte = 2,
        Integer = 3,
        Long = 4,
        Currency = 5,
        Single = 6,
        Double = 7,
        Date = 8,
        Binary = 9,
        Text = 10,
        LongBinary = 11,
        Memo = 12,
        /// <summary>
        /// Numbering skips 13 and 14.
        /// </summary>
        GUID = 15,
        BigInt = 16,
        VarBinary = 17,
        Char = 18,
        Numeric = 19,
        Decimal = 20,
        Float = 21,
        Time = 22,
        TimeStamp = 23,
        Variable = 24,
        VarIndex = 25,
        IndexedVar = 26
    }

    public enum genmImportType : uint
    {
        /// <summary>
        /// Full is 0, so an unassigned field of this type reads as a full import.
        /// </summary>
        Full = 0,
        ColHeadersOnly = 1,
        First50Records = 2
    }
}
