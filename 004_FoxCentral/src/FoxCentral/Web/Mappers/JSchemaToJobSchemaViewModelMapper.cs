using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;
using Newtonsoft.Json.Schema;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Maps a JSchema instance to a JobSchemaDto instance.
/// </summary>
public class JSchemaToJobSchemaViewModelMapper : IMapper<JSchema, JobSchemaDto>
{
    /// <summary>
    /// Copies title, type, properties and required names from the schema; properties and required
    /// stay at their defaults when absent or empty.
    /// </summary>
    public JobSchemaDto Map(JSchema schema)
    {
        var jobSchemaDto = new JobSchemaDto();

        jobSchemaDto.Title = schema.Title!;
        jobSchemaDto.Type = schema.Type!.ToString()!;

        if (schema.Properties != null && schema.Properties.Any())
        {
            jobSchemaDto.Properties = schema.Properties;
        }

        if (schema.Required != null && schema.Required.Any())
        {
            jobSchemaDto.Required = schema.Required.ToList();
        }

        // set the first letter of the type information to lower case
        if (!string.IsNullOrWhiteSpace(jobSchemaDto.Type))
        {
            // Lower-cases only the first character, so a type rendered as "Object" becomes
            // "object".
            jobSchemaDto.Type = char.ToLower(jobSchemaDto.Type[0]) + jobSchemaDto.Type.Substring(1);
        }

        return jobSchemaDto;
    }
}
