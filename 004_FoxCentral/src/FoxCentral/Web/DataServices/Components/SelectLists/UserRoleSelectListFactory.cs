/*
 * Builds, once at construction, a select list with one item per UserRole enum name. Both the text
 * and the value of each item are that name, in the order Enum.GetNames returns them.
 */
using System;
using System.Collections.Generic;
using FoxCentral.Domain;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.SelectLists
{
    public class UserRoleSelectListFactory : IUserRoleSelectListFactory
    {
        public List<SelectListItem> SelectItemList { get; }

        public UserRoleSelectListFactory()
        {
            SelectItemList = new List<SelectListItem>();
            string[] userRoles = Enum.GetNames(typeof(UserRole));
            for (int i = 0; i < userRoles.Length; i++)
            {
                // Inserting at index i into a list that holds i items appends, so the enum name
                // order is kept.
                SelectItemList.Insert(i, new SelectListItem(userRoles[i], userRoles[i]));
            }
        }
    }
}
