/*
 * Dataset checks for botflows: schema and size validation, whether a botflow needs a dataset,
 * metadata flags, and reading the dataset rows as CRecord sequences.
 */
using FoxCentral.Integration.Models;
using NorroVex;

namespace FoxCentral.Web.Helpers;

public interface IDatasetHelper
{
    /// <summary>
    /// The failure reason and message come back through the ref parameters; validateRecords
    /// defaults to false.
    /// </summary>
    bool ValidateDatasetSchema(string filename, string botflowPayload, ref genmDatasetValidationFailure failureReason,
        ref string errorMsg, bool validateRecords = false);
    long GetFileLength(string filename);
    bool ValidateFileSize(long fileSize);
    long DatasetFileSizeMaximumInBytes { get; }
    int DatasetFileSizeMaximumInMb { get; }
    bool IsDatasetRequired(string botflowContents);
    bool IsDatasetRequired(object botflow);
    bool IsDatasetRequired(byte[] botflow);
    (bool RequiresDataset, bool HasSteps, bool HasInputVariables) GetJobMetadataFlags(byte[] botflow);
    IEnumerable<IEnumerable<CRecord>> GetDatasetRecords(string datasetFilePath, string unprotectedBotflowContent,
        out string errorMessage);
}
