/*
 * Detects whether botflow content declares a dataset schema, reads job metadata flags from JSON,
 * and validates and loads dataset files through CDatasetEngine. Detection works three ways: a
 * case-insensitive substring search on text, a token scan of UTF-8 JSON bytes, and a token scan of
 * an object after serializing it to JSON. File size limits come from DatasetSettings and are
 * converted to bytes in the constructor. Each method that uses the engine creates its own instance
 * and disposes it when the method ends.
 */
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Integration.Models;
using NorroVex;
using System.Text.Json;

namespace FoxCentral.Web.Helpers
{
    public class DatasetHelper : IDatasetHelper
    {
        /// <summary>
        /// Fixed at construction. DatasetFileSizeMaximumInMb reads the settings each time it is
        /// called.
        /// </summary>
        public long DatasetFileSizeMaximumInBytes { get; }
        public int DatasetFileSizeMaximumInMb
        {
            get
            {
                return this.datasetSettings.MaximumSizeInMb;
            }
        }
        private readonly DatasetSettings datasetSettings;

        public bool IsDatasetRequired(string botflowContents)
        {
            // Matches the quoted key followed directly by a colon anywhere in the text, including
            // inside string values. Whitespace between the key and the colon prevents a match.
            return botflowContents.Contains("\"DataSetSchema\":", StringComparison.InvariantCultureIgnoreCase);
        }

        public bool IsDatasetRequired(byte[] jsonBytes)
        {
            if (jsonBytes == null || jsonBytes.Length == 0)
            {
                return false;
            }
            var reader = new System.Text.Json.Utf8JsonReader(jsonBytes,
                new System.Text.Json.JsonReaderOptions
                {
                    CommentHandling = System.Text.Json.JsonCommentHandling.Skip,
                    AllowTrailingCommas = true
                });

            // Stops at the first property named exactly DataSetSchema at any depth. This
            // comparison is case-sensitive, unlike the string overload. Malformed JSON makes Read
            // throw a JsonException.
            while (reader.Read())
            {
                if (reader.TokenType == System.Text.Json.JsonTokenType.PropertyName && reader.ValueTextEquals("DataSetSchema"))
                {
                    return true;
                }
            }

            return false;
        }

        public bool IsDatasetRequired(object botflow)
        {
            // Uses default serializer options, so the property must serialize under the name
            // DataSetSchema. A null botflow serializes to a JSON null and returns false.
            var bytes = JsonSerializer.SerializeToUtf8Bytes(botflow);
            var reader = new Utf8JsonReader(bytes);
            while (reader.Read())
            {
                if (reader.TokenType == JsonTokenType.PropertyName && reader.ValueTextEquals("DataSetSchema"))
                {
                    return true;
                }
            }

            return false;
        }

        public (bool RequiresDataset, bool HasSteps, bool HasInputVariables) GetJobMetadataFlags(byte[] jsonBytes)
        {
            if (jsonBytes == null || jsonBytes.Length == 0)
            {
                return (false, false, false);
            }
            var reader = new System.Text.Json.Utf8JsonReader(jsonBytes,
                new System.Text.Json.JsonReaderOptions
                {
                    CommentHandling = System.Text.Json.JsonCommentHandling.Skip,
                    AllowTrailingCommas = true
                });
            bool requiresDataset = false, hasSteps = false, hasInputVariables = false;

            while (reader.Read())
            {
                if (reader.TokenType == JsonTokenType.PropertyName)
                {
                    // The extra Read only moves onto the Botflow value's first token. If that
                    // value is an object, the loop continues inside it, so flag names nested
                    // within it are still matched.
                    if (reader.ValueTextEquals("Botflow"))
                    {
                        reader.Read();
                        continue;
                    }
                    if (reader.ValueTextEquals("requiresDataset"))
                    {
                        reader.Read();
                        // Only a literal true sets a flag. A later property with the same name
                        // overwrites an earlier one, so true followed by false ends as false.
                        requiresDataset = reader.TokenType == JsonTokenType.True;
                    }
                    else if (reader.ValueTextEquals("hasSteps"))
                    {
                        reader.Read();
                        hasSteps = reader.TokenType == JsonTokenType.True;
                    }
                    else if (reader.ValueTextEquals("hasInputVariables"))
                    {
                        reader.Read();
                        hasInputVariables = reader.TokenType == JsonTokenType.True;
                    }

                    // Stops once all three flags are true, and later tokens are not read.
                    if (requiresDataset && hasInputVariables && hasSteps)
                    {
                        break;
                    }
                }
            }
            return (requiresDataset, hasSteps, hasInputVariables);
        }

        public DatasetHelper(DatasetSettings datasetSettings)
        {
            this.datasetSettings = datasetSettings ?? throw new ArgumentNullException(nameof(datasetSettings));
            // Example: 10 MB gives 10 * 1048576 = 10485760 bytes.
            this.DatasetFileSizeMaximumInBytes = this.datasetSettings.MaximumSizeInMb * 1048576;
        }

        public bool ValidateDatasetSchema(string filename, string botflowPayload, ref genmDatasetValidationFailure failureReason, ref string errorMsg, bool validateRecords = false)
        {
            using CDatasetEngine datasetEngine = new CDatasetEngine();

            return datasetEngine.ValidateDatasetSchema(filename, botflowPayload, ref failureReason, ref errorMsg, true);
        }

        public long GetFileLength(string filename)
        {
            // A missing file reports length 0, which ValidateFileSize rejects.
            if (File.Exists(filename))
            {
                FileInfo fileData = new FileInfo(filename);
                return fileData.Length;
            }

            return 0;
        }

        public bool ValidateFileSize(long fileSize)
        {
            // Empty files fail, as do files above the byte limit. A file exactly at the limit
            // passes.
            return fileSize > 0 && fileSize <= DatasetFileSizeMaximumInBytes;
        }

        public IEnumerable<IEnumerable<CRecord>> GetDatasetRecords(string datasetFilePath, string unprotectedBotflowContent, out string errorMessage)
        {
            if (string.IsNullOrWhiteSpace(datasetFilePath))
            {
                throw new ArgumentException($"'{nameof(datasetFilePath)}' cannot be null or whitespace", nameof(datasetFilePath));
            }

            if (string.IsNullOrWhiteSpace(unprotectedBotflowContent))
            {
                throw new ArgumentException($"'{nameof(unprotectedBotflowContent)}' cannot be null or whitespace", nameof(unprotectedBotflowContent));
            }

            // errorMessage starts empty and is passed by ref to both engine calls, so it holds
            // whatever text the last call set.
            errorMessage = string.Empty;

            using CDatasetEngine datasetEngine = new CDatasetEngine();
            // When initialization fails, the method returns null rather than an empty sequence,
            // and errorMessage carries the engine's text.
            if (!datasetEngine.InitDataset(datasetFilePath, unprotectedBotflowContent, ref errorMessage))
            {
                return null;
            }

            return datasetEngine.GetAllRecords(ref errorMessage);
        }
    }
}
