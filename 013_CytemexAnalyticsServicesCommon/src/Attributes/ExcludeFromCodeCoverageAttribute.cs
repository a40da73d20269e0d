/*
 * Marker attribute with no members; without an AttributeUsage it may be applied to any target.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Attributes
{
    public class ExcludeFromCodeCoverageAttribute : Attribute
    {
    }
}
