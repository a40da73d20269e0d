/*
 * Manages botflow projects kept as encrypted files. It creates a project from a serialized botflow
 * after checking the file name, and reads a job's project file back as JSON to build JSON schemas
 * for its input and output variables. It also checks whether a project declares input variables
 * and forwards botflow run data to the license server. All database work goes through the one
 * injected context. Before run data tied to a project is sent, the project is given a saved
 * signature if it lacks one.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Analytics;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Constants;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using JSchema = Newtonsoft.Json.Schema.JSchema;

namespace FoxCentral.Web.Services
{
    public class BotflowService : IBotflowService
    {
        private readonly FoxCentralContext dbContext;
        private readonly IEncryptedFileService encryptedFileService;
        /// <summary>
        /// Converts one botflow variable into the JSON schema used as a property of the input or
        /// output schema.
        /// </summary>
        private readonly IMapper<NorroVex.CVar, JSchema> cVarToJSchemaMapper;
        /// <summary>
        /// Turns a finished input or output schema into the DTO placed in the returned view model.
        /// </summary>
        private readonly IMapper<JSchema, JobSchemaDto> jSchematoJobVMMapper;
        private readonly IBotflowContentHelper botflowContentHelper;
        private readonly ILicenseServiceClient licenseClient;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        private readonly ILogger<BotflowService> logger;
        private readonly IMapper<Job, BotflowRunData> jobToRunDataMapper;
        private readonly IMapper<BotflowRunDataDto, BotflowRunData> runDataDtoMapper;
        private readonly IAnalyticsClient analyticsClient;

        public BotflowService(FoxCentralContext dbContext,
            IEncryptedFileService encryptedFileService,
            IMapper<NorroVex.CVar, JSchema> cVarToJSchemaMapper,
            IMapper<JSchema, JobSchemaDto> jSchemaToJobVMMapper,
            IBotflowContentHelper botflowContentHelper,
            ILicenseServiceClient licenseClient,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            ILoggerFactory loggerFactory,
            IMapper<BotflowRunDataDto, BotflowRunData> runDataDtoMapper,
            IMapper<Job, BotflowRunData> jobToRunDataMapper,
            IAnalyticsClient analyticsClient
        )
        {
            this.dbContext = dbContext;
            this.encryptedFileService = encryptedFileService;
            this.cVarToJSchemaMapper = cVarToJSchemaMapper;
            this.jSchematoJobVMMapper = jSchemaToJobVMMapper;
            this.botflowContentHelper = botflowContentHelper;
            this.licenseClient = licenseClient;
            this.licenseApiKeyProvider = licenseApiKeyProvider;
            this.runDataDtoMapper = runDataDtoMapper;
            this.jobToRunDataMapper = jobToRunDataMapper;
            // Only this dependency is null-checked; the others are stored as given.
            this.analyticsClient = analyticsClient ?? throw new ArgumentNullException(nameof(analyticsClient));
            logger = loggerFactory.CreateLogger<BotflowService>();
        }

        public async Task<int> CreateBotflowWithUniqueName(string botflowName, object botflow, string userName)
        {
            var fileNameSpec = new Domain.Specifications.Project.ProjectHasFileWithNameSpecification(botflowName);

            // Only projects that are not deleted are searched, so a deleted project's file name
            // can be used again.
            var project = await dbContext.Projects
                .Include(proj => proj.File)
                .Where(new Domain.Specifications.Project.ProjectNotDeletedSpecification())
                .Where(fileNameSpec).FirstOrDefaultAsync();

            // A name clash throws rather than renaming; on success the new project's id is
            // returned.
            if (project != null)
                throw new InvalidOperationException($"A botflow already exists with file name '{botflowName}'. Botflow file names must be unique.");
            // The botflow object is stored as its JSON text in UTF-8 bytes.
            int newProjectId = await encryptedFileService.CreateProjectWithFileAsync(botflowName, userName, SerializeObjectToUTF8Bytes(botflow));
            return newProjectId;
        }

        public async Task<JobSchemaViewModel> GetJobSchema(int jobId)
        {
            var jobHasIdSpec = new Domain.Specifications.Job.JobHasIdSpecification(jobId);
            // Project, File and Content are loaded in one query so GetFileContentAsJson has the
            // stored content to read.
            var job = await dbContext.Jobs
                .Include(j => j.Project)
                .ThenInclude(proj => proj.File)
                .ThenInclude(file => file.Content)
                .Where(jobHasIdSpec).FirstOrDefaultAsync();

            // An unknown job id yields null, not an exception, so callers must check the result.
            if (job == null)
                return null;

            var botflow = encryptedFileService.GetFileContentAsJson(job.Project.File);
            return ExtractJobSchema(botflow);
        }

        public bool DoesProjectHaveVariables(int botflowId)
        {
            var projectHasIDSpec = new Domain.Specifications.Project.ProjectHasIdSpecification(botflowId);
            // Synchronous query; SingleOrDefault throws if more than one project matches the id.
            var project = dbContext.Projects
                .Include(x => x.File)
                .ThenInclude(x => x.Content)
                .SingleOrDefault(projectHasIDSpec);

            var botflowJson = encryptedFileService.GetFileContentAsJson(project.File);
            // Only input variables are counted; output variables alone never make this return
            // true.
            var inputVars = CVariableMapper.MapCVarListToCVariableList(botflowContentHelper.GetInputVariableList(botflowJson));

            return inputVars.Count() > 0;
        }

        public async Task<HttpStatusCode> SendBotflowRunDataToLicenseServer(BotflowRunDataDto runDataDto)
        {
            var apiKey = licenseApiKeyProvider.GetAPIKey();
            var runData = runDataDtoMapper.Map(runDataDto);
            // A BotflowId of 0 skips the lookup and sends the run data exactly as mapped from the
            // DTO.
            if (runDataDto.BotflowId != 0)
            {
                // The DTO's BotflowId is matched against a job's project id. The first matching
                // job then supplies the file name (its Name) and the BotflowId (its own Id), so
                // project 7 whose job has id 12 is sent as BotflowId 12.
                var job = await dbContext.Jobs.Include(j => j.Project).Where(new Domain.Specifications.Job.JobHasProjectIdSpecification(runDataDto.BotflowId)).FirstOrDefaultAsync();
                if (job != null)
                {
                    await EnsureBotflowSignature(job.Project);
                    runData.BotflowSignature = job.Project.BotflowSignature;
                    runData.BotflowFileName = job.Name;
                    runData.BotflowId = job.Id;
                }
            }
            // The status code is returned as is; no status is treated as an error here.
            var response = await licenseClient.SendBotflowRunEvents(apiKey, runData);
            logger.LogDebug($"License server response status code after sending botflow run data: {response}");
            return response;
        }

        /// <summary>
        /// The job's Project must already be loaded, since the signature step reads it and may
        /// update it.
        /// </summary>
        public async Task<HttpStatusCode> SendBotflowRunDataToLicenseServer(Job jobWithProject)
        {
            var apiKey = licenseApiKeyProvider.GetAPIKey();
            // Runs before mapping so the mapped run data can pick up a newly created signature.
            await EnsureBotflowSignature(jobWithProject.Project);
            var runData = jobToRunDataMapper.Map(jobWithProject);
            var response = await licenseClient.SendBotflowRunEvents(apiKey, runData);
            logger.LogDebug($"License server response status code after sending botflow run data: {response}");
            return response;
        }

        /// <summary>
        /// Gives a project a random GUID signature the first time one is needed and saves it at
        /// once, so every later run report for that project carries the same value.
        /// SaveChangesAsync also writes any other pending changes tracked by the shared context.
        /// </summary>
        private async Task EnsureBotflowSignature(Project botflow)
        {
            if (string.IsNullOrWhiteSpace(botflow.BotflowSignature))
            {
                botflow.BotflowSignature = Guid.NewGuid().ToString();
                dbContext.Update(botflow);
                await dbContext.SaveChangesAsync();
            }
        }

        private JobSchemaViewModel ExtractJobSchema(string botflow)
        {
            // Both schemas come from the same botflow JSON; only the variable list, title and
            // variable kind differ.
            var inputVariableSchema = BuildJobVariableSchema(botflowContentHelper.GetInputVariableList, "Inputs", botflow, JobVariableType.Input);
            var outputVariableSchema = BuildJobVariableSchema(botflowContentHelper.GetOutputVariableList, "Job Output Definition", botflow, JobVariableType.Output);

            var result = new JobSchemaViewModel()
            {
                Inputs = jSchematoJobVMMapper.Map(inputVariableSchema),
                Outputs = jSchematoJobVMMapper.Map(outputVariableSchema)
            };

            return result;
        }

        /// <summary>
        /// Builds an object schema with one property per extracted variable, and only input
        /// variables can be marked required. For inputs A (required) and B, Properties holds A and
        /// B and Required holds only A; for outputs, Required stays empty.
        /// </summary>
        private JSchema BuildJobVariableSchema(Func<string, List<NorroVex.CVar>> botflowVariableExtractor, string schemaTitle, string botflow, JobVariableType variableType)
        {
            var variableSchema = new JSchema()
            {
                Type = JSchemaType.Object,
                Title = schemaTitle
            };

            botflowVariableExtractor(botflow).ForEach(prop =>
            {
                variableSchema.Properties.Add(prop.Name, cVarToJSchemaMapper.Map(prop));
                if (variableType == JobVariableType.Input && prop.InputVarRequired)
                {
                    variableSchema.Required.Add(prop.Name);
                }
            });

            return variableSchema;
        }

        private byte[] SerializeObjectToUTF8Bytes(object o)
        {
            // Newtonsoft's default settings are used, so the stored bytes are the compact JSON of
            // the object.
            var json = JsonConvert.SerializeObject(o);
            return Encoding.UTF8.GetBytes(json);
        }
    }
}
