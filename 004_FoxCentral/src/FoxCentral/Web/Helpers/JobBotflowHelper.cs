/*
 * Answers questions about jobs held in FoxCentralContext: whether a name is taken, what default or
 * display name to show, and a user's full name. Botflow steps are stored as protected file
 * content, so most methods first use the encrypted file service to get readable JSON, then pass it
 * to the botflow content or dataset helpers. ValidateJobBotflow runs the publishing rules in
 * order, using GetCVarInputVariableList, the schedule helper and ValidateDataset, and throws on
 * the first rule that fails. GetFullname and TryRemoveDatasetFromBotflowContent both change
 * tracked entities, but only GetFullname saves them.
 */
using NorroVex;
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Infrastructure.Common;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using System.Data.SqlClient;
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json;
using System.Text;

namespace FoxCentral.Web.Helpers;

public class JobBotflowHelper : BaseContextFactory, IJobBotflowHelper
{
    private readonly FoxCentralContext dbContext;
    private readonly IActiveDirectoryContextHelper adContextHelper;
    private readonly IEncryptedFileService encryptedFileService;
    private readonly IBotflowContentHelper botflowContentHelper;
    private readonly IScheduleHelper scheduleHelper;
    private readonly IDatasetHelper datasetHelper;

    /// <summary>
    /// Every dependency is required, and a null throws at construction. The cVarExtractHelper
    /// argument is stored as botflowContentHelper.
    /// </summary>
    public JobBotflowHelper(FoxCentralContext dbContext,
        IActiveDirectoryContextHelper adContextHelper,
        IEncryptedFileService encryptedFileService,
        IBotflowContentHelper cVarExtractHelper,
        IScheduleHelper scheduleHelper,
        IDatasetHelper datasetHelper)
    {
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        this.adContextHelper = adContextHelper ?? throw new ArgumentNullException(nameof(adContextHelper));
        this.encryptedFileService = encryptedFileService ?? throw new ArgumentNullException(nameof(encryptedFileService));
        this.botflowContentHelper = cVarExtractHelper ?? throw new ArgumentNullException(nameof(cVarExtractHelper));
        this.scheduleHelper = scheduleHelper ?? throw new ArgumentNullException(nameof(scheduleHelper));
        this.datasetHelper = datasetHelper ?? throw new ArgumentNullException(nameof(datasetHelper));
    }

    /// <summary>
    /// Passing the job's own id leaves that job out of the count, so saving an existing job under
    /// its current name is not a clash. Deleted jobs are ignored, and a blank name is never
    /// reported as used.
    /// </summary>
    public async Task<bool> HasJobNameAlreadyBeenUsed(int id, string name)
    {
        if (string.IsNullOrWhiteSpace(name))
        {
            return false;
        }

        var count = await this.dbContext.Jobs.Where(new JobHasNameSpecification(name))
            .Where(j => j.Id != id)
            .Where(new JobIsNotDeletedSpecification())
            .CountAsync();

        return count > 0;
    }

    /// <summary>
    /// Returns an empty string for a blank username, and the username itself when no matching user
    /// exists or no full name can be put together.
    /// </summary>
    public string GetFullname(string username)
    {
        if (string.IsNullOrWhiteSpace(username))
        {
            return string.Empty;
        }

        var user = this.dbContext.FoxCentralUsers.FirstOrDefault(new UserHasUsernameSpecification(username));

        if (user is null)
        {
            return username;
        }

        if (!string.IsNullOrWhiteSpace(user.FirstName) && !string.IsNullOrWhiteSpace(user.LastName))
        {
            return user.FirstName + " " + user.LastName;
        }

        // Names stored on the user win. Only parts that are still blank are filled from Active
        // Directory, so a stored first name is never overwritten.
        var (firstname, lastname) = this.adContextHelper.GetUserFullName(username);
        var changed = false;

        if (string.IsNullOrWhiteSpace(user.FirstName) && !string.IsNullOrWhiteSpace(firstname))
        {
            user.FirstName = firstname;
            changed = true;
        }

        if (string.IsNullOrWhiteSpace(user.LastName) && !string.IsNullOrWhiteSpace(lastname))
        {
            user.LastName = lastname;
            changed = true;
        }

        // Saves only when a value was filled in, so later calls find the name in the database and
        // skip the directory lookup.
        if (changed)
        {
            this.dbContext.SaveChanges();
        }

        if (string.IsNullOrWhiteSpace(user.FirstName) || string.IsNullOrWhiteSpace(user.LastName))
        {
            return username;
        }

        return user.FirstName + " " + user.LastName;
    }

    /// <summary>
    /// The substring keeps the leading space, which int.TryParse accepts as leading whitespace.
    /// "New botflow 12" gives 12, while "New botflow" or "New botflow copy" gives 0.
    /// </summary>
    private int GetItemFromName(string name)
    {
        var lastSpacePos = name.LastIndexOf(' ');
        if (lastSpacePos == -1)
        {
            return 0;
        }

        if (!int.TryParse(name.Substring(lastSpacePos), out var num))
        {
            num = 0;
        }

        return num;
    }

    /// <summary>
    /// Picks the first free number after the unbroken run that starts at 0 (the bare name). For
    /// existing names "New botflow", "New botflow 1" and "New botflow 3", the numbers are 0, 1, 3;
    /// first reaches 1 and stops at 3, so the result is "New botflow 2".
    /// </summary>
    public async Task<string> GetDefaultName()
    {
        var list = await this.dbContext.Jobs.Where(new JobHasNameLikeSpecification("New botflow")).ToListAsync();
        var numbers = list.Select(j => GetItemFromName(j.Name)).OrderBy(i => i);
        // Starting at -1 means that if no matching jobs exist, or none maps to 0, num becomes 0
        // and the bare name is returned.
        var first = -1;
        foreach (var number in numbers)
        {
            // The walk stops at the first gap. A repeated number also stops it: 0, 0 stops at the
            // second 0 and gives "New botflow 1".
            if (number - 1 != first)
            {
                break;
            }
            else
            {
                first = number;
            }
        }

        var num = first + 1;

        return num == 0 ? "New botflow" : "New botflow " + num;
    }

    /// <summary>
    /// Takes contents that are already readable, unlike GetCVarInputVariableList, which decrypts
    /// the job's stored file itself.
    /// </summary>
    public bool DoesBotflowHaveInputVariables(string botflowContents)
    {
        if (string.IsNullOrWhiteSpace(botflowContents))
        {
            return false;
        }

        var cVarsInputList = this.botflowContentHelper.GetInputVariableList(botflowContents);
        return cVarsInputList is not null && cVarsInputList.Count > 0;
    }

    public List<CVar> GetCVarInputVariableList(Job job)
    {
        job = job ?? throw new ArgumentNullException(nameof(job));

        // A job without a project, file or content has no declared inputs, so an empty list is
        // returned instead of throwing.
        if (job.Project is null || job.Project.File is null || job.Project.File.Content is null)
        {
            return new List<CVar>();
        }

        var contents = this.encryptedFileService.GetFileContentAsJson(job.Project.File);
        var cVarsInputList = this.botflowContentHelper.GetInputVariableList(contents);

        return cVarsInputList;
    }

    /// <summary>
    /// Runs in two passes. The first makes sure every required botflow variable was supplied. The
    /// second rejects any unknown key or any value that fails ValidateInput. The first failure
    /// throws ArgumentException.
    /// </summary>
    public List<InputVariable> GetInputVariablesForRunningJob(Dictionary<string, object> inputVarsDic, Dictionary<string, CVariable> inputVarsFromBotflowDic)
    {
        inputVarsDic = inputVarsDic ?? throw new ArgumentNullException(nameof(inputVarsDic));
        inputVarsFromBotflowDic = inputVarsFromBotflowDic ?? throw new ArgumentNullException(nameof(inputVarsFromBotflowDic));

        foreach (var inputVar in inputVarsFromBotflowDic)
        {
            if (!inputVar.Value.InputVarRequired)
            {
                continue;
            }

            if (!inputVarsDic.ContainsKey(inputVar.Key))
            {
                throw new ArgumentException("Required input variable " + inputVar.Key + " was not provided.");
            }
        }

        var result = new List<InputVariable>();
        foreach (var inputVar in inputVarsDic)
        {
            if (!inputVarsFromBotflowDic.ContainsKey(inputVar.Key))
            {
                throw new ArgumentException("An input variable was received that does not correspond to any of the input variables " +
                    "stored in the botflow: " + inputVar.Key);
            }

            var cVarInput = inputVarsFromBotflowDic[inputVar.Key];
            var validationErrorMessage = string.Empty;

            if (!ValidateInput(cVarInput, inputVar.Value, out validationErrorMessage))
            {
                throw new ArgumentException($"Invalid input variable: {inputVar.Key}. {validationErrorMessage}");
            }

            // Writes the supplied value into the caller's CVariable, so inputVarsFromBotflowDic is
            // changed as a side effect.
            inputVarsFromBotflowDic[inputVar.Key].SetJsonValue(inputVar.Value);
        }

        // Built from every botflow variable, not only the supplied ones, so optional variables
        // that were left out still appear with whatever value their CVariable already held.
        result = inputVarsFromBotflowDic.Select(x => x.Value.ToInputVariable()).ToList();
        return result;
    }

    /// <summary>
    /// Checks the runtime type of the value, as produced by JSON deserialisation where whole
    /// numbers arrive as long. An omitted optional variable passes; a null for a required one fails
    /// every case.
    /// </summary>
    private bool ValidateInput(CVariable cVarInput, object inputValue, out string errorMessage)
    {
        errorMessage = string.Empty;

        if (!cVarInput.InputVarRequired && inputValue == null)
        {
            return true;
        }

        switch (cVarInput.DataType)
        {
            case CVariableDataType.Boolean:
                if (!(inputValue is bool))
                {
                    errorMessage = "A boolean value must be provided.";
                    return false;
                }

                break;
            case CVariableDataType.Double:
                // A whole number such as 5 arrives as long and is accepted as a double. The
                // reverse is not allowed: 5.0 fails the Integer case.
                if (!(inputValue is double) && !(inputValue is long))
                {
                    errorMessage = "A double value must be provided.";
                    return false;
                }

                break;
            case CVariableDataType.Integer:
                if (!(inputValue is long) && !(inputValue is int))
                {
                    errorMessage = "An integer value must be provided.";
                    return false;
                }

                break;
            case CVariableDataType.DateTime:
                // Only a DateTime whose Kind is Utc passes. A local or unspecified DateTime, or a
                // string, gets the ISO 8601 message.
                if (!(inputValue is DateTime) || Convert.ToDateTime(inputValue).Kind != DateTimeKind.Utc)
                {
                    errorMessage = "A date time value in ISO 8601 format must be provided.";
                    return false;
                }

                break;
            case CVariableDataType.String:
                // Any non-null value with non-blank text passes, so a number sent for a String
                // variable is accepted. Empty or whitespace-only text fails.
                if (string.IsNullOrWhiteSpace(inputValue?.ToString()))
                {
                    errorMessage = "A string value must be provided";
                    return false;
                }

                break;

            // Data types without a case here are always rejected, so a new CVariableDataType needs
            // its own case.
            default:
                errorMessage = "Invalid input variable data type.";
                return false;
        }

        return true;
    }

    /// <summary>
    /// Returns true or throws InvalidOperationException. The checks run in this order: enabled bot,
    /// steps, no inputs when scheduled, configured schedules, start events, dataset.
    /// </summary>
    public async Task<bool> ValidateJobBotflow(Job job)
    {
        // Only bot ids assigned to the job are counted against the Bots table, so assigned bots
        // that are disabled or missing from the table do not count.
        var assignedBotIds = job.Bots.Select(b => b.BotId).ToHashSet();
        var enabledBotCount = await this.dbContext.Bots
            .Where(b => assignedBotIds.Contains(b.Id))
            .Where(b => b.Enabled)
            .CountAsync();

        if (enabledBotCount < 1)
        {
            throw new InvalidOperationException("JobBotflow needs to have at least one enabled Bot assigned.");
        }

        // Reads job.Project.FileId directly, so the job's Project must be loaded before this call.
        var file = await this.encryptedFileService.GetUnprotectedFileContentAsync(job.Project.FileId);
        if (file is null || file.Length == 0)
        {
            throw new InvalidOperationException("JobBotflow needs to have steps.");
        }

        // Scheduled runs have no way to supply values, so a scheduled job must declare no input
        // variables.
        if (job.Schedules.Count > 0)
        {
            var inputVariables = GetCVarInputVariableList(job);
            if (inputVariables is not null && inputVariables.Count > 0)
            {
                throw new InvalidOperationException("JobBotflow needs to have no input variables if it has scheduled events");
            }
        }

        foreach (var schedule in job.Schedules)
        {
            if (this.scheduleHelper.ValidateSchedule(schedule) != Constants.ConfigureScheduleStatus.Configured)
            {
                throw new InvalidOperationException("JobBotflow needs all schedules to be configured");
            }
        }

        // Each schedule is one start event, and manual start adds one unless AllowManualStart is
        // false. A job with no schedules and manual start turned off fails.
        var startCount = job.Schedules.Count + (job.AllowManualStart == false ? 0 : 1);
        if (startCount < 1)
        {
            throw new InvalidOperationException("JobBotflow needs at least 1 start event");
        }

        if (!ValidateDataset(job, out var failureMessage))
        {
            throw new InvalidOperationException("JobBotflow needs a valid dataset file");
        }

        return true;
    }

    /// <summary>
    /// A name the user has edited is kept as it is. Otherwise the file name is shown, with the job
    /// name in brackets unless the two differ only in case: job "Invoices" with file "invoices"
    /// shows "invoices", while job "Run" with file "Invoices" shows "Invoices (Run)".
    /// </summary>
    public string GetJobBotflowName(Job job)
    {
        job = job ?? throw new ArgumentNullException(nameof(job));

        if (job.NameUpdated || job.Project is null || job.Project.File is null)
        {
            return job.Name;
        }

        if (String.Compare(job.Name, job.Project.File.FileName, true) == 0)
        {
            return job.Project.File.FileName;
        }

        return job.Project.File.FileName + " (" + job.Name + ")";
    }

    /// <summary>
    /// Returns true at once when the botflow steps do not use a dataset. Otherwise checks, in
    /// order, that the file is reachable, its size, and its schema against the botflow, and sets
    /// failureMessage to explain the first failure.
    /// </summary>
    public bool ValidateDataset(Job job, out string failureMessage)
    {
        failureMessage = string.Empty;

        var botflowFileBytes = job.Project?.File?.Content?.Bytes;
        var botflowContent = Encoding.UTF8.GetString(this.encryptedFileService.GetUnprotectedFileContent(botflowFileBytes));

        if (!this.datasetHelper.IsDatasetRequired(botflowContent))
        {
            return true;
        }

        var fileLength = this.datasetHelper.GetFileLength(job.DatasetFilePath);
        // A length of 0 is how the dataset helper reports a missing or unreachable file, so it
        // gets the same message as MinimumFileRequirement.
        if (fileLength == 0)
        {
            failureMessage = "The dataset file must be accessible from the Examplesoft RPA Central server.";
            return false;
        }

        if (!this.datasetHelper.ValidateFileSize(fileLength))
        {
            failureMessage = $"The dataset file must be less than {this.datasetHelper.DatasetFileSizeMaximumInMb}MB.";
            return false;
        }

        var validationFailure = genmDatasetValidationFailure.None;
        var failureDetails = string.Empty;

        // Both reference arguments are filled by the helper. failureDetails is only added to the
        // message for column mismatches and load errors.
        var isValid = this.datasetHelper.ValidateDatasetSchema(job.DatasetFilePath, botflowContent, ref validationFailure, ref failureDetails, false);
        if (!isValid)
        {
            switch (validationFailure)
            {
                case genmDatasetValidationFailure.MinimumFileRequirement:
                    failureMessage = "The dataset file must be accessible from the Examplesoft RPA Central server.";
                    break;
                case genmDatasetValidationFailure.ColumnCountDifference:
                case genmDatasetValidationFailure.ColumnHeaderDifference:
                case genmDatasetValidationFailure.ColumnIndexDifference:
                    failureMessage = $"The dataset file must match the dataset configured in the associated botflow steps: {failureDetails}";
                    break;
                case genmDatasetValidationFailure.MoreColumnsInFile:
                    failureMessage = $"The dataset file must match the dataset configured in the associated botflow steps: {"The file has more columns than the schema."}";
                    break;
                case genmDatasetValidationFailure.FewerColumnsInFile:
                    failureMessage = $"The dataset file must match the dataset configured in the associated botflow steps: {"The file has less columns than the schema."}";
                    break;
                case genmDatasetValidationFailure.ErrorLoadingFile:
                    failureMessage = $"Failed to load the file. {failureDetails}";
                    break;
                case genmDatasetValidationFailure.None:
                    failureMessage = "An unknown error has occurred.";
                    break;
                case genmDatasetValidationFailure.InvalidFileType:
                    failureMessage = "The dataset file must be a CSV file.";
                    break;
            }
        }

        // Failure kinds without a case leave failureMessage empty, but the method still returns
        // false.
        return isValid;
    }

    /// <summary>
    /// Looks only at whether the file exists and is reachable. It does not check size or schema,
    /// unlike ValidateDataset.
    /// </summary>
    public bool ValidateDatasetFileExists(Job job) => this.datasetHelper.GetFileLength(job.DatasetFilePath) > 0;


    /// <summary>
    /// Returns the stored byte length of a FileContent row without loading the bytes into the
    /// entity, or -1 if the row is missing or any error occurs.
    /// </summary>
    public long GetBotflowContentLengthById(int contentId)
    {
        try
        {
            // PostgreSQL's form beside the T-SQL, on the context's own database.
            if (this.dbContext.Database.IsNpgsql())
            {
                return this.dbContext.FileContent.Where(f => f.Id == contentId).Select(f => (long?)f.Bytes.Length).FirstOrDefault() ?? -1;
            }

            // On SQL Server it opens a separate connection from the FoxCentralDb connection string
            // rather than the context's own connection.
            using (var connection = new SqlConnection(Configuration.GetConnectionString("FoxCentralDb")))
            {
                var command = new SqlCommand();
                command.Connection = connection;
                command.CommandText = "SELECT DATALENGTH(Bytes) FROM FileContent WHERE Id = @contentId";
                command.Parameters.AddWithValue("@contentId", contentId);

                connection.Open();

                using (var reader = command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // DATALENGTH returns bigint for this column, which is why the value is
                        // cast to long. A NULL Bytes value makes the cast throw, and the catch
                        // below turns that into -1.
                        return (long)reader[0];
                    }
                }
            }
        }
        catch (Exception)
        {

        }

        return -1;
    }

    /// <summary>
    /// Returns true only when the botflow used a dataset and its content was rewritten. A job with
    /// no content, blank content or no dataset is left unchanged.
    /// </summary>
    public bool TryRemoveDatasetFromBotflowContent(Job job)
    {
        if (job is null)
        {
            throw new ArgumentNullException(nameof(job));
        }

        if (job.Project is null || job.Project.File is null || job.Project.File.Content is null)
        {
            return false;
        }

        var content = this.encryptedFileService.GetFileContentAsJson(job.Project.File);

        if (string.IsNullOrWhiteSpace(content))
        {
            return false;
        }

        if (this.datasetHelper.IsDatasetRequired(content))
        {
            // Round-trips the JSON through BotflowContentWithoutDataset. Json.NET ignores members
            // that type does not declare, so the dataset parts are dropped from the re-serialised
            // text.
            var withoutDataset = JsonConvert.DeserializeObject<BotflowContentWithoutDataset>(content);
            var json = JsonConvert.SerializeObject(withoutDataset);

            // The content is protected again and written back to the tracked entity. Nothing is
            // saved here, so the caller must save the context to keep the change.
            job.Project.File.Content.Bytes = this.encryptedFileService.GetProtectedFileContent(Encoding.UTF8.GetBytes(json));

            return true;
        }

        return false;
    }

    public BotflowMetadataDto GetBotflowMetadata(Job job)
    {
        if (job is null)
        {
            throw new ArgumentNullException(nameof(job));
        }

        var botflowFileBytes = job.Project?.File?.Content?.Bytes;
        var botflowContent = Encoding.UTF8.GetString(this.encryptedFileService.GetUnprotectedFileContent(botflowFileBytes));
        var metadata = this.botflowContentHelper.GetBotflowMetadata(botflowContent);

        // ConnectionCount adds up the seven connection kinds the metadata reports. A botflow with
        // 2 Excel and 1 SQL connection gives 3.
        var metadataDto = new BotflowMetadataDto()
        {
            Id = job.Id,
            Name = job.Name,
            Description = job.Description,
            VariableCount = metadata.Variables,
            ListCount = metadata.LookupLists,
            TaskCount = metadata.Tasks,
            ActionCount = metadata.Actions,
            ConnectionCount = metadata.ExcelConnections + metadata.SQLConnections + metadata.PDFConnections + metadata.SlackConnections +
                metadata.NWCConnections + metadata.FTPConnections + metadata.EmulatorConnections,
        };

        return metadataDto;
    }
}
