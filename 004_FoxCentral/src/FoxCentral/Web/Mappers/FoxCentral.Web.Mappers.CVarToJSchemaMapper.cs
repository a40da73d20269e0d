/*
 * Builds a JSON Schema for a single NorroVex variable. It takes its type from the injected
 * data-type mapper and adds a date-time format and a minimum length where they apply.
 */
using NorroVex;
using FoxCentral.Infrastructure.Mappers;
using Newtonsoft.Json.Schema;

namespace FoxCentral.Web.Mappers
{
    public class CVarToJSchemaMapper : IMapper<CVar, JSchema>
    {
        private readonly IMapper<CVar.genmVariableDataType, JSchemaType> cVarDataTypeToJSchemaTypeMapper;

        public CVarToJSchemaMapper(
            IMapper<CVar.genmVariableDataType, JSchemaType> cVarDataTypeToJSchemaTypeMapper
        )
        {
            this.cVarDataTypeToJSchemaTypeMapper = cVarDataTypeToJSchemaTypeMapper;
        }
        
        public JSchema Map(CVar cVar)
        {
            // A blank description falls back to the variable's name. The type mapping throws
            // before the schema exists for unsupported data types.
            var jSchema = new JSchema
            {
                Title = cVar.Name,
                Description = string.IsNullOrWhiteSpace(cVar.Description) ? cVar.Name : cVar.Description,
                Type = this.cVarDataTypeToJSchemaTypeMapper.Map(cVar.DataType)
            };

            // DateTime was mapped to a string type, and the format tells validators to expect a
            // date-time string.
            if (cVar.DataType == CVar.genmVariableDataType.genmdt_DateTime)
            {
                jSchema.Format = "date-time";
            }

            if (cVar.InputVarRequired)
            {
                // Enforce require string to be not empty value but other types can be empty
                if (jSchema.Type == JSchemaType.String)
                {
                    // A DateTime variable also has String type, so a required date-time variable
                    // gets MinimumLength 1 as well. A required integer gets no added constraint.
                    jSchema.MinimumLength = 1;
                }
            }

            return jSchema;
        }
    }
}
