// STAND-IN helper of the host libraries DiffCorr and TrimblePFOExport (linked into both): reads and
// writes a file by its path exactly as given. Under Mono, Directory.* keeps a '\' as part of a folder
// name (so "C:\Workflow Sample\Source Files" made by the program is one folder in the current folder),
// while FileStream with MONO_IOMAP=all turns '\' into '/'. A memory map (read) and File.Move (write)
// take the name as Directory.* does, so the host sees the same folders as the program.
using System.Collections.Generic;
using System.IO;
using System.IO.MemoryMappedFiles;

namespace HostStandIn
{
    internal static class HostFile
    {
        public static string[] ReadAllLines(string sFile)
        {
            long iLength = new FileInfo(sFile).Length;
            if (iLength == 0)
                return new string[0];
            using (MemoryMappedFile map = MemoryMappedFile.CreateFromFile(sFile, FileMode.Open))
            using (StreamReader reader = new StreamReader(map.CreateViewStream(0, iLength, MemoryMappedFileAccess.Read)))
            {
                return reader.ReadToEnd().Replace("\r", "").TrimEnd('\n').Split('\n');
            }
        }

        public static void WriteAllLines(string sFile, IEnumerable<string> lines)
        {
            string sTemp = Path.GetTempFileName();
            File.WriteAllLines(sTemp, lines);
            if (File.Exists(sFile))
                File.Delete(sFile);
            File.Move(sTemp, sFile);
        }
    }
}
