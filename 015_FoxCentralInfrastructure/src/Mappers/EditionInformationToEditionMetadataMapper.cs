using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Domain;
using System.Linq;

namespace FoxCentral.Infrastructure.Mappers
{

    /// <summary>
    /// Maps an edition along with its feature list, handing each feature to the injected feature
    /// mapper.
    /// </summary>
    public class EditionInformationToEditionMetadataMapper : IMapper<EditionInformation, EditionMetadata>
    {
        private readonly IMapper<EditionFeatureInformation, EditionFeatureMetadata> editionFeatureMapper;
        public EditionInformationToEditionMetadataMapper(IMapper<EditionFeatureInformation, EditionFeatureMetadata> editionFeatureMapper)
        {
            this.editionFeatureMapper = editionFeatureMapper;
        }

        /// <summary>
        /// Takes the edition and edition features information set sent down from the API and maps it into secondary information set.
        /// </summary>
        /// <param name="source">The object source to manipulate and map.</param>
        /// <returns>The result of the source and the type mapped.</returns>
        public EditionMetadata Map(EditionInformation source)
        {
            return new EditionMetadata
            {
                EditionId = source.EditionId,
                EditionFeatures = source.EditionFeatures.Select(s => editionFeatureMapper.Map(s)).ToList(),
                Enabled = source.Enabled,
                InternalDescription = source.InternalDescription,
                InternalName = source.InternalName,
                ProductId = source.ProductId,
                PublicName = source.PublicName,

            };
        }
    }
}
