// Stands in for WinZip's command line: wzzip [-o] archive.zip file... adds the files (a name may
// hold the wildcards * and ?) to the archive, which is made when missing, replacing entries of the
// same name; -o gives the archive the date of its newest file. Exit code 0 on success, 1 on error.
// Windows paths (backslashes) are taken as they map under Mono.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;

static class Program
{
    static int Main(string[] args)
    {
        try
        {
            var paths = args.Where(a => !a.StartsWith("-")).Select(a => a.Replace('\\', Path.DirectorySeparatorChar)).ToList();
            var files = paths.Skip(1).SelectMany(p => p.IndexOfAny(new[] { '*', '?' }) < 0 ? new[] { p }
                : Directory.GetFiles(Path.GetDirectoryName(p) is var d && d != "" ? d : ".", Path.GetFileName(p))).ToList();
            if (paths.Count < 2 || files.Count == 0) throw new ArgumentException("usage: wzzip [-o] archive.zip file...");
            using (var zip = ZipFile.Open(paths[0], ZipArchiveMode.Update))
                foreach (var file in files.Where(f => Path.GetFullPath(f) != Path.GetFullPath(paths[0])))
                {
                    zip.GetEntry(Path.GetFileName(file))?.Delete();
                    zip.CreateEntryFromFile(file, Path.GetFileName(file));
                }
            if (args.Contains("-o")) File.SetLastWriteTime(paths[0], files.Max(f => File.GetLastWriteTime(f)));
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine("wzzip: " + ex.Message);
            return 1;
        }
    }
}
