/*
 * Translates a NorroVex variable data type into a JSON Schema type. The six supported types return
 * a schema type, and every other value throws InvalidOperationException with a message naming the
 * type.
 */
using NorroVex;
using FoxCentral.Infrastructure.Mappers;
using Newtonsoft.Json.Schema;
using System;

namespace FoxCentral.Web.Mappers
{
    public class CVarDataTypeToJSchemaTypeMapper : IMapper<CVar.genmVariableDataType, JSchemaType>
    {
        public JSchemaType Map(CVar.genmVariableDataType cVarDataType)
        {
            switch (cVarDataType)
            {
                case CVar.genmVariableDataType.genmdt_Boolean:
                    return JSchemaType.Boolean;
                case CVar.genmVariableDataType.genmdt_Decimal:
                    return JSchemaType.Number;
                // DateTime becomes a plain string type. CVarToJSchemaMapper adds the date-time
                // format on top of it.
                case CVar.genmVariableDataType.genmdt_DateTime:
                    return JSchemaType.String;
                // Integer and Long both map to the single JSON Schema integer type, so the schema
                // does not tell their ranges apart.
                case CVar.genmVariableDataType.genmdt_Integer:
                    return JSchemaType.Integer;
                case CVar.genmVariableDataType.genmdt_Long:
                    return JSchemaType.Integer;
                case CVar.genmVariableDataType.genmdt_String:
                    return JSchemaType.String;
                // Image, Byte and Single have no schema equivalent. The throw propagates out of
                // CVarToJSchemaMapper, so no schema is produced for such a variable.
                case CVar.genmVariableDataType.genmdt_Image:
                    throw new InvalidOperationException(
                        $"RPA Central does not support an image type"
                    );
                case CVar.genmVariableDataType.genmdt_Byte:
                    throw new InvalidOperationException(
                        $"RPA Central does not support a byte type"
                    );
                case CVar.genmVariableDataType.genmdt_Single:
                    throw new InvalidOperationException(
                        $"RPA Central does not support a single type"
                    );
                case CVar.genmVariableDataType.genmdt_Unknown:
                    throw new InvalidOperationException(
                        $"RPA Central does not support unknown type"
                    );
                // Catches any enum value not listed above and includes its name in the message.
                default:
                    throw new InvalidOperationException(
                        $"RPA Central does not support type {cVarDataType}"
                    );
            }
        }
    }
}
