namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// The kinds of event a client reports in AuditLogEventDto.Type.
    /// </summary>
    public enum AuditLogEventType
    {
        Create,
        Update,
        Delete,
        View,
        SignIn
    }
}
