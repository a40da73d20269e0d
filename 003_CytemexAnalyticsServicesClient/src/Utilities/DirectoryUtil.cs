namespace Cytemex.Analytics.Services.Client.Utilities
{
    using System.Security.AccessControl;
    using System.Security.Principal;

    internal static class DirectoryUtil
    {
        /// <summary>
        /// Gets file access rules applicable to any and all builtin system users on the device
        /// </summary>
        /// <returns>
        /// File system access rule
        /// </returns>
        public static FileSystemAccessRule GetFileSysAccessRule()
        {
            // Grants the builtin Users group modify rights (no permission or ownership changes), inherited by child files and folders,
            // while NoPropagateInherit stops that rule going past the first level of children.
            return new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null), FileSystemRights.Modify, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow);
        }
    }
}
