/*
 * Decides whether a reported bot version is new enough. Both the bot's version and the configured
 * minimum are parsed as System.Version, and blank or unparsable values throw ArgumentException.
 * The licensing model is read from the LicensingModel edition feature row in the database. Under
 * LegacySingleTenant a bot must also be at least version 18.0.0. Under any other model only the
 * configured minimum applies.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.DAL;

namespace FoxCentral.Web.Helpers
{
    public class BotVersionHelper : IBotVersionHelper
    {
        private readonly BotMinimumCompatibleVersion botMinimumCompatibleVersion;
        private readonly FoxCentralContext dbContext;

        public BotVersionHelper(BotMinimumCompatibleVersion botMinimumCompatibleVersion, FoxCentralContext dbContext)
        {
            this.botMinimumCompatibleVersion = botMinimumCompatibleVersion ?? throw new ArgumentNullException(nameof(botMinimumCompatibleVersion));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        }

        public bool DoesBotVersionMeetMinimumVersionRequirement(string botVersion)
        {
            if (string.IsNullOrWhiteSpace(botVersion))
            {
                throw new ArgumentException("Bot version was not provided.", nameof(botVersion));
            }

            if (string.IsNullOrWhiteSpace(this.botMinimumCompatibleVersion?.BotVersion))
            {
                throw new ArgumentException("Minimum Bot version was not set properly: " + this.botMinimumCompatibleVersion?.BotVersion, nameof(this.botMinimumCompatibleVersion));
            }

            if (!Version.TryParse(botVersion, out Version? parsedBotVersion))
            {
                throw new ArgumentException("Bot version contains invalid format: " + botVersion, nameof(botVersion));
            }

            if (!Version.TryParse(this.botMinimumCompatibleVersion.BotVersion, out Version? parsedMinimumBotVersion))
            {
                throw new ArgumentException("Minimum Bot version contains invalid format: " + this.botMinimumCompatibleVersion.BotVersion, nameof(this.botMinimumCompatibleVersion));
            }

            // Takes the first LicensingModel feature row.
            EditionFeature? serverlessFeature = this.dbContext.EditionFeatures
                .Where(x => x.FeatureId == FeatureId.LicensingModel)
                .FirstOrDefault();

            LicensingModel licensingModel;
            Version? serverlessMinimumVersion = new Version(18, 0, 0);

            // A missing row or a non-integer FeatureValue falls back to DurableRobot.
            if (serverlessFeature == null || !int.TryParse(serverlessFeature.FeatureValue, out int retrievedLicenseModel))
            {
                licensingModel = LicensingModel.DurableRobot;
            }
            else
            {
                licensingModel = (LicensingModel)retrievedLicenseModel;
            }

            if (licensingModel != LicensingModel.DurableRobot && licensingModel == LicensingModel.LegacySingleTenant)
            {
                // Example: under LegacySingleTenant a bot at 17.5 is rejected, even if the
                // configured minimum is 17.0.
                if(parsedBotVersion < serverlessMinimumVersion)
                {
                    return false;
                }
            }

            // Version comparison works component by component, so 18.2 is below 18.10.
            return parsedBotVersion >= parsedMinimumBotVersion;
        }
    }
}
