/*
 * Contract for moving file content between protected and unprotected bytes, loading a stored file
 * by id in unprotected form, saving or creating projects from unprotected content, rendering a
 * file as JSON, and converting passwords.
 */
using System.Threading.Tasks;
using FoxCentral.Infrastructure.Services.ProtectionCertificates;

namespace FoxCentral.Infrastructure.Services;

public interface IEncryptedFileService
{
    Task<byte[]> GetUnprotectedFileContentAsync(int fileId);
    string GetFileContentAsJson(FoxCentral.Domain.File fileWithContent);
    /// <summary>
    /// Every parameter after hasDataset is optional and defaults to null.
    /// </summary>
    Task UpdateProjectFileAsync(int projectId, byte[] unprotectedFileContent, string editedBy, bool hasDataset, string versionComment = null, string blnFirstSave = null, string strBotVersion = null, bool? hasInputVariables = null, bool? hasSteps = null);
    Task<int> CreateProjectWithFileAsync(string fileName, string userName, byte[] unprotectedFileContent);
    byte[] GetUnprotectedFileContent(byte[] protectedBytes);
    byte[] GetProtectedFileContent(byte[] unprotectedBytes);
    string DecryptPassword(string password);
    string EncryptPassword(string password);
}
