/*
 * Fields of a job form, plus an edit variant that adds the job id; DataSetId is optional.
 */
namespace FoxCentral.Web.DataServices.Entities.Jobs;

public interface IJobViewModel
{
    string Name { get; set; }
    int? DataSetId { get; set; }
    bool Parallel { get; set; }
    int BotFlowFileId { get; set; }
    IList<string> AssignedBots { get; set; }
}

public interface IJobEditViewModel : IJobViewModel
{
    int JobId { get; set; }
}
