/*
 * Works out where the bot MSI installer is kept on this machine and manages those files. The file
 * name is the last path segment of a download link. That link is fetched once from the license
 * service client and cached in cdnLink. Both the final file and a "_temp" sibling live in a
 * "downloads" folder under the process's current directory. Callers check whether either file
 * exists, detect a running download by trying to open the temp file, and delete either file.
 */
using FoxCentral.Infrastructure.Clients;

namespace FoxCentral.Web.Helpers
{
    public class BotDownloadHelper : IBotDownloadHelper
    {
        private readonly ILicenseServiceClient licenseServiceClient;
        
        /// <summary>
        /// Cached download link. GetCdnLink fills it on first use and reuses it for the helper's
        /// lifetime once it is non-blank.
        /// </summary>
        private string cdnLink;

        public BotDownloadHelper(ILicenseServiceClient licenseServiceClient)
        {
            this.licenseServiceClient = licenseServiceClient ?? throw new ArgumentNullException(nameof(licenseServiceClient));
        }

        public bool DoesBotMsiFileExist()
        {
            return this.DoesFileExist(this.GetBotMsiFilePath());
        }

        public bool DoesTempBotMsiFileExist()
        {
            return this.DoesFileExist(this.GetTempBotMsiFilePath());
        }

        public void EnsureDownloadDirectoryExists()
        {
            string? directoryPath = this.GetDownloadDirectoryPath();
            if (!Directory.Exists(directoryPath))
            {
                Directory.CreateDirectory(directoryPath);
            }
        }

        public string GetBotMsiFilePath()
        {
            return Path.Combine(this.GetDownloadDirectoryPath(), this.GetFileName());
        }

        public string GetCdnLink()
        {
            if (string.IsNullOrWhiteSpace(this.cdnLink))
            {
                // Blocks synchronously on the async client call. A blank result is not cached, so
                // the next call asks the client again.
                this.cdnLink = this.licenseServiceClient.GetTargetLink().GetAwaiter().GetResult();
            }

            return this.cdnLink;
        }

        public string GetFileName()
        {
            return ParseFileName(this.GetCdnLink());
        }

        public string GetTempBotMsiFilePath()
        {
            // Example: for a link ending in /setup.msi the temp path is downloads/setup.msi_temp.
            return Path.Combine(this.GetDownloadDirectoryPath(), this.GetFileName() + "_temp");
        }

        public bool IsBotMsiFileBeingDownloaded()
        {
            if (!this.DoesFileExist(this.GetTempBotMsiFilePath()))
            {
                return false;
            }

            // Opening with FileShare.Read throws an IOException while another handle holds the
            // file for writing, and that case is reported as a download in progress. A successful
            // open means the temp file is idle.
            try
            {
                using (File.Open(this.GetTempBotMsiFilePath(), FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                }
            }
            catch (IOException)
            {
                return true;
            }

            return false;
        }

        public void RemoveBotMsiFile()
        {
            this.RemoveFile(this.GetBotMsiFilePath());
        }

        public void RemoveTempBotMsiFile()
        {
            this.RemoveFile(this.GetTempBotMsiFilePath());
        }

        private bool DoesFileExist(string filePath)
        {
            return File.Exists(filePath);
        }

        private string GetDownloadDirectoryPath()
        {
            // Built from Environment.CurrentDirectory on every call, so every path here follows
            // the working directory at the time of the call.
            return Path.Combine(Environment.CurrentDirectory, "downloads");
        }

        private void RemoveFile(string filePath)
        {
            if (this.DoesFileExist(filePath))
            {
                File.Delete(filePath);
            }
        }

        private static string ParseFileName(string cdnLink)
        {
            if (!string.IsNullOrWhiteSpace(cdnLink))
            {
                string[] arr = cdnLink.Split('/');
                // Takes the text after the last '/', so "a/b/bot.msi" gives "bot.msi". A link
                // ending in '/' gives an empty name.
                return arr[^1];
            }

            return string.Empty;
        }
    }
}
