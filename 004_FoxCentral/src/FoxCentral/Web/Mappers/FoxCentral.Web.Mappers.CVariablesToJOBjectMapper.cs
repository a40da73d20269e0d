/*
 * Collects variables into one JSON object keyed by variable name, each holding the variable's
 * value.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace FoxCentral.Web.Mappers
{
    public class CVariablesToJOBjectMapper : IMapper<IEnumerable<CVariable>, JObject>
    {
        public JObject Map(IEnumerable<CVariable> cVariables)
        {
            var result = new JObject();
            // A null sequence throws when it is enumerated. Two variables with the same name make
            // JObject.Add throw.
            foreach (var variable in cVariables)
            {
                var jValue = new JValue(variable.GetValue());
                result.Add(variable.Name, jValue);
            }
            return result;
        }
    }
}
