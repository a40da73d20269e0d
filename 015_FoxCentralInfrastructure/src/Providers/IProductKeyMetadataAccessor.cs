/*
 * Contract exposing product key metadata, days left in the trial and the trial expiry date, two
 * edition checks, and an asynchronous refresh of that information.
 */
using System;
using System.Threading.Tasks;
using FoxCentral.Domain;

namespace FoxCentral.Infrastructure.Providers;

public interface IProductKeyMetadataAccessor
{
    ProductKeyMetadata GetProductKeyInformation();
    int TrialDaysLeft();
    DateTimeOffset GetTrialExpirationDate();
    bool IsBotEdition();
    bool IsStandardEdition();
    Task UpdateProductKeyInformation();
}
