/*
 * Declares conversion of a byte count, given as int or long, to a size in megabytes.
 */
namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IFileSizeCalculatorService
    {
        double SizeInMB(int numberOfBytes);
        double SizeInMB(long numberOfBytes);
    }
}
