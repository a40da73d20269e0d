/*
 * Paths, existence checks and removal for the downloaded bot installer and its temporary copy,
 * plus the link it comes from.
 */
namespace FoxCentral.Web.Helpers;

public interface IBotDownloadHelper
{
    bool DoesBotMsiFileExist();
    bool DoesTempBotMsiFileExist();
    void EnsureDownloadDirectoryExists();
    string GetBotMsiFilePath();
    string GetCdnLink();
    string GetFileName();
    string GetTempBotMsiFilePath();
    bool IsBotMsiFileBeingDownloaded();
    void RemoveBotMsiFile();
    void RemoveTempBotMsiFile();
}
