// Stand-in for System.DirectoryServices.ActiveDirectory.Domain: the computer's domain from the
// directory file (see Directory.cs).
namespace System.DirectoryServices.ActiveDirectory
{
    public abstract class ActiveDirectoryPartition : IDisposable
    {
        public string Name { get; protected set; }

        /// <summary>
        /// Disposing does nothing in this stub, while the real ActiveDirectoryPartition releases
        /// the directory connections it holds when disposed.
        /// </summary>
        public void Dispose()
        {
        }
    }

    public class Domain : ActiveDirectoryPartition
    {
        private Domain(string name)
        {
            Name = name;
        }

        public static Domain GetComputerDomain()
        {
            var domain = DirectoryFile.Read().Domain;
            if (string.IsNullOrWhiteSpace(domain))
            {
                throw new ActiveDirectoryObjectNotFoundException("The computer is not joined to a domain.");
            }
            return new Domain(domain);
        }
    }

    public class ActiveDirectoryObjectNotFoundException : Exception
    {
        public ActiveDirectoryObjectNotFoundException(string message) : base(message)
        {
        }
    }

    public class ActiveDirectoryServerDownException : Exception
    {
        public ActiveDirectoryServerDownException(string message) : base(message)
        {
        }
    }
}
