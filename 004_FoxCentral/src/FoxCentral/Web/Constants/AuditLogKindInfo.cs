/*
 * Maps each audit log event kind to its display metadata: a stable Name string, a human-readable
 * Description and an AuditLogEventType category. Every call builds a new AuditLogInfo, so callers
 * can change the returned object without affecting later lookups. The categories split as follows:
 * 26 kinds are Admin, 7 Security, 4 Informational, 2 LicenseEnforcement and 1 Error. Any kind
 * without a case yields null.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Constants
{
    [ExcludeFromCodeCoverage]
    public static class AuditLogKindInfo
    {
        /// <summary>
        /// Works as a pure lookup with no shared state. Adding a new AuditLogEventKind member
        /// requires a matching case here, or callers receive null for it.
        /// </summary>
        public static AuditLogInfo GetAuditLogInfo(AuditLogEventKind eventKind)
        {
            // Each case returns at once, so there is no fall-through and the order of cases has no
            // effect.
            switch (eventKind)
            {
                // A history export is classed as Admin, not Security.
                case AuditLogEventKind.HistoryExported:
                    return new AuditLogInfo()
                    {
                        Name = "History_Exported",
                        Description = "User has exported history",
                        Type = AuditLogEventType.Admin
                    };
                // Name is "Purge_History", which does not follow the enum member name. Matching by
                // Name needs this exact string.
                case AuditLogEventKind.HistoryPurged:
                    return new AuditLogInfo()
                    {
                        Name = "Purge_History",
                        Description = "User has purged the history",
                        Type = AuditLogEventType.Admin
                    };
                // The only configuration change classed as Security.
                case AuditLogEventKind.ConfigurationCertificateChanged:
                    return new AuditLogInfo()
                    {
                        Name = "Configuration_Settings_Certificate",
                        Description = "The RPA Central certificate has been changed",
                        Type = AuditLogEventType.Security
                    };
				// Classed as Informational. A user-triggered HistoryPurged is Admin, so Type tells
				// the scheduled purge apart from the manual one.
				case AuditLogEventKind.ConfigurationAutoPurge:
                    return new AuditLogInfo()
                    {
                        Name = "Configuration_Settings_AutoPurge",
                        Description = "The auto purge has run",
                        Type = AuditLogEventType.Informational
                    };
                // This case and the two license cases after it are all Security.
                case AuditLogEventKind.LicenseActivated:
                    return new AuditLogInfo()
                    {
                        Name = "License_Activated",
                        Description = "License activation",
                        Type = AuditLogEventType.Security
                    };
                case AuditLogEventKind.LicenseDeactivated:
                    return new AuditLogInfo()
                    {
                        Name = "License_Deactivated",
                        Description = "License deactivation",
                        Type = AuditLogEventType.Security
                    };
                // Name is "License_Update", not "License_Updated".
                case AuditLogEventKind.LicenseUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "License_Update",
                        Description = "License has been modified",
                        Type = AuditLogEventType.Security
                    };
                // User additions, deletions and privilege changes all carry the "Security_" Name
                // prefix and the Security type.
                case AuditLogEventKind.UserAdded:
                    return new AuditLogInfo()
                    {
                        Name = "Security_UserAdded",
                        Description = "A user has been added to RPA Central",
                        Type = AuditLogEventType.Security
                    };
                case AuditLogEventKind.UserDeleted:
                    return new AuditLogInfo()
                    {
                        Name = "Security_UserDeleted",
                        Description = "A user has been removed from RPA Central",
                        Type = AuditLogEventType.Security
                    };

                // The enum member is spelled "Priviliges", while Name is "Security_User_Updated".
                case AuditLogEventKind.UserAccountPriviligesUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "Security_User_Updated",
                        Description = "A user permission has been changed",
                        Type = AuditLogEventType.Security
                    };
                // Connect and disconnect are Informational, unlike the administrator bot actions
                // that follow.
                case AuditLogEventKind.BotConnect:
                    return new AuditLogInfo()
                    {
                        Name = "Bot_Connect",
                        Description = "A user has logged on and connector initiated",
                        Type = AuditLogEventType.Informational
                    };
                case AuditLogEventKind.BotDisconnect:
                    return new AuditLogInfo()
                    {
                        Name = "Bot_Disconnect",
                        Description = "RPA Central Connector closed by task manager",
                        Type = AuditLogEventType.Informational
                    };
                // Disable, enable and reset are Admin entries whose Names use the "Bot_" prefix.
                case AuditLogEventKind.BotDisabled:
                    return new AuditLogInfo()
                    {
                        Name = "Bot_Disabled",
                        Description = "Administrator has disabled Bot in RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.BotEnabled:
                    return new AuditLogInfo()
                    {
                        Name = "Bot_Enabled",
                        Description = "Administrator has enabled Bot in RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.BotReset:
                    return new AuditLogInfo()
                    {
                        Name = "Bot_Reset",
                        Description = "Administrator has reset Bot in RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                // The instance lifecycle kinds share the "Instance_" Name prefix.
                case AuditLogEventKind.InstanceQueued:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Queued",
                        Description = "Instance manually started in RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                // The move from queued to running is classed as Admin.
                case AuditLogEventKind.InstanceRunning:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Running",
                        Description = "Instance state changed from Queued to running",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.InstancePaused:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Paused",
                        Description = "Instanced Paused from RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.InstanceResumed:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Resumed",
                        Description = "Instance resumed from RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                // Terminated is Admin, while InstanceErrored below uses the Error type.
                case AuditLogEventKind.InstanceTerminated:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Terminated",
                        Description = "Instance terminated from RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                // The only kind mapped to AuditLogEventType.Error.
                case AuditLogEventKind.InstanceErrored:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_Errored",
                        Description = "Bot has encountered an Error condition and Stopped",
                        Type = AuditLogEventType.Error
                    };
                // Work item events use the "Instance_WorkItem_" Name prefix.
                case AuditLogEventKind.InstanceWorkItemSent:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_WorkItem_Sent",
                        Description = "RPA Central has sent a work item to Bot",
                        Type = AuditLogEventType.Admin
                    };
                // A manual record skip is Admin.
                case AuditLogEventKind.InstanceWorkItemRecordSkipped:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_WorkItem_RecordSkipped",
                        Description = "User has manually skipped a record",
                        Type = AuditLogEventType.Admin
                    };
                // The enum member WorkitemComplete maps to Name "Instance_WorkItem_Completed", so
                // the casing and tense differ.
                case AuditLogEventKind.WorkitemComplete:
                    return new AuditLogInfo()
                    {
                        Name = "Instance_WorkItem_Completed",
                        Description = "Bot has completed a work item",
                        Type = AuditLogEventType.Admin
                    };
                // These Botflow kinds use "BotFlow_" with a capital F in Name, while the version
                // kinds further down use "Botflow_".
                case AuditLogEventKind.BotflowCreated:
                    return new AuditLogInfo()
                    {
                        Name = "BotFlow_Created",
                        Description = "New Botflow instantiated",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.BotflowUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "BotFlow_Updated",
                        Description = "Existing BotFlow has been modified",
                        Type = AuditLogEventType.Admin
                    };
                // A botflow permission change is Admin, unlike the user privilege change above,
                // which is Security.
                case AuditLogEventKind.BotflowPermissionsUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "BotFlow_Permissions_Updated",
                        Description = "User added to BotFlow permissions",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.BotflowDeleted:
                    return new AuditLogInfo()
                    {
                        Name = "BotFlow_Deleted",
                        Description = "User has deleted a Botflow",
                        Type = AuditLogEventType.Admin
                    };
                // Publishing is Admin, while the license-driven unpublish below is Informational.
                case AuditLogEventKind.BotflowPublished:
                    return new AuditLogInfo()
                    {
                        Name = "BotFlow_Published",
                        Description = "BotFlow published from RPA Central",
                        Type = AuditLogEventType.Admin
                    };
                // The four credential kinds are all Admin and share the "Credential_" prefix.
                case AuditLogEventKind.CredentialCreated:
                    return new AuditLogInfo()
                    {
                        Name = "Credential_Created",
                        Description = "New Credential Created",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.CredentialUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "Credential_Updated",
                        Description = "Existing Credential has been modified",
                        Type = AuditLogEventType.Admin
                    };
                // A credential permission change stays Admin.
                case AuditLogEventKind.CredentialPermissionsUpdated:
                    return new AuditLogInfo()
                    {
                        Name = "Credential_Permissions_Updated",
                        Description = "Credential permissions have been modified",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.CredentialDeleted:
                    return new AuditLogInfo()
                    {
                        Name = "Credential_Deleted",
                        Description = "User has deleted a Credential",
                        Type = AuditLogEventType.Admin
                    };
                // The version kinds use "Botflow_" with a lower-case f in Name.
                case AuditLogEventKind.BotflowVersionSaved:
                    return new AuditLogInfo()
                    {
                        Name = "Botflow_Version_Saved",
                        Description = "User has created a new botflow version",
                        Type = AuditLogEventType.Admin
                    };
                case AuditLogEventKind.BotflowVersionRestored:
                    return new AuditLogInfo()
                    {
                        Name = "Botflow_Version_Restored",
                        Description = "User has restored a previous botflow version",
                        Type = AuditLogEventType.Admin
                    };
                // Deleting a version is Admin, like deleting a whole botflow.
                case AuditLogEventKind.BotflowVersionDeleted:
                    return new AuditLogInfo()
                    {
                        Name = "Botflow_Version_Deleted",
                        Description = "User has deleted a botflow version",
                        Type = AuditLogEventType.Admin
                    };
				// Uses the LicenseEnforcement type, which only this case and BotRemovedFromBotflow
				// use.
				case AuditLogEventKind.BotRoleDemoted:
					return new AuditLogInfo()
					{
						Name = "Bot_Role_Demoted",
						Description = "A bot role has been demoted due to license limit enforcement",
						Type = AuditLogEventType.LicenseEnforcement
					};
				// LicenseEnforcement type, and the Name repeats the enum member name with
				// underscores.
				case AuditLogEventKind.BotRemovedFromBotflow:
					return new AuditLogInfo()
					{
						Name = "Bot_Removed_From_Botflow",
						Description = "A bot has been removed from a botflow due to license limit enforcement",
						Type = AuditLogEventType.LicenseEnforcement
					};
				// This license-driven action is Informational, not LicenseEnforcement.
				case AuditLogEventKind.BotflowUnpublishedDueToLicense:
					return new AuditLogInfo()
					{
						Name = "Botflow_Unpublished_Due_To_License",
						Description = "A botflow has been unpublished due to no remaining licensed bots",
						Type = AuditLogEventType.Informational
					};
				// A manual role change is Admin, unlike the license-driven demotion, which is
				// LicenseEnforcement.
				case AuditLogEventKind.BotRoleUpdated:
					return new AuditLogInfo()
					{
						Name = "Bot_Role_Updated",
						Description = "A bot role has been manually updated",
						Type = AuditLogEventType.Admin
					};
				// Unmapped kinds return null instead of throwing, so callers must check for null.
				default:
                    return null;
            }
        }
    }
}
