using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace MireNix.CsvReader
{
    /// <summary>
    /// Reads comma-separated values from a stream.
    /// </summary>
    public class CsvReader : ICsvReader
    {
        private const int DoubleQuotes = 34;
        private const int Delimiter = 44;
        private const int NewLine = 10;
        private const int CarriageReturn = 13;
        private const int EOF = -1;

        /// <summary>
        /// Returns a list of lines, each consisting of a list of strings.
        /// </summary>
        /// <param name="csvStream">the stream to read from</param>
        /// <returns>An IEnumerable of lines, in order, where each line is an
        /// IEnumerable of strings, and each string corresponds
        /// to the string value stored in that cell.</returns>
        /// <exception cref="System.ArgumentNullException">Throws if
        /// csvStream is null</exception>
        public IEnumerable<IEnumerable<string>> ReadCsvLines(Stream csvStream)
        {
            if (csvStream == null)
            {
                throw new System.ArgumentNullException();
            }
            List<IEnumerable<string>> rows = new List<IEnumerable<string>>();
            LinkedList<string> rowBuilder = new LinkedList<string>();
            StringBuilder stringBuilder = new StringBuilder();
            bool isQuote = false;
            // Disposing the StreamReader also closes the caller's stream.
            using (StreamReader stream = new StreamReader(csvStream))
            {
                while (!stream.EndOfStream)
                {
                    char currentCharacter = (char)stream.Read();
                    int peek = stream.Peek();
                    // A CR directly followed by LF outside quotes is skipped, so the LF alone ends
                    // the row and CRLF yields one row break, not an extra empty row.
                    if (!(currentCharacter == (char)CarriageReturn && peek == NewLine && !isQuote))
                    {
                        // An LF ends the row even inside quotes, while a lone CR ends it only
                        // outside quotes. A blank line yields a row holding one empty string.
                        if (currentCharacter == (char)NewLine ||
                        (currentCharacter == (char)CarriageReturn && !isQuote))
                        {
                            FlushStringBuilderIntoRowBuilder(rowBuilder, stringBuilder);
                            FlushRowBuilderIntoRows(rows, rowBuilder);
                        }
                        else if (currentCharacter == (char)DoubleQuotes)
                        {
                            // Inside a quoted cell, a doubled quote appends a single quote and
                            // consumes the second, so it never toggles the quote state. Outside
                            // one, a quote opens the cell, so "" gives an empty cell.
                            if (isQuote && peek == DoubleQuotes)
                            {
                                stringBuilder.Append(currentCharacter);
                                stream.Read();
                            }
                            else
                            {
                                isQuote = !isQuote;
                            }
                        }
                        else if (currentCharacter == (char)Delimiter)
                        {
                            if (isQuote)
                            {
                                stringBuilder.Append(currentCharacter);
                            }
                            else
                            {
                                FlushStringBuilderIntoRowBuilder(rowBuilder, stringBuilder);
                            }
                            // A delimiter as the final character adds an empty last cell. For
                            // example, "a,b," gives ["a","b",""]. Without this, the end-of-stream
                            // check below would drop that cell because the builder is empty.
                            if (peek == EOF)
                            {
                                FlushStringBuilderIntoRowBuilder(rowBuilder, stringBuilder);
                            }
                        }
                        else
                        {
                            stringBuilder.Append(currentCharacter);
                        }
                    }
                }
                // Keeps the last cell when the stream ends without a newline.
                if (stringBuilder.Length > 0)
                {
                    FlushStringBuilderIntoRowBuilder(rowBuilder, stringBuilder);
                }
                // Keeps the last row when the stream has no trailing newline. When it does, the
                // row builder is already empty and no extra row is added. An empty stream returns
                // an empty list.
                if (rowBuilder.Count > 0)
                {
                    FlushRowBuilderIntoRows(rows, rowBuilder);
                }

                // All rows are read before returning, so the whole input is held in memory.
                return rows;
            }
        }
        /// <summary>
        /// Takes the string builder's built string and passes it into the LinkedList,
        /// and clear's the string builder's internal representation.
        /// </summary>
        /// <param name="rowBuilder"></param>
        /// <param name="stringBuilder"></param>
        private void FlushStringBuilderIntoRowBuilder(LinkedList<string> rowBuilder, StringBuilder stringBuilder)
        {
            rowBuilder.AddLast(FlushStringBuilder(stringBuilder));
        }
        /// <summary>
        /// Flushes the current Row Builder's value into the List of Rows, and resets
        /// the RowBuilder to a state of immediate reuse.
        /// </summary>
        private void FlushRowBuilderIntoRows(
            List<IEnumerable<string>> rows, LinkedList<string> rowBuilder)
        {
            rows.Add(FlushRowBuilder(rowBuilder));
        }
        /// <summary>
        /// Returns an array containing the contents of the LinkedList, and clear's
        /// the linked list's internal representation.
        /// </summary>
        /// <param name="rowBuilder"></param>
        private IEnumerable<string> FlushRowBuilder(LinkedList<string> rowBuilder)
        {
            // The array copy keeps stored rows unaffected when the builder is cleared and reused
            // for the next row.
            string[] ret = rowBuilder.ToArray();
            rowBuilder.Clear();
            return ret;
        }
        /// <summary>
        /// Gets the current string value collected by the string builder, and clear's
        /// the string builder's internal representation.
        /// </summary>
        /// <param name="stringBuilder"></param>
        private String FlushStringBuilder(StringBuilder stringBuilder)
        {
            String ret = stringBuilder.ToString();
            stringBuilder.Clear();
            return ret;
        }
    }
}
