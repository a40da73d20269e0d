/*
 * Answers licensing questions (edition, trial state, validity and bot or botflow allowances) from
 * the product key metadata supplied by IProductKeyMetadataAccessor. Each public method fetches
 * that metadata fresh. A missing key makes every check return the restrictive answer, except
 * IsTrialExpired, which treats a missing key as expired. Only IsAllowedToAddBot reads the
 * database, to count existing bots.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Providers;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Services
{
    public class LicenseRulesService : ILicenseRulesService
    {
        private readonly IProductKeyMetadataAccessor licenseMetadataProvider;
        private readonly FoxCentralContext dbContext;

        public LicenseRulesService(IProductKeyMetadataAccessor licenseMetadataProvider, FoxCentralContext dbContext)
        {
            this.licenseMetadataProvider = licenseMetadataProvider ?? throw new ArgumentNullException(nameof(licenseMetadataProvider));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        }

        /// <summary>
        /// Applies the shared count limit to the given botflow count, without checking the edition.
        /// </summary>
        public bool GetCurrentBotflowPublishPermissions(int publishedBotFlows)
        {
            return IsAllowedToAddMoreBotsOrPublishMoreBotflows(publishedBotFlows);
        }

        public string GetLicenseCount()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            return GetLicenseCount(activeKeyData);
        }

        /// <summary>
        /// Expired only for a trial key with fewer than one day left; a non-trial key is never
        /// reported as expired, and a missing key always is.
        /// </summary>
        public bool IsTrialExpired()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            if (activeKeyData == null)
                return true;

            int trialdaysleft = licenseMetadataProvider.TrialDaysLeft();
            return (activeKeyData.Trial == true && trialdaysleft < 1);
        }

        public bool IsLicenseValid()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            if (activeKeyData == null)
                return false;

            return activeKeyData.IsValid;
        }

        public bool IsBotEdition()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            if (activeKeyData?.Edition == null)
            {
                return false;
            }

            return IsBotEdition(activeKeyData.Edition.EditionId);
        }

        /// <summary>
        /// Only the bot edition limits how many bots can be added; every other edition is allowed
        /// once a key exists.
        /// </summary>
        public async Task<bool> IsAllowedToAddBot()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            if (activeKeyData == null)
            {
                return false;
            }

            if (!IsBotEdition(activeKeyData.Edition.EditionId))
            {
                // the bot limit applies only to the bot edition
                return true;
            }

            // The current number of bots comes from the database rather than from the caller.
            var bots = await dbContext.Bots.CountAsync();
            return IsAllowedToAddMoreBotsOrPublishMoreBotflows(bots, activeKeyData);
        }

        /// <summary>
        /// Unlike IsAllowedToAddBot, this applies the count limit to the caller's number whatever
        /// the edition.
        /// </summary>
        public bool GetCurrentBotPermissions(int currentBotCount)
        {
            return IsAllowedToAddMoreBotsOrPublishMoreBotflows(currentBotCount);
        }

        private bool IsAllowedToAddMoreBotsOrPublishMoreBotflows(int currentCount)
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            return IsAllowedToAddMoreBotsOrPublishMoreBotflows(currentCount, activeKeyData);
        }

        /// <summary>
        /// A site license has no limit. Otherwise the count must be strictly below the total: with
        /// 5 licenses a count of 4 is allowed and a count of 5 is not.
        /// </summary>
        private bool IsAllowedToAddMoreBotsOrPublishMoreBotflows(int currentCount, ProductKeyMetadata productKey)
        {
            if (productKey == null)
            {
                return false;
            }

            if (productKey.BotflowSiteLicense)
                return true;

            if (productKey.BotflowTotalLicenses > currentCount)
                return true;

            return false;
        }


        private bool IsBotEdition(int editionId)
        {
            return editionId == (int)RpaGatewayEditionEnum.MireNixBot;
        }

        /// <summary>
        /// Returns an empty string when there is no key, Unlimited for a site license, and the
        /// license total as text otherwise.
        /// </summary>
        private string GetLicenseCount(ProductKeyMetadata productKey)
        {
            if (productKey == null)
            {
                return "";
            }
            if (productKey.BotflowSiteLicense)
            {
                return "Unlimited";
            }
            else
            {
                return productKey.BotflowTotalLicenses.ToString();
            }
        }

        /// <summary>
        /// Returns two empty strings when there is no key.
        /// </summary>
        public (string Entitlement, string Value) GetLicenseEntitlement()
        {
            ProductKeyMetadata activeKeyData = licenseMetadataProvider.GetProductKeyInformation();
            if (activeKeyData == null)
            {
                return (string.Empty, string.Empty);
            }

            string licenseCount = GetLicenseCount(activeKeyData);

            bool isBot = IsBotEdition(activeKeyData.Edition.EditionId);
            // Only an exact 1 takes the singular form, so 1 gives 1 enabled bot, while 3 on
            // another edition gives 3 published botflows and a site license gives Unlimited
            // enabled bots or Unlimited published botflows.
            if (string.Compare(licenseCount, "1", StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                licenseCount += isBot ? " enabled bot" : " published botflow";
            }
            else
            {
                licenseCount += isBot ? " enabled bots" : " published botflows";
            }

            return (isBot ? "Bot entitlement" : "Botflow entitlement", licenseCount);
        }

        public bool IsStandardEdition()
        {
            ProductKeyMetadata productKeyInfo = licenseMetadataProvider.GetProductKeyInformation();
            if (productKeyInfo?.Edition == null)
            {
                return false;
            }

            // Standard edition is identified by the MireNixPartner edition ID.
            return productKeyInfo.Edition.EditionId == (int)RpaGatewayEditionEnum.MireNixPartner;
        }

        public bool IsEnterpriseEdition()
        {
            ProductKeyMetadata productKeyInfo = licenseMetadataProvider.GetProductKeyInformation();
            if (productKeyInfo == null)
            {
                return false;
            }

            return IsEnterpriseEdition(productKeyInfo.Edition);
        }

        /// <summary>
        /// Determines if the key information for a valid RPAGateway with Enterprise privileges is present.
        /// </summary>
        public bool IsEnterpriseFeatureAllowed()
        {
            ProductKeyMetadata productKeyInfo = licenseMetadataProvider.GetProductKeyInformation();
            if (productKeyInfo == null || !productKeyInfo.IsValid)
            {
                return false;
            }
            return IsEnterpriseEdition(productKeyInfo.Edition) || IsBotRoleModel(productKeyInfo.Edition);
        }

        private bool IsEnterpriseEdition(EditionMetadata edition)
        {
            if (edition == null)
            { return false; }

            return edition.EditionId == (int)RpaGatewayEditionEnum.MireNixEnterprise;
        }

        /// <summary>
        /// Determine if the Edition metadata is for roles model.
        /// </summary>
        /// <param name="edition"></param>
        /// <returns></returns>
        private bool IsBotRoleModel(EditionMetadata? edition)
        {
            // Stays false when there are no features, no roles-mode feature, or a feature value
            // that isn't an integer.
            bool retVal = false;

            // kind of hack since this is a generic property check
            if (edition?.EditionFeatures != null)
            {
                var rolesModeFeature = edition.EditionFeatures.FirstOrDefault(x => x.FeatureID == (int)LicenseFeatureEnum.RolesMode);
                // check if feature exists and value is set to 4 meaning roles model is enabled
                if (rolesModeFeature != null && int.TryParse(rolesModeFeature.FeatureValue, out int val))
                {
                    retVal = val == 4;
                }
            }

            return retVal;
        }
    }
}
