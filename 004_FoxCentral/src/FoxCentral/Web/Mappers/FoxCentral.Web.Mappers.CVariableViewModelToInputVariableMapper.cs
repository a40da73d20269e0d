/*
 * Builds an input variable from the variable view model by copying its metadata fields one to one.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class CVariableViewModelToInputVariableMapper : IMapper<CVariableViewModel, InputVariable>
    {
        public InputVariable Map(CVariableViewModel variable)
        {
            var inputVariable = new InputVariable
            {
                Id = variable.Id,
                InputVariable = variable.InputVariable,
                OutputVariable = variable.OutputVariable,
                DataType = variable.DataType,
                Culture = variable.Culture,
                Description = variable.Description,
                Notes = variable.Notes,
                Name = variable.Name,
                InputVarRequired = variable.InputVarRequired
            };
            // The value is not copied as a property. It is stored through SetJsonValue, the same
            // call CVariableMapper uses when it reads CVar values.
            inputVariable.SetJsonValue(variable.Value);
            return inputVariable;
        }
    }
}
