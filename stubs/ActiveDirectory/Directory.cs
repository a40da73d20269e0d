// Stand-in for Active Directory: the domain this machine is joined to and its users, read from a JSON
// file (RPA_DIRECTORY_FILE, default directory.json in the working directory), e.g.
//   { "Domain": "RPADEV", "Users": [ { "SamAccountName": "admin", "GivenName": "Ada", "Surname": "Admin",
//     "EmailAddress": "admin@rpadev.local" } ] }
// No file, or no Domain in it, is a machine on no domain.
using System.Text.Json;

namespace System.DirectoryServices
{
    internal class DirectoryUser
    {
        public string SamAccountName { get; set; }
        public string GivenName { get; set; }
        public string Surname { get; set; }
        public string EmailAddress { get; set; }
    }

    internal class DirectoryFile
    {
        public const string FileVariable = "RPA_DIRECTORY_FILE";

        public string Domain { get; set; }
        public List<DirectoryUser> Users { get; set; } = new List<DirectoryUser>();

        public static DirectoryFile Read()
        {
            var path = Environment.GetEnvironmentVariable(FileVariable);
            if (string.IsNullOrWhiteSpace(path))
            {
                path = Path.Combine(Directory.GetCurrentDirectory(), "directory.json");
            }
            if (!File.Exists(path))
            {
                return new DirectoryFile();
            }
            return JsonSerializer.Deserialize<DirectoryFile>(File.ReadAllText(path), new JsonSerializerOptions { PropertyNameCaseInsensitive = true }) ?? new DirectoryFile();
        }
    }
}
