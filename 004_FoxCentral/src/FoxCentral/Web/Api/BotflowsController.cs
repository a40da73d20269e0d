/*
 * Serves botflow projects over api/botflows: listing them, fetching content or metadata, creating,
 * replacing stored content, and forwarding run data. Reads query the Entity Framework context
 * directly through specification objects. Single-botflow reads and updates check per-user access
 * through the user service before returning or writing anything. Writes go through the botflow
 * service or the encrypted file service. Every action except the anonymous run-data endpoint needs
 * the class-level ValidLicense policy plus an Enabled or DesignerOrAdmin policy, and the
 * controller is hidden from API explorer output.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Project;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;

namespace FoxCentral.Web.Api
{
    [Route("api/botflows")]
    [ApiController]
    [Produces("application/json")]
    [Authorize(Policy = "ValidLicense")]
    [ExcludeFromCodeCoverage]
    [ApiExplorerSettings(IgnoreApi = true)]
    public class BotflowsController : ControllerBase
    {
        private readonly IEncryptedFileService encryptedFileService;
        /// <summary>
        /// Used directly for the read queries and for the existence check in Update. Content writes
        /// go through the services instead.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly IBotflowService botflowService;
        private readonly IMapper<Project, BotflowViewModel> botflowViewModelMapper;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        private readonly IJobBotflowHelper jobBotflowHelper;
        private readonly IUserService userService;
        private readonly IDatasetHelper datasetHelper;

        public BotflowsController(IEncryptedFileService encryptedFileService, FoxCentralContext dbContext, IBotflowService botflowService, IMapper<Project, BotflowViewModel> botflowViewModelMapper, ILicenseAPIKeyProvider licenseApiKeyProvider, IJobBotflowHelper jobBotflowHelper, IUserService userService, IDatasetHelper datasetHelper)
        {
            // Every dependency is required, and a null one fails construction.
            this.encryptedFileService = encryptedFileService ?? throw new ArgumentNullException(nameof(encryptedFileService));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.botflowService = botflowService ?? throw new ArgumentNullException(nameof(botflowService));
            this.botflowViewModelMapper = botflowViewModelMapper ?? throw new ArgumentNullException(nameof(botflowViewModelMapper));
            this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
            this.userService = userService ?? throw new ArgumentNullException(nameof(userService));
            this.datasetHelper = datasetHelper ?? throw new ArgumentNullException(nameof(datasetHelper));
        }

        [HttpGet]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [Authorize(Policy = "Enabled")]
        public async Task<ActionResult<BotflowViewModel>> GetAllBotFlows()
        {
            // Deleted projects are filtered out, and Include loads each project's File in the same
            // query.
            var projects = await this.dbContext.Projects.Include(proj => proj.File).Where(new ProjectNotDeletedSpecification()).ToListAsync();
            // The query expression is deferred, so Map runs for each project while the response is
            // being serialized, not at this line.
            return this.Ok(new BotflowCollectionViewModel { Botflows = from project in projects select this.botflowViewModelMapper.Map(project) });
        }

        [HttpGet("{botflowId}")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status403Forbidden)]
        [Authorize(Policy = "Enabled")]
        public async Task<ActionResult> GetById(int botflowId)
        {
            var specification = new ProjectHasIdSpecification(botflowId);
            // File and its Content are loaded in one query, so the whole stored file is in memory
            // before it is passed to the encrypted file service.
            var project = await this.dbContext.Projects.Include(p => p.File).ThenInclude(f => f.Content).FirstOrDefaultAsync(specification);
            // Existence is checked before access. An unknown id gives 404, and a known id the user
            // may not access gives 403.
            if (project is null)
            {
                return this.NotFound();
            }

            var isAllowedAccess = await this.userService.IsUserAllowedToAccessBotflowContent(project, this.User.Identity.Name);
            if (!isAllowedAccess)
            {
                return this.Forbid();
            }

            // The response body is the JSON content of the stored file, not a view model.
            var botflowFileContent = this.encryptedFileService.GetFileContentAsJson(project.File);
            return this.Ok(botflowFileContent);
        }

        [HttpGet("{botflowName}/metadata")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status403Forbidden)]
        [Authorize(Policy = "Enabled")]
        public async Task<ActionResult<BotflowViewModel>> GetMetaDataByName(string botflowName)
        {
            var specification = new ProjectHasFileWithNameSpecification(botflowName);
            // Deleted projects are excluded before the name match, and if several projects share
            // the name the first match is taken.
            var targetProject = await this.dbContext.Projects.Include(proj => proj.File).Where(new ProjectNotDeletedSpecification()).FirstOrDefaultAsync(specification);
            if (targetProject is null)
            {
                return this.NotFound("No botflow found with provided name");
            }

            var isAllowedAccess = await this.userService.IsUserAllowedToAccessBotflowContent(targetProject, this.User.Identity.Name);
            if (!isAllowedAccess)
            {
                return this.Forbid();
            }

            // Only metadata is mapped here; the file Content is not loaded for this lookup.
            var botflow = this.botflowViewModelMapper.Map(targetProject);
            return this.Ok(botflow);
        }

        [HttpPost("{botflowName}")]
        [ProducesResponseType(StatusCodes.Status201Created)]
        [ProducesResponseType(StatusCodes.Status409Conflict)]
        [Authorize(Policy = "DesignerOrAdmin")]
        public async Task<ActionResult> Create(string botflowName, [FromBody] object botflow)
        {
            var username = this.User.Identity.Name;

            try
            {
                // The service assigns the new id. Any InvalidOperationException it throws is
                // caught below and becomes 409 Conflict with the exception message.
                var id = await botflowService.CreateBotflowWithUniqueName(botflowName, botflow, username);
                var responseBody = new BotflowViewModel() { BotflowId = id, BotflowName = botflowName };
                // The Location header points at the GetById route for the new id, for example
                // /api/botflows/42.
                return Created($"/api/botflows/{id}", responseBody);
            }
            catch (InvalidOperationException exception)
            {
                return Conflict(exception.Message);
            }
        }

        [HttpPut("{botflowId}")]
        [ProducesResponseType(StatusCodes.Status204NoContent)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        [ProducesResponseType(StatusCodes.Status403Forbidden)]
        [Authorize(Policy = "DesignerOrAdmin")]
        public async Task<ActionResult> Update(int botflowId, [FromQuery] string versionComment = null, [FromQuery] string blnFirstSave = null, [FromQuery] string strBotVersionNumber = null)
        {
            var username = this.User.Identity.Name;

            var specification = new ProjectHasIdSpecification(botflowId);
            // Only the project row is loaded, without File, because it is needed only for the
            // published check and the access check.
            var project = await this.dbContext.Projects.FirstOrDefaultAsync(specification);
            if (project is null)
            {
                return this.NotFound("No botflow with the provided id found");
            }

            // Checks run in a fixed order: 404, then 400 for published botflows, then 403. A
            // published botflow is therefore refused before its access is checked.
            if (project.IsPublished)
            {
                return this.BadRequest("The botflow is published and cannot be updated");
            }

            var isAllowedAccess = await this.userService.IsUserAllowedToAccessBotflowContent(project, username);
            if (!isAllowedAccess)
            {
                return this.Forbid();
            }

            // The using declaration disposes the stream when the method returns; the braces below
            // only form a scope block.
            using var memoryStream = new System.IO.MemoryStream();
            {
                // The whole body is buffered so it can be checked for emptiness and inspected for
                // flags before it is saved.
                await this.Request.Body.CopyToAsync(memoryStream);

                var botflowData = memoryStream.ToArray();
                // A zero-length body returns 400 before any file is written.
                if (botflowData.Length == 0)
                {
                    return this.BadRequest("Botflow content is empty.");
                }

                // The three flags are derived from the raw bytes and passed to the file service
                // together with the new content.
                var (requiresDataset, hasSteps, hasInputVariables) = datasetHelper.GetJobMetadataFlags(botflowData);
                // The display name saved with the update is obtained from the username through the
                // job botflow helper.
                var userFullName = jobBotflowHelper.GetFullname(username);
                await this.encryptedFileService.UpdateProjectFileAsync(botflowId, botflowData, userFullName, requiresDataset, versionComment, blnFirstSave, strBotVersionNumber, hasSteps: hasSteps, hasInputVariables: hasInputVariables);
                return NoContent();
            }
        }

        [HttpPost("runData")]
        [ProducesResponseType(StatusCodes.Status202Accepted)]
        [AllowAnonymous]
        public async Task<ActionResult> SaveBotflowEvents([FromBody] BotflowRunDataDto runData)
        {
            var statusCode = await botflowService.SendBotflowRunDataToLicenseServer(runData);
            // Whatever status the license server returned, the client gets 202, with that status
            // included in the message body.
            return this.Accepted($"License server response status: {statusCode}");
        }

        private byte[] SerializeObjectToUTF8Bytes(object o)
        {
            var serializedJson = JsonConvert.SerializeObject(o);
            return System.Text.Encoding.UTF8.GetBytes(serializedJson);
        }
    }
}
