// Stand-in for IWshRuntimeLibrary, the COM Windows Script Host library that makes shell
// shortcuts. COM does not exist on this machine. Only the members the product calls are here;
// Save() makes the shortcut as a symbolic link named like the .lnk file, pointing at its target.
// Both paths may be written the Windows way: a backslash is taken as a separator, as Mono's own
// file calls take it under MONO_IOMAP.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string WorkingDirectory { get; set; }
        string Description { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    public class WshShellClass
    {
        public object CreateShortcut(string PathLink)
        {
            return new Shortcut(PathLink);
        }
    }

    internal class Shortcut : IWshShortcut
    {
        private readonly string linkPath;

        public Shortcut(string pathLink)
        {
            linkPath = pathLink.Replace('\\', Path.DirectorySeparatorChar);
        }

        public string TargetPath { get; set; }
        public string WorkingDirectory { get; set; }
        public string Description { get; set; }
        public string IconLocation { get; set; }

        [DllImport("libc", SetLastError = true)]
        private static extern int symlink(string target, string linkpath);

        [DllImport("libc")]
        private static extern int unlink(string pathname);

        public void Save()
        {
            unlink(linkPath);
            if (symlink(TargetPath.Replace('\\', Path.DirectorySeparatorChar), linkPath) != 0)
                throw new IOException("Cannot create the shortcut " + linkPath + " (errno " + Marshal.GetLastWin32Error() + ")");
        }
    }
}
