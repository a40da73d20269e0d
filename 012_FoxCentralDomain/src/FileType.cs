/*
 * Tells file storage forms apart, with values 0 to 5; Encrypted_Text equals EncryptedBytes and
 * Encrypted_Excel equals EncryptedFileSystem.
 */
namespace FoxCentral.Domain
{
    public enum FileType
    {
        UnencryptedBytes,
        EncryptedBytes,
        UnencryptedFileSystem,
        EncryptedFileSystem,
        NewBotfile,
        OldBotfile,
        Encrypted_Text = EncryptedBytes,
        Encrypted_Excel = EncryptedFileSystem
    }
}
