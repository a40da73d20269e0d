/*
 * Holds the data type choices for a drop-down as select list items.
 */
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.JobData;

public interface IDataTypeSelectComponent
{
    IEnumerable<SelectListItem> DataTypeSelect { get; set; }
}
