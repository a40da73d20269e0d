/*
 * Builds the input variable DTO list from NorroVex variables, keeping each variable's name, its
 * data type translated through CVariableMapper, and its required flag.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Mappers;
using System.Collections.Generic;

namespace FoxCentral.Web.Mappers
{
    using NorroVex;

    public class CVarListToInputVariableDtoListMapper : IMapper<List<CVar>, List<InputVariableDto>>
    {
        public List<InputVariableDto> Map(List<CVar> cVars)
        {
            var result = new List<InputVariableDto>();
            
            // A null list gives an empty list, never null.
            if (cVars == null)
            {
                return result;
            }

            foreach (var cVar in cVars)
            {
                // Null entries are dropped, so the result can be shorter than the input.
                if (cVar == null)
                {
                    continue;
                }
                
                // MapCVarDataType accepts only String, Long, Decimal, DateTime and Boolean. Any
                // other type, including Integer, throws and aborts the whole list.
                var value = new InputVariableDto
                {
                    Name = cVar.Name,
                    DataType = CVariableMapper.MapCVarDataType(cVar.DataType),
                    IsRequired = cVar.InputVarRequired
                };
                result.Add(value);
            }
            return result;
        }
    }
}
