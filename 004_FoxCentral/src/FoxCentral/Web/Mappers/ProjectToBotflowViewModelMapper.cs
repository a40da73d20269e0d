/*
 * Turns a Project into the botflow list view model, taking the display name from the project's
 * file name; a project whose File is null throws NullReferenceException.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers;
/// <summary>
/// Maps a Project to BotflowViewModel.
/// </summary>
public class ProjectToBotflowViewModelMapper : IMapper<Project, BotflowViewModel>
{
    public BotflowViewModel Map(Project inputDto)
    {
        return new BotflowViewModel
        {
            BotflowName = inputDto.File.FileName,
            BotflowId = inputDto.Id,
            IsPublished = inputDto.IsPublished
        };
    }
}
