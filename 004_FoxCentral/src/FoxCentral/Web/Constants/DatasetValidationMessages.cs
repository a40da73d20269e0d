/*
 * User-facing dataset validation messages.
 */
namespace FoxCentral.Web.Constants
{
    public class DatasetValidationMessages
    {
        public const string MissingFile = "The dataset file must be accessible from the Cytemex RPA Central server.";
        public const string FileTypeMismatch = "The dataset file must be a CSV file.";
        /// <summary>
        /// The {0} placeholder is filled through string.Format; a value of 10 gives "less than
        /// 10MB".
        /// </summary>
        public const string FileTooLarge = "The dataset file must be less than {0}MB.";
        /// <summary>
        /// Here {0} receives the structure detail, and ImportFailure below receives the failure
        /// text the same way.
        /// </summary>
        public const string WrongStructure = "The dataset file must match the dataset configured in the associated botflow steps: {0}";
        public const string ImportFailure = "Failed to load the file. {0}";
        public const string MissingColumns = "The file has less columns than the schema.";
        public const string ExtraColumns = "The file has more columns than the schema.";
        public const string Unknown = "An unknown error has occurred.";
    }
}
