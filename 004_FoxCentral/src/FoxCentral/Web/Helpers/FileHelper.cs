/*
 * Converts dataset records to CSV text and loads file contents into Domain.File objects, either
 * from an uploaded form file or from a filesystem path. The CSV conversion builds a header from
 * the first row's keys, quotes every field, doubles embedded quotes and ends each line with CRLF.
 * Path loads turn any read error into a null result, and one overload also passes out the
 * exception message.
 */
using FoxCentral.Domain;
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.Helpers
{
    public class FileHelper
    {
        public static string ConvertCRecordsIntoCSVString(List<CRecord[]> records)
        {
            List<string> csvLines = ConvertCRecordsIntoCSVLines(records);
            string text = "";

            foreach (var line in csvLines)
            {
                // Every line, including the last, ends with CRLF.
                text += line + "\r\n"; //CRLF is the end of line standard for CSVs
            }

            return text;
        }

        public static Domain.File GetFile(IFormFile fileUpload)
        {
            if(fileUpload is null)
            {
                // A missing upload yields null rather than an empty file.
                return null;
            }

            using (var stream = fileUpload.OpenReadStream())
            {
                byte[] fileContents = new byte[stream.Length];
                stream.Read(fileContents);
                return new Domain.File
                {
                    Content = new FileContent(fileContents),
                    FileName = fileUpload.FileName
                };
            }
        }

        public static Domain.File GetNetworkFile(string networkFileLocation)
        {
            byte[] fileContents;

            try
            {
                fileContents = System.IO.File.ReadAllBytes(networkFileLocation);
            }
            catch (Exception)
            {
                return null;
            }

            // FileName holds the full path as given, not just the file name.
            return new Domain.File
            {
                Content = new FileContent(fileContents),
                FileName = networkFileLocation
            };
        }

        public static Domain.File GetNetworkFile(string networkFileLocation, out string message)
        {
            byte[] fileContents;

            try
            {
                fileContents = System.IO.File.ReadAllBytes(networkFileLocation);
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return null;
            }

            // On success the message is empty. On failure it holds the exception text and null is
            // returned.
            message = "";

            return new Domain.File
            {
                Content = new FileContent(fileContents),
                FileName = networkFileLocation
            };
        }

        private static List<string> ConvertCRecordsIntoCSVLines(List<CRecord[]> records)
        {
            var delimiter = ",";
            // The header comes from the first row's keys only, so First() throws on an empty list.
            // Each data row is written in its own record order, without being matched to the
            // header keys. Null records or values become empty quoted fields, and quotes are
            // doubled, so the value say "hi" is written as "say ""hi""".
            List<string> table = [];

            //add column headers
            table.Add(string.Join(delimiter, records.First().Select(record => $"\"{record.Key.Replace("\"", "\"\"")}\"")));

            //replace special characters - '"'
            Func<CRecord, string> valueExtractor = record => $"{record?.Value?.Value?.ToString() ?? ""}";

            //add data rows
            table.AddRange(records.Select(
                    row => string.Join(delimiter, 
                    row.Select(record => "\"" + valueExtractor(record).Replace("\"", "\"\"") + "\""))));

            return table;
        }
    }
}
