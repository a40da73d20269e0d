/*
 * Holds the three drop-down lists used by a job form: bots, datasets and botflows.
 */
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.SelectLists;

public interface IJobDropdownComponent
{
    List<SelectListItem> BotSelectList { get; set; }
    List<SelectListItem> DataSetSelectList { get; set; }
    List<SelectListItem> BotFlowSelectList { get; set; }
}
