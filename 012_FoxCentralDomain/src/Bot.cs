/*
 * Models a bot registered with the server, with its identity, role, activity, jobs and event
 * history. Both constructors stamp DateAdded with the current UTC time and attach a fresh
 * BotActivity, so UpdateBotActivity can run on a newly built bot. The update methods change the
 * version, added-by and upgrade state in place.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace FoxCentral.Domain
{
    public class Bot
    {
        public Bot()
        {
            DateAdded = DateTimeOffset.UtcNow;
            BotActivity = new BotActivity();
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one sets AccessRequested to true; domain
        /// defaults to an empty string and role to Unassigned.
        /// </summary>
        public Bot(string userName, string machineName, string botVersion, string addedBy, string botName,
            string domain = "", BotRoleType botRole = BotRoleType.Unassigned)
        {
            MachineName = machineName;
            UserName = userName;
            Version = botVersion;
            AddedBy = addedBy;
            Name = botName;
            AccessRequested = true;
            DateAdded = DateTimeOffset.UtcNow;
            BotActivity = new BotActivity();
            BotRole = botRole;
            Domain = domain;
        }

        public int Id { get; set; }

        [DisplayName("Domain")]
        public string Domain { get; set; }

        [DisplayName("Bot role")]
        public BotRoleType BotRole { get; set; }

        [DisplayName("Username")]
        public string UserName { get; set; }

        [DisplayName("Machine name")]
        public string MachineName { get; set; }

        public BotActivity BotActivity { get; set; }

        public ICollection<BotJob> Jobs { get; set; }

        [DisplayName("Enabled")]
        public bool Enabled { get; set; }

        [DisplayName("Bot events")]
        public ICollection<BotEvent> BotEvents { get; set; }

        public ICollection<WorkEvent> WorkEvents { get; set; }

        [DisplayName("Reset required")]
        public bool ResetRequired { get; set; }

        [DisplayName("Name")]
        public string Name { get; set; }

        [DisplayName("Added by")]
        public string AddedBy { get; set; }

        [DisplayName("Access requested")]
        public bool AccessRequested { get; set; }

        [DisplayName("Date added")]
        public DateTimeOffset DateAdded { get; set; }

        [DisplayName("Version")]
        public string Version { get; set; }

        [DisplayName("Needs Upgrade")]
        public bool NeedsUpgrade { get; set; }

        [DisplayName("IP Mismatch")] public bool IpMismatch { get; set; }

        public void UpdateBotActivity()
        {
            if (BotActivity == null)
                throw new InvalidOperationException("Cannot update BotActivity if BotActivity is null");
            BotActivity.LastSeen = DateTimeOffset.UtcNow;
        }

        /// <summary>
        /// Replaces the version and resets DateAdded to now only when the version differs,
        /// comparing in the current culture and ignoring case. Example: Version "2.1" with input
        /// "2.1" returns at once, while input "2.2" sets Version to "2.2" and DateAdded to the
        /// current UTC time. A null current Version skips the early return, so a null or blank
        /// input stores null and still resets DateAdded.
        /// </summary>
        public void UpdateBotVersion(string botVersion)
        {
            if (Version != null && Version.Equals(botVersion, StringComparison.CurrentCultureIgnoreCase)) return;
            
            Version = string.IsNullOrWhiteSpace(botVersion) ? null : botVersion;
            DateAdded = DateTimeOffset.UtcNow;
        }

        public void SetNeedsUpgradeStatus(bool needsUpgrade)
        {
            NeedsUpgrade = needsUpgrade;
        }

        /// <summary>
        /// Uses the same case-insensitive early return as UpdateBotVersion, but touches no
        /// timestamp.
        /// </summary>
        public void UpdateAddedBy(string addedBy)
        {
            if (AddedBy != null && AddedBy.Equals(addedBy, StringComparison.CurrentCultureIgnoreCase)) return;
            AddedBy = addedBy;
        }
    }
}
