/*
 * Converts a run report into the Licensing run-data event, filling in a placeholder file name and
 * the computer's domain where the report lacks them.
 */
using System.Runtime.Versioning;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using System.DirectoryServices.ActiveDirectory;

using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Maps BotflowRunDataDto to BotflowRunData.
/// </summary>
public class RunDataDtoMapper : IMapper<BotflowRunDataDto, BotflowRunData>
{
    public const string UnsavedBotflow = "UNSAVED";

    [SupportedOSPlatform("windows")]
    public BotflowRunData Map(BotflowRunDataDto inputDto)
    {
        // NumberOfRuns is counted on one side only: 5 runs with Published true give PublishedRuns
        // 5 and UnpublishedRuns 0, and the reverse when the botflow is unpublished.
        var result = new BotflowRunData
        {
            BotflowFileName = inputDto.BotflowFileName ?? UnsavedBotflow,
            BotflowId = inputDto.BotflowId,
            Domain = inputDto.Domain,
            MachineName = inputDto.MachineName,
            Published = inputDto.Published,
            PublishedRuns = inputDto.Published ? inputDto.NumberOfRuns : 0,
            UnpublishedRuns = inputDto.Published ? 0 : inputDto.NumberOfRuns
        };
        if (string.IsNullOrWhiteSpace(result.Domain))
        {
            try
            {
                // GetComputerDomain throws when the machine is not joined to a domain; the catch
                // then leaves Domain as an empty string.
                result.Domain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name;
            }
            catch { result.Domain = ""; }
        }

        return result;
    }
}
