namespace FoxCentral.Domain
{
    /// <summary>
    /// Members carry implicit values from zero in declaration order, so new kinds must be appended
    /// at the end; inserting or reordering would change the meaning of stored numbers.
    /// </summary>
    public enum AuditLogEventKind
    {
        HistoryExported,
        PurgeHistory,
        ConfigurationSettingsCertificate,
        ConfigurationSettingsAutoPurge,
        LicenseActivated,
        LicenseDeactivated,
        LicenseUpdate,
        SecurityUserAdded,
        SecurityUserDeleted,
        SecurityUserUpdated,
        BotConnect,
        BotDisconnect,
        BotDisabled,
        BotEnabled,
        BotReset,
        InstanceQueued,
        InstanceRunning,
        InstancePaused,
        InstanceResumed,
        InstanceTerminated,
        InstanceErrored,
        InstanceWorkItemSent,
        InstanceWorkItemRecordSkipped,
        BotFlowCreated,
        BotFlowUpdated,
        BotFlowPermissionsUpdated,
        BotFlowDeleted,
        BotFlowPublished,
        CredentialCreated,
        CredentialUpdated,
        CredentialPermissionsUpdated,
        CredentialDeleted,
        BotflowVersionSaved,
        BotflowVersionRestored,
        BotflowVersionDeleted,
        BotRoleDemoted,
        BotRemovedFromBotflow,
        BotflowUnpublishedDueToLicense,
        BotRoleUpdated,
        RpaCentralBotRemovedFromJob = BotRemovedFromBotflow,
        RpaCentralJobNameUnpublished = BotflowUnpublishedDueToLicense,
        RpaCentralChangeUserBotRole = BotRoleDemoted,
    }
}
