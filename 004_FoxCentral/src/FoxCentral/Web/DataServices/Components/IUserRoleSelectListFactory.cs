/*
 * Exposes the user-role choices as select list items, through a getter only.
 */
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components;

public interface IUserRoleSelectListFactory
{
    List<SelectListItem> SelectItemList { get; }
}
