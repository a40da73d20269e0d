/*
 * Builds the Licensing publish event for a project, identified only by its botflow signature.
 * Published copies the project's flag, so the same mapper reports both publish and unpublish.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;

namespace FoxCentral.Web.Mappers;
/// <summary>
/// Maps a Project to BotflowPublishedData.
/// </summary>
public class ProjectToPublishedDataMapper : IMapper<Project, BotflowPublishedData>
{
    public BotflowPublishedData Map(Project project)
    {
        return new BotflowPublishedData
        {
            BotflowSignature = project.BotflowSignature,
            Published = project.IsPublished,
        };
    }
}
