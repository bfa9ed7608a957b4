using System.IO;

namespace Obsaza.Utility
{
    /// <summary>
    /// Counts and sizes the files in a folder, and in its subfolders when asked. The totals add up
    /// in the static fields, which callers reset before they start.
    /// </summary>
    public class Folder
    {
        public static string fileList = "";
        public static double sizeInBytes = 0.0;
        public static double totalCount = 0.0;

        public static double Count(string path, bool recursive)
        {
            foreach (FileInfo file in Files(path, recursive))
            {
                totalCount++;
                fileList += file.Name + "\n";
            }
            return totalCount;
        }

        public static double Size(string path, bool recursive)
        {
            foreach (FileInfo file in Files(path, recursive)) sizeInBytes += file.Length;
            return sizeInBytes;
        }

        private static FileInfo[] Files(string path, bool recursive)
        {
            return new DirectoryInfo(path).GetFiles("*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
        }
    }
}
