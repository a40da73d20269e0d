/*
 * Serves one authorized GET endpoint that returns the input variables of a single job instance as
 * JSON text. It loads the instance together with its InputVariables, maps that collection to a
 * JObject through the injected mapper, and answers 404 when no instance matches the id.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.JobInstance;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Mappers;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Web.Api;

[Produces("application/json")]
[Route("api/jobinstances")]
[ApiController]
[Authorize(Policy = "ValidLicense")]
[Authorize(Policy = "DesignerOrAdmin")]
public class JobInstancesController : ControllerBase
{
    private readonly FoxCentralContext dbContext;
    private readonly IMapper<IEnumerable<CVariable>, JObject> cVariableToJObjectMapper;

    public JobInstancesController(FoxCentralContext dbContext, IMapper<IEnumerable<CVariable>, JObject> cVariableToJObjectMapper)
    {
        this.dbContext = dbContext;
        this.cVariableToJObjectMapper = cVariableToJObjectMapper;
    }

    /// <summary>
    /// Retrieve input values for a job instance
    /// </summary>
    [HttpGet("{jobInstanceId}/inputs")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<string>> GetJobInstanceInputValues(int jobInstanceId)
    {
        var jobInstanceHasIdSpec = new JobInstanceHasIdSpecification(jobInstanceId);


        // Include is required so that InputVariables is filled in by this query before the mapper
        // reads it. The explicit cast turns the specification into an expression tree that
        // FirstOrDefaultAsync can translate into the database query.
        JobInstance? jobInstance = await dbContext.JobInstances.Include(x => x.InputVariables)
            .FirstOrDefaultAsync((System.Linq.Expressions.Expression<Func<JobInstance, bool>>)jobInstanceHasIdSpec);

        if (jobInstance == null)
        {
            return NotFound("No job instance found with id " + jobInstanceId);
        }

        var jObject = cVariableToJObjectMapper.Map(jobInstance.InputVariables);

        // The mapped JObject is serialized to JSON text here, so the action's result is a string
        // rather than the JObject itself.
        var jObjectString = jObject.ToString();
        return Ok(jObjectString);
    }
}
