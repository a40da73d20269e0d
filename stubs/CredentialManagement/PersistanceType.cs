// Stand-in for CredentialManagement.PersistanceType (Windows Credential Manager persistence kinds).
namespace CredentialManagement
{
    public enum PersistanceType
    {
        LocalComputer = 2
    }
}
