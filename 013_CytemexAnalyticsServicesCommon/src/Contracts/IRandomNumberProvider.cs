/*
 * Declares one call that returns a random integer bounded by the two numbers given.
 */
namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IRandomNumberProvider
    {
        int GenerateRandomNumber(int minimumNumber, int maximumNumber);
    }
}
