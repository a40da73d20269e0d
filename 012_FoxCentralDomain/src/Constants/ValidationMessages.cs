/*
 * Collects user-facing validation texts for data sets, jobs, uploaded files, file locations, bot
 * assignment and user accounts, as string constants for callers to show.
 */
namespace FoxCentral.Domain.Constants
{
    /// <summary>
    /// Several constants share a subject and split it into cases, such as DataSetTitleRequired and
    /// DataSetTitleIsNotUnique for a missing value versus a duplicate one.
    /// </summary>
    public class ValidationMessages
    {
        public const string DataSetTitleRequired =
            "Data set title is required.";
        
        public const string JobNameRequired =
            "Job name is required.";
        
        public const string JobNameIsNotUnique =
            "Job with the same name has been already created. Please provide unique name.";

        public const string BotflowFileRequired =
            "Botflow file is required.";
        
        public const string UploadFileRequired =
            "Data file is required.";
        
        public const string FileLocationRequired =
            "File location is required.";

        /// <summary>
        /// FileLocationRequired, FileLocationAccessDenied and FileLocationNotFound split a location
        /// problem into missing input, denied access and an unreachable path.
        /// </summary>
        public const string FileLocationAccessDenied =
            "Access to the file was denied.";

        /// <summary>
        /// The text names .csv, so it must stay in step wherever upload types are checked.
        /// </summary>
        public const string FileTypeIsInvalid =
            "Please upload a .csv file.";

        public const string FileLocationNotFound =
            "The network path was not found.";
        
        public const string BotIsRequired =
            "Job must have at least one assigned bot.";
        
        public const string DataSetTitleIsNotUnique =
            "A data set with the same name has already been created. Please provide a unique name.";

        public const string DataSetNotSelected =
            "Please select a valid file to upload.";

        public const string ProjectFileHasVariables =
            "Jobs with input variables cannot be scheduled.";

        public const string UsernameRequired =
            "Username is required.";

        public const string AdminRoleDisabled =
            "An Administrator cannot be disabled.";

        public const string UsernameAlreadyExists =
            "User with the same username already exists";
    }
}
