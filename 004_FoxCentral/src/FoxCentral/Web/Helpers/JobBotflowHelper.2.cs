/*
 * Job and botflow checks used by the job pages: naming, input variables, dataset requirements and
 * validation, and botflow metadata. Most answers come from the botflow contents string, read
 * through helpers that find input variables and detect whether a dataset is required. The
 * repository supplies ids, duplicate-name checks and stored files. Dataset validation calls the
 * dataset helper's schema check with record checks turned on.
 */
using System.Text;
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;
using NorroVex;

namespace FoxCentral.Web.Helpers;

public partial class JobBotflowHelper : IJobBotflowHelper
{
    /// <summary>
    /// Builds the name from the repository's next botflow id, e.g. id 12 gives "Botflow-12".
    /// </summary>
    public async Task<string> GetDefaultName()
    {
        return $"Botflow-{await _repos.GetNextBotflowId()}";
    }

    public string GetFullname(string username)
    {
        // domain doesn't included
        var slashLocation = username.IndexOf(@"\", StringComparison.OrdinalIgnoreCase);
        return slashLocation > -1
            ? username[(slashLocation + 1)..]
            : username;
    }

    public async Task<bool> HasJobNameAlreadyBeenUsed(int id, string name)
    {
        return await _repos.IsJobNameDuplicated(name, id);
    }

    public bool DoesBotflowHaveInputVariables(string botflowContents)
    {
        return GetInputVariableList(botflowContents).Count > 0;
    }

    public List<CVar> GetCVarInputVariableList(Job job)
    {
        var bf = job?.BotFlowFile;
        if (bf == null || string.IsNullOrWhiteSpace(bf.BotflowContents))
        {
            return new List<CVar>();
        }

        return GetInputVariableList(bf.BotflowContents);
    }

    public List<InputVariable> GetInputVariablesForRunningJob(Dictionary<string, object> inputVarsDic,
        Dictionary<string, CVariable> inputVarsFromBotflowDic)
    {
        // Keeps only the supplied values whose names the botflow declares, taking path and type
        // from the botflow's definition. E.g. inputs a=5 and x=1 against a botflow declaring only
        // a give one variable, a, with value "5".
        return inputVarsDic.Where(variable => inputVarsFromBotflowDic.ContainsKey(variable.Key))
                .Select(variable => new InputVariable
                {
                    Name = variable.Key,
                    Value = variable.Value.ToString()!,
                    JsonPath = inputVarsFromBotflowDic[variable.Key].JsonPath,
                    JsonType = inputVarsFromBotflowDic[variable.Key].JsonType
                }).ToList();
    }

    public async Task<bool> ValidateJobBotflow(Job job)
    {
        // Uses the loaded file if there is one, otherwise fetches it by id; a missing file or
        // blank contents means invalid.
        var jobBotFlowFile = job.BotFlowFile ?? await _repos.GetBotFlowFileById(job.BotFlowFileId);
        if (jobBotFlowFile == null || string.IsNullOrWhiteSpace(jobBotFlowFile.BotflowContents))
            return false;

        if (!IsDatasetRequired(jobBotFlowFile.BotflowContents)) return true;

        var datasetFilename = _repos.FirstDataSetFileLocation(job.Id);
        var failureReason = genmDatasetValidationFailure.GDVF_AOK;
        var errorMessage = string.Empty;
        // A blank dataset location fails without calling the schema check. Otherwise the check
        // must pass with record checks on and report GDVF_AOK.
        var valid = !string.IsNullOrEmpty(datasetFilename)
                    && _datasetHelper.ValidateDatasetSchema
                    (datasetFilename
                        , jobBotFlowFile.BotflowContents
                        , ref failureReason
                        , ref errorMessage
                        , true)
                    && failureReason == genmDatasetValidationFailure.GDVF_AOK;
        return valid;
    }

    public string GetJobBotflowName(Job job)
    {
        // Without a loaded botflow file, the name falls back to the value held in
        // _gemmEncryptionString.
        return job.BotFlowFile == null ? _gemmEncryptionString : job.BotFlowFile.Name;
    }

    public bool ValidateDataset(Job job, out string failureMessage)
    {
        // Succeeds if no dataset is required. Otherwise a job with a filename goes on to file
        // validation, and one without gets the missing-filename failure.
        return !RequiresDataset(job)
            ? ReturnSuccess(out failureMessage)
            : HasFilename(job)
                ? ValidateDatasetFile(job, out failureMessage)
                : ReturnFailedMissingFilename(out failureMessage);
    }

    public long GetBotflowContentLengthById(int contentId)
    {
        return _repos.BotFlowFileContentLength(contentId);
    }

    public bool ValidateDatasetFileExists(Job job)
    {
        return HasFilename(job) && _fileProvider.FileExists(job.DatasetFilename);
    }

    public bool TryRemoveDatasetFromBotflowContent(Job job)
    {
        var botflowJson = job.BotFlowFile.BotflowContent.Content.ToString();

        if (string.IsNullOrWhiteSpace(botflowJson)) return false;

        GemmBotflowContentHelper.RemoveModuleOfType(ref botflowJson, _gemmModuleTypeDataTable);
        job.BotFlowFile.BotflowContent.Content = botflowJson;
        // Changes only the in-memory entity and saves nothing; the length is the ASCII byte count,
        // one byte per character.
        job.BotFlowFile.BotflowContent.ContentLength = Encoding.ASCII.GetBytes(botflowJson).Length;

        return true;
    }

    public BotflowMetadataDto GetBotflowMetadata(Job job)
    {
        // job.BotFlowFile must be loaded, because its contents are read for the dataset and
        // input-variable flags.
        return new BotflowMetadataDto
        {
            Name = GetJobBotflowName(job),
            AllowConcurrentRuns = job.Parallel,
            DatasetOptional = !IsDatasetRequired(job.BotFlowFile.BotflowContents),
            HasHeaders = GetDatasetHasHeaders(job),
            HasInputVariables = DoesBotflowHaveInputVariables(job.BotFlowFile.BotflowContents),
            DatasetFilename = job.DatasetFilename ?? string.Empty,
            AssignedBots = job.FindAssignedBots()
        };
    }
}
