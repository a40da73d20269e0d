/*
 * Tests the CSV reader resolved from CsvReaderModule. The tests feed it UTF-8 text from memory and
 * turn each row into a string array.
 */
using System.IO;
using System.Linq;
using System.Text;
using Autofac;
using MireNix.CsvReader;
using Xunit;

namespace MireNix.CsvReader.Tests
{
    public class CsvReaderTests
    {
        /// <summary>
        /// A new container is built for each call and disposed when Read returns. The rows are
        /// turned into arrays before that happens.
        /// </summary>
        private static string[][] Read(string text)
        {
            var builder = new ContainerBuilder();
            builder.RegisterModule<CsvReaderModule>();
            using var container = builder.Build();
            var reader = container.Resolve<ICsvReader>();
            return reader.ReadCsvLines(new MemoryStream(Encoding.UTF8.GetBytes(text)))
                .Select(row => row.ToArray()).ToArray();
        }

        [Fact]
        public void ReadsQuotedFieldsAcrossCrLfAndLfRows()
        {
            // Rows end in CRLF, LF or the end of the text. A quoted comma stays inside its cell,
            // and doubled quotes become a single quote.
            var rows = Read("Name,Note\r\n\"Doe, Jane\",\"said \"\"hi\"\"\"\nBob,\n\"\",x");

            Assert.Equal(new[] { "Name", "Note" }, rows[0]);
            Assert.Equal(new[] { "Doe, Jane", "said \"hi\"" }, rows[1]);
            Assert.Equal(new[] { "Bob", "" }, rows[2]);
            // An empty quoted cell is empty, not a quote.
            Assert.Equal(new[] { "", "x" }, rows[3]);
            Assert.Equal(4, rows.Length);
        }

        [Fact]
        public void BlankLineGivesARowWithOneEmptyCell()
        {
            // The trailing newline adds no fourth row, while the empty line in between adds a row
            // with one empty cell.
            var rows = Read("a,b\n\nc,d\n");

            Assert.Equal(3, rows.Length);
            Assert.Equal(new[] { "" }, rows[1]);
            Assert.Equal(new[] { "c", "d" }, rows[2]);
        }

        [Fact]
        public void NullStreamIsRefused()
        {
            // This case builds the reader directly rather than resolving it from the container.
            Assert.Throws<System.ArgumentNullException>(() => new CsvReader().ReadCsvLines(null));
        }
    }
}
