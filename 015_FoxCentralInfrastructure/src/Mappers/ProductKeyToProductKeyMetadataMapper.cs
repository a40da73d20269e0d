/*
 * Converts the licensing API's ProductKey DTO into the domain ProductKeyMetadata, copying license
 * counts, trial data and flags one to one. The nested edition is handed to an injected edition
 * mapper, which in turn maps that edition's features.
 */
using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Domain;
using ProductKey = FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys.ProductKey;

namespace FoxCentral.Infrastructure.Mappers
{

    public class ProductKeyToProductKeyMetadataMapper : IMapper<ProductKey, ProductKeyMetadata>
    {
        /// <summary>
        /// Mapper for the nested edition, supplied through the constructor; MappersModule registers
        /// EditionInformationToEditionMetadataMapper for this interface.
        /// </summary>
        private readonly IMapper<EditionInformation, EditionMetadata> editionMapper;
        public ProductKeyToProductKeyMetadataMapper(IMapper<EditionInformation, EditionMetadata> editionMapper)
        {
            this.editionMapper = editionMapper;
        }

        /// <summary>
        /// Takes the product key information sent down from the API and maps it into secondary information set.
        /// </summary>
        /// <param name="source">The object source to manipulate and map.</param>
        /// <returns>The result of the source and the type mapped.</returns>
        public ProductKeyMetadata Map(ProductKey source)
        {
            // Every field is copied as is except Edition, which goes through editionMapper. The
            // source and its Edition have to be non-null, because the source is dereferenced here
            // and the edition mapper reads the edition's feature list. Developer, attended and
            // unattended bot counts are each copied three times: as totals, as site counts and as
            // counts already used.
            return new ProductKeyMetadata
            {
                BotflowTotalLicenses = source.BotflowTotalLicenses,
                ClientId = source.ClientId,
                Disabled = source.Disabled,
                BotflowSiteLicense = source.BotflowSiteLicense,
                IsValid = source.IsValid,
                Edition = editionMapper.Map(source.Edition),
                EditionId = source.EditionId,
                LifetimeTrialExtended = source.LifetimeTrialExtended,
                MustActivateBy = source.MustActivateBy,
                ProductKeyId = source.ProductKeyId,
                TotalLicenses = source.TotalLicenses,
                Trial = source.Trial,
                TrialDays = source.TrialDays,
                TrialStartDate = source.TrialStartDate,
                DeveloperBotTotalLic = source.DeveloperBotTotalLic,
                AttendedBotTotalLic = source.AttendedBotTotalLic,
                UnattendedBotTotalLic = source.UnattendedBotTotalLic,
                DeveloperBotSiteLic = source.DeveloperBotSiteLic,
                AttendedBotSiteLic = source.AttendedBotSiteLic,
                UnattendedBotSiteLic = source.UnattendedBotSiteLic,
                DeveloperBotTotalLicUsed = source.DeveloperBotTotalLicUsed,
                AttendedBotTotalLicUsed = source.AttendedBotTotalLicUsed,
                UnattendedBotTotalLicUsed = source.UnattendedBotTotalLicUsed,
                LicEnvType = source.LicEnvType,
            };
        }
    }
}
