/*
 * Sorts select-list items into two groups by whether their Value yields a bot id.
 */
using System.Diagnostics.CodeAnalysis;
using FoxCentral.Web.DataServices.Components.SelectLists.Bot;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Comparers
{
    public class BotSelectListItemComparer : IComparer<SelectListItem>
    {
        public int Compare(SelectListItem? x, SelectListItem? y)
        {
            var xIsNumeric = EnabledBotSelectListServiceFactory.TryExtractBotId(x.Value, out _);
            var yIsNumeric = EnabledBotSelectListServiceFactory.TryExtractBotId(y.Value, out _);
            // bool.CompareTo puts false before true, so items without a bot id sort first. Items
            // within the same group compare equal.
            return xIsNumeric.CompareTo(yIsNumeric);
        }
    }
}
