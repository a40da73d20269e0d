/*
 * Job and botflow helpers for default and duplicate names, input variables, botflow and dataset
 * validation, content length, dataset removal and metadata; JobBotflowHelper implements it.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;
using NorroVex;

namespace FoxCentral.Web.Helpers;

public interface IJobBotflowHelper
{
    Task<string> GetDefaultName();
    string GetFullname(string username);
    Task<bool> HasJobNameAlreadyBeenUsed(int id, string name);
    bool DoesBotflowHaveInputVariables(string botflowContents);
    List<CVar> GetCVarInputVariableList(Job job);
    /// <summary>
    /// Pairs the supplied values with the variable definitions that the botflow declares.
    /// </summary>
    List<InputVariable> GetInputVariablesForRunningJob(Dictionary<string, object> inputVarsDic,
        Dictionary<string, CVariable> inputVarsFromBotflowDic);
    Task<bool> ValidateJobBotflow(Job job);
    string GetJobBotflowName(Job job);
    bool ValidateDataset(Job job, out string failureMessage);
    long GetBotflowContentLengthById(int contentId);
    bool ValidateDatasetFileExists(Job job);
    bool TryRemoveDatasetFromBotflowContent(Job job);
    BotflowMetadataDto GetBotflowMetadata(Job job);
}
