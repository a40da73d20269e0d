/*
 * Declares async version operations for botflows: listing by botflow or project id, fetching a
 * single version, reading version information, restoring, saving and deleting. Restore and save
 * also take the acting user's name.
 */
using FoxCentral.Web.Models.ViewModels;
using Microsoft.AspNetCore.Mvc;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Services
{
    public interface IBotflowVersionService
    {
        Task<List<BotflowVersionViewModel>> GetVersionsByBotflowId(int botflowId);

        Task<List<BotflowVersionViewModel>> GetVersionsByProjectId(int projectId);

        Task<BotflowVersionViewModel> GetVersionById(int versionId);

        /// <summary>
        /// Unlike its siblings, this returns an MVC ActionResult, so an implementation can hand
        /// back an HTTP result in place of the view model.
        /// </summary>
        Task<ActionResult<BotflowVersionInfoViewModel>> GetVersionInformation(int botflowId);

        Task<BotflowVersionViewModel> RestoreVersion(int versionId, string restoredBy);

        Task<BotflowVersionViewModel> SaveNewVersion(SaveBotflowVersionDto dto, string createdBy);

        Task DeleteVersion(int versionId);
    }
}
