// STAND-IN for TrimblePFOExport, the export COM library of the GPS post-processing desktop program that
// hosts WorkflowSample (005). That program is not to be had here and is not rebuilt: this plain C#
// library holds only the members frmWorkflowSample uses, shaped from its calls and its handlers, and
// exports the .cor files written by the DiffCorr stand-in as ASCII files: one <name>.txt per input file
// (a header line, then Time,Latitude,Longitude,Height,Status for each position) and Export.log.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using HostStandIn;

namespace TrimblePFOExport
{
    public delegate void LogEventHandler(short DetailLevel, DateTime Time, string Description);
    public delegate void ProgressEventHandler(short Percent, string Operation);
    public delegate void ProcessingCompleteEventHandler(bool Successful, ExportStatistics Statistics, string Results, string MoreDetailsFileName);

    public class ExportStatistics
    {
        public int FilesExported { get; internal set; }
        public int PositionsExported { get; internal set; }
    }

    public class Export
    {
        public event LogEventHandler Log;
        public event ProgressEventHandler Progress;
        public event ProcessingCompleteEventHandler ProcessingComplete;

        private string _sInputFolder = "";
        private string _sOutputFolder = "";
        private readonly List<string> _files = new List<string>();

        public void SetInputFolder(string Folder)
        {
            _sInputFolder = Folder;
        }

        /// <summary>Adds a .cor file, named by its path or by its name in the input folder.</summary>
        public bool AddInputFile(string FileName)
        {
            string sFile = File.Exists(FileName) ? FileName : Path.Combine(_sInputFolder, FileName);
            if (!File.Exists(sFile) || !sFile.EndsWith(".cor", StringComparison.OrdinalIgnoreCase))
            {
                WriteLog(1, "Not a corrected file: " + FileName);
                return false;
            }
            _files.Add(sFile);
            return true;
        }

        public void SetOutputFolder(string Folder)
        {
            _sOutputFolder = Folder;
        }

        public void ExportASCII()
        {
            ExportStatistics statistics = new ExportStatistics();
            StringBuilder results = new StringBuilder();
            bool bOK = Directory.Exists(_sOutputFolder) && _files.Count > 0;
            if (!bOK)
                results.AppendLine("Nothing exported: no input files or output folder " + _sOutputFolder + " not found");
            for (int i = 0; bOK && i < _files.Count; i++)
            {
                string[] positions = HostFile.ReadAllLines(_files[i]).Skip(1).Where(s => s.Trim().Length > 0).ToArray();
                string sOut = Path.Combine(_sOutputFolder, Path.GetFileNameWithoutExtension(_files[i]) + ".txt");
                HostFile.WriteAllLines(sOut, new[] { "Time,Latitude,Longitude,Height,Status" }.Concat(positions));
                statistics.FilesExported++;
                statistics.PositionsExported += positions.Length;
                results.AppendLine(Path.GetFileName(_files[i]) + ": " + positions.Length + " positions to " + Path.GetFileName(sOut));
                WriteLog(2, "Exported " + sOut);
                Progress?.Invoke((short)((i + 1) * 100 / _files.Count), "Exporting");
            }
            results.Append(statistics.FilesExported + " files, " + statistics.PositionsExported + " positions exported");
            string sDetails = "";
            if (Directory.Exists(_sOutputFolder))
            {
                sDetails = Path.Combine(_sOutputFolder, "Export.log");
                HostFile.WriteAllLines(sDetails, new[] { results.ToString() });
            }
            ProcessingComplete?.Invoke(bOK, statistics, results.ToString(), sDetails);
        }

        private void WriteLog(short iLevel, string sText)
        {
            Log?.Invoke(iLevel, DateTime.Now, sText);
        }
    }
}
