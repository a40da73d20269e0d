using System.Collections.Generic;
using System.IO;

namespace MireNix.CsvReader
{
    /// <summary>
    /// Interface that describes the ReadCsvLines method contained
    /// within the CsvReader class.
    /// </summary>
    public interface ICsvReader
    {
        /// <summary>
        /// Returns rows in stream order, each row holding its cell texts in order.
        /// </summary>
        IEnumerable<IEnumerable<string>> ReadCsvLines(Stream csvStream);
    }
}
