// STAND-IN for DiffCorr, the differential-correction COM library of the GPS post-processing desktop
// program that hosts WorkflowSample (005). That program is not to be had here and is not rebuilt: this
// plain C# library holds only the types and members frmWorkflowSample uses, shaped from its calls, and
// does the work in a simple form of its own (README, "005 WorkflowSample"):
// - rover and base data are SSF text files: a line "SSF TEXT CODE" or "SSF TEXT CARRIER", then one fix
//   a line: UTC time (ISO 8601), latitude, longitude, height, HDOP[, heading]; '#' starts a comment;
// - base providers come from BaseProviders.txt in the current folder, one a line of Key=Value pairs
//   split by ';' (Name, Latitude, Longitude, Height = the base's known position, AddressFormat = the
//   local folder holding its base data, Carrier=YES if it logs carrier data);
// - base data for the session's time span is copied from that folder into the program's base folder;
// - the correction shifts each rover fix by the base's offset from its known position at that time.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using HostStandIn;

namespace DiffCorr
{
    public enum tgaCorrectProcessingMethod { tgaCorrectStandard = 0, tgaCorrectHStar = 1 }
    public enum tgaBaseCarrierType { tgaBaseCode = 0, tgaBaseCarrier = 1 }
    public enum tgaCorrectLogDetailLevel { tgaLogError = 0, tgaLogWarning = 1, tgaLogInfo = 2 }

    public delegate void LogEventHandler(tgaCorrectLogDetailLevel DetailLevel, string Description, ref bool Cancel);
    public delegate void ProgressEventHandler(int ProgressValue, string Operation, ref bool Cancel);

    /// <summary>The log and progress events of the managers and the processor; each returns Cancel.</summary>
    public abstract class Reporter
    {
        public event LogEventHandler OnLog;
        public event ProgressEventHandler OnProgress;

        protected bool Log(tgaCorrectLogDetailLevel level, string sText)
        {
            bool bCancel = false;
            OnLog?.Invoke(level, sText, ref bCancel);
            return bCancel;
        }

        protected bool Progress(int iPercent, string sOperation)
        {
            bool bCancel = false;
            OnProgress?.Invoke(iPercent, sOperation, ref bCancel);
            return bCancel;
        }
    }

    internal class Fix
    {
        public DateTime Time;
        public double Latitude, Longitude, Height, Hdop;
        public bool HasHeading;

        public static readonly DateTime GpsEpoch = new DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc);
        public double GpsSeconds { get { return (Time - GpsEpoch).TotalSeconds; } }
    }

    /// <summary>An SSF text file: its kind of data and its fixes in time order.</summary>
    internal class SsfFile
    {
        public bool Carrier;
        public List<Fix> Fixes = new List<Fix>();

        public static SsfFile Read(string sFile)
        {
            string[] lines = HostFile.ReadAllLines(sFile);
            if (lines.Length == 0 || !lines[0].StartsWith("SSF TEXT"))
                throw new InvalidDataException(sFile + " is not an SSF text file");
            SsfFile ssf = new SsfFile { Carrier = lines[0].Contains("CARRIER") };
            foreach (string sLine in lines.Skip(1))
            {
                if (sLine.Trim().Length == 0 || sLine.TrimStart().StartsWith("#"))
                    continue;
                string[] f = sLine.Split(',');
                ssf.Fixes.Add(new Fix
                {
                    Time = DateTime.Parse(f[0].Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal),
                    Latitude = Num(f[1]), Longitude = Num(f[2]), Height = Num(f[3]), Hdop = Num(f[4]),
                    HasHeading = f.Length > 5 && f[5].Trim().Length > 0
                });
            }
            ssf.Fixes.Sort((a, b) => a.Time.CompareTo(b.Time));
            return ssf;
        }

        public static double Num(string s)
        {
            return double.Parse(s.Trim(), CultureInfo.InvariantCulture);
        }

        public static string Line(DateTime time, double dLat, double dLon, double dHeight, string sLast)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-ddTHH:mm:ssZ},{1:F8},{2:F8},{3:F3},{4}", time, dLat, dLon, dHeight, sLast);
        }
    }

    public interface ISessionSegment2
    {
        bool IsHStarCapable { get; }
    }

    /// <summary>A run of rover fixes from one SSF file with no gap longer than the builder's MaximumGapTime.</summary>
    internal class SessionSegment : ISessionSegment2
    {
        public string RoverFile;
        public int Number;
        public bool Carrier;
        public List<Fix> Fixes = new List<Fix>();

        public bool IsHStarCapable { get { return Carrier; } }
    }

    public interface ISessionSegmentSet
    {
        int Count { get; }
        object this[int Index] { get; }
    }

    public interface SessionSegmentSet : ISessionSegmentSet { }

    public class SessionSegmentSetClass : SessionSegmentSet
    {
        internal readonly List<SessionSegment> Segments = new List<SessionSegment>();

        public int Count { get { return Segments.Count; } }
        public object this[int Index] { get { return Segments[Index]; } }

        internal DateTime Start { get { return Segments.Min(s => s.Fixes[0].Time); } }
        internal DateTime End { get { return Segments.Max(s => s.Fixes[s.Fixes.Count - 1].Time); } }
    }

    public interface SessionSegmentSetBuilder
    {
        int MaximumGapTime { get; set; }
        void AddSSFFile(string FileName);
        void BuildSet(SessionSegmentSet Set, ref tgaBaseCarrierType BaseType, ref bool GPSBase, ref bool GPSRover);
        void GetSSFFileAttributes(string FileName, ref double StartTime, ref double EndTime, ref double Latitude, ref double Longitude,
                                  ref int TimeInterval, ref bool HeadingAvailable, ref int Hdop);
    }

    public class SessionSegmentSetBuilderClass : SessionSegmentSetBuilder
    {
        private readonly List<string> _files = new List<string>();

        /// <summary>Seconds between two fixes beyond which a new segment starts.</summary>
        public int MaximumGapTime { get; set; }

        public void AddSSFFile(string FileName)
        {
            _files.Add(FileName);
        }

        public void BuildSet(SessionSegmentSet Set, ref tgaBaseCarrierType BaseType, ref bool GPSBase, ref bool GPSRover)
        {
            SessionSegmentSetClass set = (SessionSegmentSetClass)Set;
            foreach (string sFile in _files)
            {
                SsfFile ssf = SsfFile.Read(sFile);
                SessionSegment segment = null;
                foreach (Fix fix in ssf.Fixes)
                {
                    if (segment == null || (fix.Time - segment.Fixes[segment.Fixes.Count - 1].Time).TotalSeconds > MaximumGapTime)
                    {
                        segment = new SessionSegment { RoverFile = sFile, Number = (segment == null ? 1 : segment.Number + 1), Carrier = ssf.Carrier };
                        set.Segments.Add(segment);
                    }
                    segment.Fixes.Add(fix);
                }
            }
            BaseType = set.Segments.Any(s => s.Carrier) ? tgaBaseCarrierType.tgaBaseCarrier : tgaBaseCarrierType.tgaBaseCode;
            GPSRover = set.Segments.Count > 0;
            GPSBase = GPSRover;
        }

        public void GetSSFFileAttributes(string FileName, ref double StartTime, ref double EndTime, ref double Latitude, ref double Longitude,
                                         ref int TimeInterval, ref bool HeadingAvailable, ref int Hdop)
        {
            List<Fix> fixes = SsfFile.Read(FileName).Fixes;
            if (fixes.Count == 0)
                return;
            StartTime = fixes[0].GpsSeconds;
            EndTime = fixes[fixes.Count - 1].GpsSeconds;
            Latitude = fixes[0].Latitude;
            Longitude = fixes[0].Longitude;
            TimeInterval = fixes.Count < 2 ? 0 : (int)Enumerable.Range(1, fixes.Count - 1).Min(i => (fixes[i].Time - fixes[i - 1].Time).TotalSeconds);
            HeadingAvailable = fixes.Any(f => f.HasHeading);
            Hdop = (int)Math.Ceiling(fixes.Max(f => f.Hdop));
        }
    }

    public class ProviderProperties
    {
        internal readonly Dictionary<string, string> Values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The text of a property from the provider's line in BaseProviders.txt, or null.</summary>
        public object GetProperty(string Name)
        {
            string sValue;
            return Values.TryGetValue(Name, out sValue) ? sValue : null;
        }
    }

    public class BaseProvider
    {
        public ProviderProperties Properties { get; } = new ProviderProperties();

        internal string Name { get { return (string)Properties.GetProperty("Name"); } }
        internal double Number(string sName) { return SsfFile.Num((string)Properties.GetProperty(sName) ?? "0"); }
    }

    public class BaseProviderGroup
    {
        public List<BaseProvider> Providers { get; } = new List<BaseProvider>();
    }

    public class BaseProviderManager : Reporter
    {
        public BaseProvider SelectNearestProvider(tgaCorrectProcessingMethod Method, double Latitude, double Longitude)
        {
            return ProvidersByDistance(Method, Latitude, Longitude).FirstOrDefault();
        }

        public BaseProviderGroup SelectNearestProviderGroup(tgaCorrectProcessingMethod Method, double Latitude, double Longitude, int MaximumProviders)
        {
            BaseProviderGroup group = new BaseProviderGroup();
            group.Providers.AddRange(ProvidersByDistance(Method, Latitude, Longitude).Take(MaximumProviders));
            return group;
        }

        private List<BaseProvider> ProvidersByDistance(tgaCorrectProcessingMethod method, double dLat, double dLon)
        {
            List<BaseProvider> providers = new List<BaseProvider>();
            string sList = Path.Combine(Directory.GetCurrentDirectory(), "BaseProviders.txt");
            if (!File.Exists(sList))
            {
                Log(tgaCorrectLogDetailLevel.tgaLogError, "Base provider list " + sList + " not found");
                return providers;
            }
            foreach (string sLine in HostFile.ReadAllLines(sList))
            {
                if (sLine.Trim().Length == 0 || sLine.TrimStart().StartsWith("#"))
                    continue;
                BaseProvider provider = new BaseProvider();
                foreach (string sPair in sLine.Split(';'))
                {
                    int i = sPair.IndexOf('=');
                    if (i > 0)
                        provider.Properties.Values[sPair.Substring(0, i).Trim()] = sPair.Substring(i + 1).Trim();
                }
                string sFolder = (string)provider.Properties.GetProperty("AddressFormat") ?? "";
                provider.Properties.Values["AddressFormat"] = Path.Combine(Path.GetDirectoryName(sList), sFolder);
                // H-Star processing needs carrier data from the base.
                if (method == tgaCorrectProcessingMethod.tgaCorrectHStar && !"YES".Equals(provider.Properties.GetProperty("Carrier") as string, StringComparison.OrdinalIgnoreCase))
                    continue;
                providers.Add(provider);
            }
            providers = providers.OrderBy(p => DistanceKm(dLat, dLon, p.Number("Latitude"), p.Number("Longitude"))).ToList();
            foreach (BaseProvider p in providers)
                Log(tgaCorrectLogDetailLevel.tgaLogInfo, string.Format(CultureInfo.InvariantCulture, "Base provider {0} at {1:F1} km",
                    p.Name, DistanceKm(dLat, dLon, p.Number("Latitude"), p.Number("Longitude"))));
            Progress(100, "Searching base providers");
            return providers;
        }

        private static double DistanceKm(double dLat1, double dLon1, double dLat2, double dLon2)
        {
            double r = Math.PI / 180.0;
            double a = Math.Pow(Math.Sin((dLat2 - dLat1) * r / 2), 2) + Math.Cos(dLat1 * r) * Math.Cos(dLat2 * r) * Math.Pow(Math.Sin((dLon2 - dLon1) * r / 2), 2);
            return 2 * 6371.0 * Math.Asin(Math.Sqrt(a));
        }
    }

    /// <summary>The local copies of one provider's base files.</summary>
    public class BaseDataSet
    {
        public List<string> Files { get; } = new List<string>();
    }

    /// <summary>One BaseDataSet for each provider of the group, in the group's order.</summary>
    public class MultiBaseProviderData
    {
        public List<BaseDataSet> Sets { get; } = new List<BaseDataSet>();
    }

    public class BaseDataManager : Reporter
    {
        public BaseDataSet DownloadBaseData(BaseProvider Provider, SessionSegmentSet Set, string DestinationFolder)
        {
            SessionSegmentSetClass set = (SessionSegmentSetClass)Set;
            BaseDataSet data = new BaseDataSet();
            string sSource = (string)Provider.Properties.GetProperty("AddressFormat");
            if (set.Count == 0)
                return data;
            if (!Directory.Exists(sSource))
            {
                Log(tgaCorrectLogDetailLevel.tgaLogError, "Unable to transfer base data for " + Provider.Name + ": folder " + sSource + " not found");
                return data;
            }
            string[] files = Directory.GetFiles(sSource);
            Array.Sort(files);
            for (int i = 0; i < files.Length; i++)
            {
                List<Fix> fixes = SsfFile.Read(files[i]).Fixes;
                if (fixes.Count > 0 && fixes[0].Time <= set.End && fixes[fixes.Count - 1].Time >= set.Start)
                {
                    string sCopy = Path.Combine(DestinationFolder, Path.GetFileName(files[i]));
                    HostFile.WriteAllLines(sCopy, HostFile.ReadAllLines(files[i]));
                    data.Files.Add(sCopy);
                    Log(tgaCorrectLogDetailLevel.tgaLogInfo, "Transferred " + Path.GetFileName(files[i]) + " from " + Provider.Name);
                }
                if (Progress((i + 1) * 100 / files.Length, "Transferring base data"))
                    break;
            }
            if (data.Files.Count == 0)
                Log(tgaCorrectLogDetailLevel.tgaLogError, string.Format(CultureInfo.InvariantCulture,
                    "No data available for selected time {0:u} - {1:u} from {2}", set.Start, set.End, Provider.Name));
            return data;
        }

        public MultiBaseProviderData DownloadBaseData(BaseProviderGroup Group, SessionSegmentSet Set, string DestinationFolder)
        {
            MultiBaseProviderData data = new MultiBaseProviderData();
            foreach (BaseProvider provider in Group.Providers)
                data.Sets.Add(DownloadBaseData(provider, Set, DestinationFolder));
            return data;
        }
    }

    public class CorrectProcessor : Reporter
    {
        // A base fix further than this from a rover fix in time does not correct it.
        private const double MaximumBaseAge = 30.0;

        public void Correct(BaseProvider Provider, BaseDataSet Data, SessionSegmentSet Set, tgaCorrectProcessingMethod Method, string OutputFolder)
        {
            Correct(new List<BaseProvider> { Provider }, new List<BaseDataSet> { Data }, Set, Method, OutputFolder);
        }

        public void Correct(BaseProviderGroup Group, MultiBaseProviderData Data, SessionSegmentSet Set, tgaCorrectProcessingMethod Method, string OutputFolder)
        {
            Correct(Group.Providers, Data.Sets, Set, Method, OutputFolder);
        }

        /// <summary>Writes one .cor file per segment: each fix moved by the mean offset (known position less
        /// logged position) of the bases that logged within MaximumBaseAge of it, marked D; others kept, marked U.</summary>
        private void Correct(List<BaseProvider> providers, List<BaseDataSet> sets, SessionSegmentSet Set, tgaCorrectProcessingMethod method, string sOutputFolder)
        {
            List<KeyValuePair<BaseProvider, List<Fix>>> bases = new List<KeyValuePair<BaseProvider, List<Fix>>>();
            for (int i = 0; i < providers.Count && i < sets.Count; i++)
            {
                List<Fix> fixes = sets[i].Files.SelectMany(f => SsfFile.Read(f).Fixes).ToList();
                if (fixes.Count > 0)
                    bases.Add(new KeyValuePair<BaseProvider, List<Fix>>(providers[i], fixes));
            }
            if (bases.Count == 0)
            {
                Log(tgaCorrectLogDetailLevel.tgaLogError, "No base data to correct with; no files corrected");
                return;
            }
            List<SessionSegment> segments = ((SessionSegmentSetClass)Set).Segments;
            for (int iSeg = 0; iSeg < segments.Count; iSeg++)
            {
                SessionSegment segment = segments[iSeg];
                List<string> lines = new List<string> { "COR TEXT " + method + " " + string.Join(" ", bases.Select(b => b.Key.Name)) };
                int iCorrected = 0;
                foreach (Fix fix in segment.Fixes)
                {
                    double dLat = 0, dLon = 0, dHeight = 0;
                    int iBases = 0;
                    foreach (KeyValuePair<BaseProvider, List<Fix>> b in bases)
                    {
                        Fix near = b.Value.OrderBy(f => Math.Abs((f.Time - fix.Time).TotalSeconds)).First();
                        if (Math.Abs((near.Time - fix.Time).TotalSeconds) > MaximumBaseAge)
                            continue;
                        dLat += b.Key.Number("Latitude") - near.Latitude;
                        dLon += b.Key.Number("Longitude") - near.Longitude;
                        dHeight += b.Key.Number("Height") - near.Height;
                        iBases++;
                    }
                    if (iBases > 0)
                    {
                        lines.Add(SsfFile.Line(fix.Time, fix.Latitude + dLat / iBases, fix.Longitude + dLon / iBases, fix.Height + dHeight / iBases, "D"));
                        iCorrected++;
                    }
                    else
                        lines.Add(SsfFile.Line(fix.Time, fix.Latitude, fix.Longitude, fix.Height, "U"));
                }
                string sName = Path.GetFileNameWithoutExtension(segment.RoverFile) + "_" + segment.Number + ".cor";
                HostFile.WriteAllLines(Path.Combine(sOutputFolder, sName), lines);
                Log(tgaCorrectLogDetailLevel.tgaLogInfo, sName + ": " + iCorrected + " of " + segment.Fixes.Count + " positions corrected");
                if (Progress((iSeg + 1) * 100 / segments.Count, "Correcting"))
                    return;
            }
        }
    }
}
