/*
 * Turns a job's uploaded data file into typed records, one list of records per non-empty data row.
 * LoadHeaderAndRows reads the whole file through the CSV reader and drops the first line when the
 * job has headers. BuildCRows then walks each row against the job's column options. For every
 * selected column it reads the cell at that option's index and converts the text according to the
 * declared data type.
 */
using System.Globalization;
using SdkIntegration = FoxCentral.Integration.Models;
using FoxCentral.Domain;
using MireNix.CsvReader;
using FoxCentral.Web.DataServices.Entities.JobData;
using Microsoft.Extensions.Logging;

namespace FoxCentral.Web.Coordinators
{
    public class JobDataCoordinator : IJobDataCoordinator
    {
        private readonly ICsvReader csvReader;
        private readonly ILogger<JobDataCoordinator> logger;


        public JobDataCoordinator(ICsvReader csvReader, ILoggerFactory loggerFactory)
        {
            this.csvReader = csvReader ?? throw new ArgumentNullException(nameof(csvReader));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<JobDataCoordinator>();
        }

        /// <summary>
        /// Records in each inner list follow the order of ColumnOptions, not the file's column
        /// order. For example, row ["true","12"] with option 0 Boolean and option 1 Number, both
        /// selected, yields records true and 12.
        /// </summary>
        public IEnumerable<IEnumerable<SdkIntegration.CRecord>> BuildCRows(JobData jobData)
        {
            LoadHeaderAndRows(jobData.HasHeaders, jobData.DataFile, out var rows);

            // Every row is materialised as a list so cells can be read by index.
            var rawValues = rows.Select(x => x.ToList()).ToList();
            var outerList = new List<List<SdkIntegration.CRecord>>();
            foreach(var rawValue in rawValues)
            {
                // Rows with no fields produce no inner list. A row where no option is selected
                // still adds an empty inner list.
                if (rawValue.Any())
                {
                    var innerList = new List<SdkIntegration.CRecord>();
                    foreach(var columnOption in jobData.ColumnOptions.Select(x => new ColumnInfoViewModel
                    {
                        Selected = x.Selected,
                        ColumnName = x.ColumnName,
                        DataType = x.DataType,
                        ColumnIndex = x.ColumnIndex,
                        DataFormat = x.DataFormat,
                    }))
                    {
                        if (columnOption.Selected)
                        {
                            // check count as second check within loop here because count could change from last iteration
                            var rawValueText = "";
                            // A missing cell is treated as empty text. That gives null for
                            // Boolean, Datetime and Number, and "" for any other type.
                            var hasEnoughColumns = columnOption.ColumnIndex < rawValue.Count();
                            if (hasEnoughColumns)
                            {
                                rawValueText = rawValue[columnOption.ColumnIndex];
                            }
                            object? value;
                            switch (columnOption.DataType)
                            {
                                case SdkIntegration.CRecordDataType.Boolean:
                                    value = bool.TryParse(rawValueText, out var boolValue) ? boolValue : null;
                                    break;
                                case SdkIntegration.CRecordDataType.Datetime:
                                    try
                                    {
                                        // The parsed value is stored as its current-culture
                                        // string, not as a DateTimeOffset. A parse failure of any
                                        // kind, including a null format, is caught and becomes
                                        // null with a warning.
                                        value = DateTimeOffset.ParseExact(
                                            rawValueText,
                                            columnOption.DataFormat,
                                            CultureInfo.InvariantCulture.DateTimeFormat).ToString();
                                    }
                                    catch
                                    {
                                        value = null;
                                        logger.LogWarning("Unable to parse date time variable value: " + rawValueText);
                                    }

                                    break;
                                case SdkIntegration.CRecordDataType.Number:
                                    // Only whole numbers within int range convert. "3.5" or
                                    // "99999999999" become null.
                                    value = int.TryParse(rawValueText, out var intValue) ? intValue : null;
                                    break;
                                default:
                                    value = rawValueText;
                                    break;
                            }
                            var cVar = new SdkIntegration.CRecord
                            {
                                Key = columnOption.ColumnName,
                                Value = new SdkIntegration.CRecordValue
                                {
                                    Type = columnOption.DataType,
                                    Value = value
                                }
                            };

                            innerList.Add(cVar);
                        }
                    }
                    outerList.Add(innerList);
                }
            }
            return outerList;
        }

        private void LoadHeaderAndRows(bool hasHeaders, Domain.File file, out IEnumerable<IEnumerable<string>> dataRows)
        {
            dataRows = new List<IEnumerable<string>>();
            // Encrypted files are rejected before any stream is opened.
            if (file.FileType == FileType.Encrypted_Text || file.FileType == FileType.Encrypted_Excel)
            {
                throw new NotImplementedException("Support for encrypted datasets has not yet been implemented.");
            }
            List<IEnumerable<string>> parsedLines;
            using (var stream = file.Content.GetStream())
            {
                // ToList reads every line while the stream is still open, before the using block
                // disposes it.
                parsedLines = this.csvReader.ReadCsvLines(stream).ToList();
            }
            // With headers, only the first parsed line is skipped, whatever it contains.
            dataRows = hasHeaders
                ? parsedLines.Skip(1)
                : parsedLines;
        }
    }
}
