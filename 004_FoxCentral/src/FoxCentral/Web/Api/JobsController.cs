/*
 * Exposes job endpoints that are hidden from API description, for callers that hold both
 * authorization policies. One endpoint lists jobs, filtered by two query flags; another fetches a
 * single job by id. A third starts a job, and a fourth returns a job's schema. Listing and lookup
 * query the database context directly and map each Job to a JobViewModel. Starting a job first
 * checks the license, then loads the job with its Project and rejects it unless the project exists
 * and is published. Only after those checks does it hand the id, the inputs and the callback
 * header to the work coordinator. Schema retrieval is delegated entirely to the botflow service.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json.Linq;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Api;

[Produces("application/json")]
[Route("api/jobs")]
[ApiController]
[Authorize(Policy = "ValidLicense")]
[Authorize(Policy = "DesignerOrAdmin")]
[ApiExplorerSettings(IgnoreApi = true)]
[ExcludeFromCodeCoverage]
public class JobsController : ControllerBase
{
    private readonly FoxCentralContext foxCentralContext;
    private readonly IWorkCoordinator workCoordinator;
    private readonly IBotflowService botflowService;
    private readonly IMapper<Job, JobViewModel> jobToJobViewModelMapper;
    private readonly ILicenseRulesService licenseRulesService;

    public JobsController(FoxCentralContext foxCentralContext, IWorkCoordinator workCoordinator, IBotflowService botflowService, IMapper<Job, JobViewModel> jobToJobViewModelMapper, ILicenseRulesService licenseRulesService)
    {
        this.foxCentralContext = foxCentralContext;
        this.workCoordinator = workCoordinator;
        this.botflowService = botflowService;
        this.jobToJobViewModelMapper = jobToJobViewModelMapper;
        this.licenseRulesService = licenseRulesService;
    }
    /// <summary>
    /// Retrieve a list of jobs
    /// </summary>
    [HttpGet]
    [ProducesResponseType(200)]
    public async Task<ActionResult<IList<JobViewModel>>> GetAllJobs([FromQuery] bool includeParallel, [FromQuery] bool includeUnpublished)
    {
        // The four branches below cover every combination of the two flags, so this empty list is
        // always replaced.
        List<Job> jobsList = new List<Job>();
        if (includeParallel && includeUnpublished)
        {
            var jobs = await foxCentralContext.Jobs.ToListAsync();
            jobsList = jobs;
        }
        else if (!includeParallel && includeUnpublished)
        {
            // When includeParallel is false, the jobs are restricted by
            // JobHasDatasetFilePathSpecification(false). When includeUnpublished is false,
            // JobHasPublishedBotflowSpecification(true) is applied. With both flags false, both
            // filters are chained.
            var jobsHaveNoPath = await foxCentralContext.Jobs.
                Where(new JobHasDatasetFilePathSpecification(false)).ToListAsync();
            jobsList = jobsHaveNoPath;
        }
        else if (includeParallel && !includeUnpublished)
        {
            var publishedJobSpec = new JobHasPublishedBotflowSpecification(true);
            // Include loads each job's Project together with the filtered jobs.
            var publishedJobs = await foxCentralContext.Jobs.Include(job => job.Project).Where(publishedJobSpec.ToExpression()).ToListAsync();
            jobsList = publishedJobs;
        }
        else if (!includeParallel && !includeUnpublished)
        {
            
            var publishedJobSpec = new JobHasPublishedBotflowSpecification(true);
            var publishedJobNoPath = await foxCentralContext.Jobs.Include(job => job.Project).
                Where(publishedJobSpec.ToExpression()).Where(new JobHasDatasetFilePathSpecification(false)).ToListAsync();
            jobsList = publishedJobNoPath;
        }
        
        // Select is deferred, so each mapping runs only when the response is serialized and
        // enumerates the sequence.
        var jobsViewModels = jobsList.Select(jobToJobViewModelMapper.Map);
        return Ok(jobsViewModels);
    }
    
    /// <summary>
    /// Retrieves a job based on an id
    /// </summary>
    [HttpGet("{jobId}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<JobViewModel>> GetJobById(int jobId)
    {
        var jobHasIdSpecification = new JobHasIdSpecification(jobId);
        Job? job;
        // Only an ArgumentOutOfRangeException raised while the query runs becomes a 400. The
        // specification is built before the try block, so anything its constructor throws is not
        // caught here.
        try
        {
            job = await this.foxCentralContext.Jobs.FirstOrDefaultAsync(jobHasIdSpecification);
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid job identifier");
        }

        if (job == null)
        {
            return NotFound();
        }

        return Ok(jobToJobViewModelMapper.Map(job));
    }

    /// <summary>
    /// Runs a job
    /// </summary>
    [HttpPost("{jobId}/start")]
    [ProducesResponseType(204)]
    [ProducesResponseType(202)]
    public async Task<ActionResult> RunJob(int jobId, [FromBody] JObject inputVariables, [FromHeader] string Callbackurl)
    {
        // The license is checked here again, on top of the ValidLicense policy. If this check
        // fails, the request gets a 400 rather than an authorization failure.
        if (licenseRulesService.IsLicenseValid())
        {
            // The return value is ignored. When the header is absent, correlationId is left as an
            // empty StringValues and is still passed on.
            Request.Headers.TryGetValue("x-ntx-correlation-id", out var correlationId);
            Dictionary<string, object>? inputVarDict;
            inputVarDict = inputVariables.ToObject<Dictionary<string, object>>();

            var jobHasIdSpec = new JobHasIdSpecification(jobId);
            // Project must be included here, because the two checks below read job.Project and its
            // IsPublished flag.
            var job = await foxCentralContext.Jobs.Include(x => x.Project).FirstOrDefaultAsync(jobHasIdSpec);

            if (job == null)
            {
                return NotFound("No job found with designated id");
            }

            if (job.Project == null)
            {
                return NotFound("There's no botflow associated with this job");
            }
            if (job.Project.IsPublished == false)
            {
                return NotFound("The botlfow associated with this job is not published");
            }

            // The coordinator receives the job id, not the loaded job, so the lookup above serves
            // only as validation.
            await workCoordinator.CreateAndInstanceJob(jobId, inputVarDict, Callbackurl, correlationId, "NWC");

            // The job has already been handed to the coordinator at this point. The status code
            // only reflects the Callbackurl header: an empty or missing header gives 204, and any
            // other value gives 202.
            if (string.IsNullOrEmpty(Callbackurl))
            {
                return NoContent();
            }
            else
            {
                return Accepted();
            }
        }

        return BadRequest("The license is not valid");
    }

    /// <summary>
    /// Retrieve a schema for an job
    /// </summary>
    [HttpGet("{jobId}/schema")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<JobSchemaViewModel>> GetSchema(int jobId)
    {

        // A null result from the service is treated as meaning that no job has this id.
        JobSchemaViewModel? jobSchemaVM = await botflowService.GetJobSchema(jobId);

        if (jobSchemaVM == null)
            return NotFound("No job found with designated id");

        return Ok(jobSchemaVM);
    }
}
