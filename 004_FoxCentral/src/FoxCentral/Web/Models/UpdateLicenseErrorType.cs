/*
 * Reasons a license update can fail; each EnumMember value is the text that serializers honouring
 * the attribute write in place of the member name.
 */
using System.Runtime.Serialization;

namespace FoxCentral.Web.Models;

public enum UpdateLicenseErrorType
{
    [EnumMember(Value = "Invalid License Code")]
    InvalidLicense,

    [EnumMember(Value = "No license exists with the provided code")]
    OldLicenseNotFound,

    [EnumMember(Value = "Unable to deactivate old license")]
    DeactivateOldLicenseFailed,

    [EnumMember(Value = "Unable to activate new license")]
    ActivateNewLicenseFailed,

    [EnumMember(Value = "License Code has expired or has already been used")]
    NewLicenseExpiredOrHasBeenUsed,

    [EnumMember(Value = "Complete Client Setup before submitting license change")]
    RpacHasNoLicense
}
