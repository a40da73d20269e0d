/*
 * Builds the Licensing deletion event for a project, always with Deleted set to true. The domain
 * comes from the domain helper and the machine name from the host running this code, not from the
 * project, so both describe where the deletion was reported.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;

namespace FoxCentral.Web.Mappers;
/// <summary>
/// Maps a Project to BotflowDeletedData.
/// </summary>
public class ProjectToDeletedDataMapper : IMapper<Project, BotflowDeletedData>
{
    private readonly IDomainHelper domainHelper;

    public ProjectToDeletedDataMapper(IDomainHelper domainHelper)
    {
        this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
    }

    public BotflowDeletedData Map(Project project)
    {
        return new BotflowDeletedData
        {
            BotflowId = project.Id,
            Domain = domainHelper.TryGetDomainName(),
            MachineName = Environment.MachineName,
            BotflowSignature = project.BotflowSignature,
            Deleted = true,
        };
    }
}
