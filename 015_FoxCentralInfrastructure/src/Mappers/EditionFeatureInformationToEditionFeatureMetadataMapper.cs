using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Domain;

namespace FoxCentral.Infrastructure.Mappers
{

    /// <summary>
    /// Maps one licence-service edition feature into its domain record, copying every field with no
    /// conversion, so a new field on either side must be added here by hand.
    /// </summary>
    public class EditionFeatureInformationToEditionFeatureMetadataMapper : IMapper<EditionFeatureInformation, EditionFeatureMetadata>
    {
        /// <summary>
        /// Takes the edition feature information sent down from the API and maps it into secondary information set.
        /// </summary>
        /// <param name="source">The object source to manipulate and map.</param>
        /// <returns>The result of the source and the type mapped.</returns>
        public EditionFeatureMetadata Map(EditionFeatureInformation source)
        {
            // A null source throws a NullReferenceException here; callers must filter nulls out
            // beforehand.
            return new EditionFeatureMetadata
            {
                EditionID = source.EditionID,
                FeatureID = source.FeatureID,
                FeatureOverridable = source.FeatureOverridable,
                FeatureValue = source.FeatureValue,
                Id = source.Id
            };
        }
    }
}
