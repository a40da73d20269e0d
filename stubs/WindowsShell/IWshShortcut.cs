// Stand-in for IWshRuntimeLibrary.IWshShortcut (a .lnk shortcut of the Windows shell), see WshShell.cs.
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string FullName { get; }

        string TargetPath { get; set; }

        void Save();
    }

    internal class WshShortcut : IWshShortcut
    {
        private const string TargetPathName = "TargetPath";
        private readonly List<string> lines;

        public WshShortcut(string fullName)
        {
            FullName = fullName;
            // A new shortcut is empty until Save; an existing one keeps its other lines.
            lines = File.Exists(fullName) ? File.ReadAllLines(fullName).ToList() : new List<string>();
        }

        public string FullName { get; }

        public string TargetPath
        {
            get => lines.Where(l => l.StartsWith(TargetPathName + "=")).Select(l => l.Substring(TargetPathName.Length + 1)).FirstOrDefault() ?? string.Empty;
            set
            {
                lines.RemoveAll(l => l.StartsWith(TargetPathName + "="));
                lines.Insert(0, TargetPathName + "=" + value);
            }
        }

        public void Save()
        {
            File.WriteAllLines(FullName, lines);
        }
    }
}
