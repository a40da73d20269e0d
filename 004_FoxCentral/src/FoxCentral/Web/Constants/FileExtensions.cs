/*
 * File extension for CSV, with the leading dot as Path.GetExtension returns it.
 */
namespace FoxCentral.Web.Constants
{
    public class FileExtensions
    {
        public const string CSV = ".csv";
    }
}
