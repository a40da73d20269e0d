/*
 * Holds file content either as in-memory bytes or as a network file path, plus nullable flags
 * describing that content.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.IO;

namespace FoxCentral.Domain
{
    public class FileContent
    {
        public FileContent() { }
        public FileContent(byte[] content)
        {
            Bytes = content;
        }
        public FileContent(string networkFileLocation)
        {
            NetworkFileLocation = networkFileLocation;
        }

        public int Id { get; set; }
        public byte[] Bytes { get; set; }
        public string NetworkFileLocation { get; set; }
        public bool? HasInputVariables { get; set; }
        public bool? RequiresDataset { get; set; }
        public bool? HasSteps { get; set; }
        

        /// <summary>
        /// A non-blank NetworkFileLocation takes precedence, and the whole file is read into
        /// memory. Otherwise Bytes is wrapped, and a null array makes MemoryStream throw
        /// ArgumentNullException.
        /// </summary>
        public Stream GetStream()
        {
            if (!string.IsNullOrWhiteSpace(NetworkFileLocation))
            {
                return new MemoryStream(System.IO.File.ReadAllBytes(NetworkFileLocation));
            }
            return new MemoryStream(Bytes);
        }
    }
}
