/*
 * Decides where the bot installer is fetched from and where it is stored under the web root:
 * downloads/msi for the finished copy, and downloads/temp for a copy with .temp appended. Callers
 * check, read and delete these files through this helper. The source link comes from BotOptions
 * when it is set, and otherwise from the built-in constants.
 */
using FoxCentral.Web.StartupConfiguration.Config.AppSettings;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Options;

namespace FoxCentral.Web.Helpers;

public class BotDownloadHelper : IBotDownloadHelper
{
    private readonly string _botMsiFilePath;
    private readonly string _cdnLink;
    private readonly string _tempBotMsiFilePath;
    private readonly string _botMsiDir;

    public BotDownloadHelper(IWebHostEnvironment env, IOptions<BotOptions> botOptions)
    {
        // A blank or whitespace option falls back to the built-in URL followed by the installer
        // file name.
        _cdnLink = !string.IsNullOrWhiteSpace(botOptions.Value.BotUpgradeFileCdnLink)
            ? botOptions.Value.BotUpgradeFileCdnLink!
            : Constants.CentralApi.FoxbotUrl + Constants.Misc.BotInstallerFilename;

        var downloadDir = Path.Join(env.WebRootPath, "downloads");
        var botMsiTempDir = Path.Join(downloadDir, "temp");
        _botMsiDir = Path.Join(downloadDir, "msi");

        // Needs _cdnLink to be set already. For a link ending in /Setup.msi, the files become
        // msi/Setup.msi and temp/Setup.msi.temp.
        var botMsiFilename = GetFileName();
        var tempBotMsiFilename = botMsiFilename + ".temp";

        _botMsiFilePath = Path.Join(_botMsiDir, botMsiFilename);
        _tempBotMsiFilePath = Path.Join(botMsiTempDir, tempBotMsiFilename);
    }

    public string GetCdnLink() => _cdnLink;

    public string GetFileName() => Path.GetFileName(_cdnLink);

    public bool DoesBotMsiFileExist() => File.Exists(_botMsiFilePath);

    public bool DoesTempBotMsiFileExist() => File.Exists(_tempBotMsiFilePath);

    public string GetTempBotMsiFilePath() => _tempBotMsiFilePath;

    public string GetBotMsiFilePath() => _botMsiFilePath;

    /// <summary>
    /// Same check as DoesTempBotMsiFileExist: a temp file that is present is taken to mean a
    /// download is in progress.
    /// </summary>
    public bool IsBotMsiFileBeingDownloaded() => File.Exists(GetTempBotMsiFilePath());


    public void RemoveBotMsiFile() => File.Delete(_botMsiFilePath);

    public void RemoveTempBotMsiFile() => File.Delete(_tempBotMsiFilePath);

    public void EnsureDownloadDirectoryExists()
    {
        // Only the msi folder is created here; the temp folder is not.
        if (!Directory.Exists(_botMsiDir))
            Directory.CreateDirectory(_botMsiDir);
    }
}
