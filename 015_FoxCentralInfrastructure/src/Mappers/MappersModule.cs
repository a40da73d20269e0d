/*
 * Registers the certificate mappers and the product-key mappers with Autofac under their
 * interfaces, so the container can compose them. The product-key mapper receives the edition
 * mapper, which in turn receives the edition-feature mapper, and the certificates mapper receives
 * the single-certificate mapper.
 */
using Autofac;
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Domain;
using ProductKey = FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys.ProductKey;
using System.Security.Cryptography.X509Certificates;

namespace FoxCentral.Infrastructure.Mappers
{
    public class MappersModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<EncryptionCertificatesMapper>()
                .As<IEncryptionCertificateMapper<EncryptionCertificates, ProtectionCertificates>>();

            builder.RegisterType<EncryptionCertificateToX509CertificateMapper>()
                .As<IEncryptionCertificateMapper<EncryptionCertificate, X509Certificate2>>();

            builder.RegisterType<ProductKeyToProductKeyMetadataMapper>()
                .As<IMapper<ProductKey, ProductKeyMetadata>>();

            builder.RegisterType<EditionFeatureInformationToEditionFeatureMetadataMapper>()
                .As<IMapper<EditionFeatureInformation, EditionFeatureMetadata>>();

            builder.RegisterType<EditionInformationToEditionMetadataMapper>()
                .As<IMapper<EditionInformation, EditionMetadata>>();

        }
    }
}
