// Stand-in for a program of the product that the other programs start by name but that is not in
// the tree, such as the storage client (the panel) started by PublicFunction.RunBrivetixStorage.
// It only records that it was started: one line with the time, its own name and its arguments,
// appended to started.log in the product's data folder (beside debug.log), then it ends.
using System;
using System.IO;
using System.Reflection;

static class StartedProgram
{
    static void Main(string[] args)
    {
        string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIVERIA WebStorage");
        Directory.CreateDirectory(folder);
        string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + Assembly.GetEntryAssembly().GetName().Name + " " + string.Join(" ", args);
        File.AppendAllText(Path.Combine(folder, "started.log"), line.TrimEnd() + Environment.NewLine);
    }
}
