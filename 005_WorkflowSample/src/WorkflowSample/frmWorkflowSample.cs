/*
 * Runs a differential-correction job on SSF rover files without user input, then closes itself.
 * The constructor prepares the working folders and starts timerAutoStart, whose tick calls
 * RunWorkflow: it builds session segments from the source SSF files, picks a base provider near
 * the rover position, downloads base data into Base Files, corrects into Corrected Files and
 * exports the .cor results as ASCII. Log and progress events from the libraries all go through
 * UpdateOutputTextBox, which moves the call onto the UI thread and sets _bCleanupOnExit on certain
 * failure messages. StartCloseDown arms timerClose, whose tick may delete the source SSF files and
 * then closes the form.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using pelrito;
using pelrito.Properties;
using System.Runtime.InteropServices;
using System.Threading;
using System.Net;
using System.Net.Sockets;

namespace WorkflowSample
{
    public partial class frmWorkflowSample : Form
    {
        /// <summary>
        /// Root for every folder the workflow reads or writes; the subfolder paths are built by
        /// appending to it, so changing it moves all of them.
        /// </summary>
        string _workingFolder = @"C:\Workflow Sample";
        /// <summary>
        /// Set by UpdateOutputTextBox when a download-failure message is logged and by
        /// ExportProcessingComplete after export. RunWorkflow reads it after correction to abort,
        /// and timerClose_Tick reads it to decide whether the source SSF files are deleted.
        /// </summary>
        private bool _bCleanupOnExit = false;

        [DllImport("winsock.dll", CallingConvention = CallingConvention.Winapi, EntryPoint = "AfxSocketInit")]
        public static extern bool AfxSocketInit();

        public frmWorkflowSample()
        {
            // Must run before initFolders, because initFolders logs through txtSummary, which
            // InitializeComponent creates.
            InitializeComponent();

            initFolders();

            // The workflow does not start here; it starts on the first tick of timerAutoStart,
            // 2000 ms after it is enabled.
            timerAutoStart.Enabled = true;
        }

        private void frmWorkflowSample_Load(object sender, EventArgs e)
        {

        }
        private void printMessage(string message)
        {
            this.txtSummary.AppendText(message);
        }

        private void btnRun_Click(object sender, EventArgs e)
        {
            RunWorkflow();
        }

        /// <summary>
        /// Deletes every SSF file in Source Files, so a finished run does not process the same
        /// rover data again on the next start.
        /// </summary>
        private void ClearSourceFolder()
        {
            string sSourceFolder = _workingFolder + @"\Source Files";
            pelritoUtils.DeleteFiles(sSourceFolder, "*.SSF");

            // Pauses the UI thread for half a second before timerClose_Tick goes on to close the
            // form.
            Thread.Sleep(500);
        }

        private void initFolders()
        {

            UpdateOutputTextBox("Initialising Folders " + _workingFolder + "\r\n");
            if (!Directory.Exists(_workingFolder))
            {
                Directory.CreateDirectory(_workingFolder);
            }
            string sourceFolder = _workingFolder + @"\Source Files";
            if (!Directory.Exists(sourceFolder))
            {
                Directory.CreateDirectory(sourceFolder);
            }
            string baseFolder = _workingFolder + @"\Base Files";
            if (!Directory.Exists(baseFolder))
            {
                Directory.CreateDirectory(baseFolder);
            }
            // Corrected Files is deleted and recreated on every start, unlike the other folders.
            // RunWorkflow exports every *.cor file found there, so this keeps results from earlier
            // runs out of the export.
            string correctedFolder = _workingFolder + @"\Corrected Files";
            if (Directory.Exists(correctedFolder))
            {
                Directory.Delete(correctedFolder, true);
            }
            Directory.CreateDirectory(correctedFolder);

            string exportFolder = _workingFolder + @"\Exported Files";
            if (!Directory.Exists(exportFolder))
            {
                Directory.CreateDirectory(exportFolder);
            }
        }

        /// <summary>
        /// Resolves the local host (an empty name), opens a TCP socket for the address family of
        /// its first address and closes it at once. An empty address list makes the indexing throw.
        /// </summary>
        private void mySocketInt()
        {
            IPHostEntry ipHostInfo = Dns.GetHostEntry("");
            IPAddress ipAddress = ipHostInfo.AddressList[0];
            Socket sender = new Socket(ipAddress.AddressFamily,
                    SocketType.Stream, ProtocolType.Tcp);
            sender.Close();
        }


        private void RunWorkflow()
        {
            // The second assignment overwrites the first, so standard processing is the method
            // passed to provider selection and correction.
            DiffCorr.tgaCorrectProcessingMethod sProcessing;
            sProcessing = DiffCorr.tgaCorrectProcessingMethod.tgaCorrectHStar;
            sProcessing = DiffCorr.tgaCorrectProcessingMethod.tgaCorrectStandard;
            
            string sSourceFolder = _workingFolder + @"\Source Files";
            // Only files already in Source Files are used; the dialog in SelectSSFFiles is not
            // part of this path.
            string[] roverFiles = Directory.GetFiles(sSourceFolder, "*.SSF");

            mySocketInt();
 
            // An empty source folder is the one early exit here that calls StartCloseDown; the
            // later early returns leave the form open with its message.
            if ((roverFiles == null) || (roverFiles.Length <= 0))
            {
                this.printMessage("No SSF data files were selected.  Ending workflow process.\r\n");
                StartCloseDown("Aborting...");
                return;
            }
            
            // Only the first file name is printed, even when several SSF files are processed
            // together.
            txtSummary.AppendText("Processing SSF " + roverFiles[0] + "\r\n");
            DiffCorr.SessionSegmentSet sessionSegmentSet;
            sessionSegmentSet = CreateSessionSegmentsFromSSFFiles(roverFiles);
            
            bool bMultiBase = false;
            double latitude = 0.0;
            double longitude = 0.0;
            // The position decides which base provider is nearest; when no file has a usable
            // position it is 0, 0.
            GetReferencePosition(roverFiles, out latitude, out longitude);
            
            DiffCorr.BaseProvider baseProvider = null;
            DiffCorr.BaseProviderGroup baseProviderGroup = null;
            // bMultiBase is a local set to false just above, so the single-base branch is the one
            // that runs here and in the two later checks.
            if (!bMultiBase)
            {
                baseProvider = SelectBaseProviderForSingleBaseProcessing(sProcessing, latitude, longitude);
                if (baseProvider == null)
                {
                    this.printMessage("No base provider was selected. Ending workflow process.\r\n");
                    return;
                }
                
                // ContactName & password are only used when base base protocol is s/capture
                string contactName = (string)baseProvider.Properties.GetProperty("ContactName");
                string username = (string)baseProvider.Properties.GetProperty("RestrictedUsername");
                string password = (string)baseProvider.Properties.GetProperty("RestrictedPassword");
                string addressFormat = (string)baseProvider.Properties.GetProperty("AddressFormat");
                baseProvider.Properties.GetProperty("URLGenerationType");
            }
            else
            {
                baseProviderGroup = SelectBaseProviderForMultiBaseProcessing(sProcessing, latitude, longitude);
                if (baseProviderGroup == null)
                {
                    this.printMessage("No base provider group was selected. Ending workflow process.\r\n");
                    return;
                }
                if (baseProviderGroup.Providers.Count == 0)
                {
                    this.printMessage("The base provider group has no base providers. Ending workflow process.\r\n");
                    return;
                }
            }
            
            // The returned Set (single) or ProviderData (multi - collection) will contain Rinex filenames and also
            // references to the local copies of the files that have been downloaded.

            string baseFolder = _workingFolder + @"\Base Files";

            DiffCorr.BaseDataSet baseDataSet = null;
            DiffCorr.MultiBaseProviderData multiBaseProviderData = null;
            if (!bMultiBase)
            {
                // Download failures are not returned as an error here; they show up as log
                // messages that UpdateOutputTextBox scans, setting _bCleanupOnExit.
                baseDataSet = InternetSearchForSingleBaseProcessing(baseProvider, sessionSegmentSet, baseFolder);
            }
            else
            {
                multiBaseProviderData = InternetSearchForMultiBaseProcessing(baseProviderGroup, sessionSegmentSet, baseFolder);
            }

            // Setup Correct Processor, and do the DE
            string correctedFolder = _workingFolder + @"\Corrected Files";

            if (!bMultiBase)
            {
                CorrectForSingleBaseProcessing(baseProvider, sessionSegmentSet, baseDataSet, sProcessing, correctedFolder);
            }
            else
            {
                CorrectForMultiBaseProcessing(baseProviderGroup, sessionSegmentSet, multiBaseProviderData, sProcessing, correctedFolder);
            }

            this.printMessage("-----------------Differential Correction Complete.------------------------\r\n");

            // The flag is checked only after correction has already run. If a download failure
            // message was logged, the export is skipped and the form closes, and timerClose_Tick
            // then deletes the source SSF files.
            if (_bCleanupOnExit)
            {
                this.printMessage("Download RINEX Failed! Cleaning up.\r\n");
                StartCloseDown("Aborting...");
                return;
            }

            string exportedFolder = _workingFolder + @"\Exported Files";

            TrimblePFOExport.Export export = new TrimblePFOExport.Export();

            // Picks up every .cor file in the folder, which initFolders emptied at startup, so
            // only this run's output is exported.
            string[] correctedFiles = Directory.GetFiles(correctedFolder, "*.cor");

            if (!AddCorrectedFilesToExporter(export, correctedFiles))
            {
                this.printMessage("Failed to add corrected files to Exporter. Ending workflow process.\r\n");
                return;
            }

            this.printMessage("Correction Export in progress....\r\n");
            
            // Export completion is reported through ExportProcessingComplete, which starts the
            // close-down; RunWorkflow itself returns once ExportASCII returns.
            ExportCorrectedFilesAsASCIIfiles(export, exportedFolder);

        }

        /// <summary>
        /// Lets the user pick several SSF files; it returns null when the dialog is cancelled.
        /// </summary>
        private string[] SelectSSFFiles()
        {
            txtSummary.Text = "Choose the SSF data files to process\r\n";
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "file (*.ssf)|*.ssf|All files (*.*)|*.*";
            openFileDialog.FilterIndex = 1;
            openFileDialog.RestoreDirectory = true;
            openFileDialog.Multiselect = true;
            openFileDialog.Title = "Choose SSF data files to process";
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                return openFileDialog.FileNames;
            }
            return null;
        }

        /// <summary>
        /// Every rover file is added to the builder before BuildSet runs, so all of them go into
        /// the one segment set that is returned.
        /// </summary>
        private DiffCorr.SessionSegmentSet CreateSessionSegmentsFromSSFFiles(string[] roverFiles)
        {
            DiffCorr.SessionSegmentSetBuilder builder = new DiffCorr.SessionSegmentSetBuilderClass();

            foreach (string roverFile in roverFiles)
            {
                builder.AddSSFFile(roverFile);
            }

            DiffCorr.SessionSegmentSet sessionSegmentSet = new DiffCorr.SessionSegmentSetClass();

            // Set before BuildSet so that the build uses it.
            builder.MaximumGapTime = 7200;

            DiffCorr.tgaBaseCarrierType baseType = default(DiffCorr.tgaBaseCarrierType);
            bool bGPSBase = false, bGPSRover = false;
            // The carrier type and the two GPS flags come back by ref; they are filled in here but
            // not used after this call.
            builder.BuildSet(sessionSegmentSet, ref baseType, ref bGPSBase, ref bGPSRover);

            return sessionSegmentSet;
        }

        /// <summary>
        /// Each GetSSFFileAttributes call overwrites latitude and longitude. The loop stops at the
        /// first file where both are non-zero. If no file qualifies, the values from the last file
        /// are kept: for example lat 0, lon 12.5 stays as is. An empty array gives 0, 0.
        /// </summary>
        private void GetReferencePosition(string[] roverFiles, out double latitude, out double longitude)
        {
            // initialize defaults for the out parameters
            latitude = 0.0;
            longitude = 0.0;

            // variables to receive info from calls to GetSSFFileAttributes
            double startTime = 0.0, endTime = 0.0;
            int timeInterval = 0;
            bool headingAvailable = false;
            int hdop = 0;

            DiffCorr.SessionSegmentSetBuilder builder = new DiffCorr.SessionSegmentSetBuilderClass();

            // Get coordinates for each file, and return from the function
            // as soon as a valid set of coordinates is retrieved.
            foreach (string roverFile in roverFiles)
            {
                builder.GetSSFFileAttributes(roverFile,
                                         ref startTime, ref endTime,
                                         ref latitude, ref longitude,
                                         ref timeInterval, ref headingAvailable, ref hdop);
                if (latitude != 0.0 && longitude != 0.0)
                    return;
            }
        }

        /// <summary>
        /// Returns false at the first segment that is not H* capable; an empty set returns true.
        /// </summary>
        private static bool SessionSegmentSetISHStarCapable(DiffCorr.ISessionSegmentSet sessionSegmentSet)
        {
            // All the session segments in the set must be H* capable
            for (int index = 0; index < sessionSegmentSet.Count; ++index)
            {
                DiffCorr.ISessionSegment2 sessionSegment = (DiffCorr.ISessionSegment2)sessionSegmentSet[index];
                if (!sessionSegment.IsHStarCapable)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Each call creates its own manager and wires its events to the shared output handlers, so
        /// its messages appear in txtSummary.
        /// </summary>
        private DiffCorr.BaseProvider SelectBaseProviderForSingleBaseProcessing(DiffCorr.tgaCorrectProcessingMethod sProcessing, double latitude, double longitude)
        {
            this.printMessage("Selecting the nearest base provider to " + latitude + ", " + longitude + "\r\n");

            DiffCorr.BaseProviderManager baseProviderManager = new DiffCorr.BaseProviderManager();
            baseProviderManager.OnLog += new DiffCorr.LogEventHandler(BaseProviderManager_OnLog);
            baseProviderManager.OnProgress += new DiffCorr.ProgressEventHandler(BaseProviderManager_OnProgress);

            // May return null; RunWorkflow treats that as no provider and stops.
            return baseProviderManager.SelectNearestProvider(sProcessing, latitude, longitude);
        }

        private DiffCorr.BaseProviderGroup SelectBaseProviderForMultiBaseProcessing(DiffCorr.tgaCorrectProcessingMethod sProcessing, double latitude, double longitude)
        {
            this.printMessage("Selecting the nearest base providers to " + latitude + ", " + longitude + "\r\n");

            DiffCorr.BaseProviderManager baseProviderManager = new DiffCorr.BaseProviderManager();
            baseProviderManager.OnLog += new DiffCorr.LogEventHandler(BaseProviderManager_OnLog);
            baseProviderManager.OnProgress += new DiffCorr.ProgressEventHandler(BaseProviderManager_OnProgress);

            // Up to three providers make the group.
            return baseProviderManager.SelectNearestProviderGroup(sProcessing, latitude, longitude, 3);
        }

        /// <summary>
        /// Downloads the base files needed for the segment set into baseFolder and returns the set
        /// describing them.
        /// </summary>
        private DiffCorr.BaseDataSet InternetSearchForSingleBaseProcessing(DiffCorr.BaseProvider baseProvider, DiffCorr.SessionSegmentSet sessionSegmentSet, string baseFolder)
        {
            this.printMessage("Searching for base data from " + baseProvider.Properties.GetProperty("Name") + "\r\n");

            DiffCorr.BaseDataManager baseDataManager = new DiffCorr.BaseDataManager();
            baseDataManager.OnLog += new DiffCorr.LogEventHandler(BaseDataManager_OnLog);
            baseDataManager.OnProgress += new DiffCorr.ProgressEventHandler(BaseDataManager_OnProgress);

            return baseDataManager.DownloadBaseData(baseProvider, sessionSegmentSet, baseFolder);
        }

        /// <summary>
        /// Same as the single-base search, but for all providers in the group, returning one
        /// combined data object.
        /// </summary>
        private DiffCorr.MultiBaseProviderData InternetSearchForMultiBaseProcessing(DiffCorr.BaseProviderGroup baseProviderGroup, DiffCorr.SessionSegmentSet sessionSegmentSet, string baseFolder)
        {
            this.printMessage("Searching for base data from " + baseProviderGroup.Providers.Count + " base providers\r\n");

            DiffCorr.BaseDataManager baseDataManager = new DiffCorr.BaseDataManager();
            baseDataManager.OnLog += new DiffCorr.LogEventHandler(BaseDataManager_OnLog);
            baseDataManager.OnProgress += new DiffCorr.ProgressEventHandler(BaseDataManager_OnProgress);

            return baseDataManager.DownloadBaseData(baseProviderGroup, sessionSegmentSet, baseFolder);
        }

        /// <summary>
        /// Writes the corrected output into correctedFolder, which RunWorkflow later scans for
        /// *.cor files.
        /// </summary>
        private void CorrectForSingleBaseProcessing(DiffCorr.BaseProvider baseProvider, DiffCorr.SessionSegmentSet sessionSegmentSet, DiffCorr.BaseDataSet baseDataSet, DiffCorr.tgaCorrectProcessingMethod sProcessing, string correctedFolder)
        {
            this.printMessage("Correcting " + sessionSegmentSet.Count + " segment(s) against " + baseProvider.Properties.GetProperty("Name") + "\r\n");

            DiffCorr.CorrectProcessor correctProcessor = new DiffCorr.CorrectProcessor();
            correctProcessor.OnLog += new DiffCorr.LogEventHandler(CorrectProcessor_OnLog);
            correctProcessor.OnProgress += new DiffCorr.ProgressEventHandler(CorrectProcessor_OnProgress);

            correctProcessor.Correct(baseProvider, baseDataSet, sessionSegmentSet, sProcessing, correctedFolder);
        }

        private void CorrectForMultiBaseProcessing(DiffCorr.BaseProviderGroup baseProviderGroup, DiffCorr.SessionSegmentSet sessionSegmentSet, DiffCorr.MultiBaseProviderData multiBaseProviderData, DiffCorr.tgaCorrectProcessingMethod sProcessing, string correctedFolder)
        {
            this.printMessage("Correcting " + sessionSegmentSet.Count + " segment(s) against " + baseProviderGroup.Providers.Count + " base providers\r\n");

            DiffCorr.CorrectProcessor correctProcessor = new DiffCorr.CorrectProcessor();
            correctProcessor.OnLog += new DiffCorr.LogEventHandler(CorrectProcessor_OnLog);
            correctProcessor.OnProgress += new DiffCorr.ProgressEventHandler(CorrectProcessor_OnProgress);

            correctProcessor.Correct(baseProviderGroup, multiBaseProviderData, sessionSegmentSet, sProcessing, correctedFolder);
        }

        /// <summary>
        /// The handlers are attached before SetOutputFolder and ExportASCII so that log, progress
        /// and completion events raised during the export are caught.
        /// </summary>
        private void ExportCorrectedFilesAsASCIIfiles(TrimblePFOExport.Export export, string exportedFolder)
        {
            export.Log += new TrimblePFOExport.LogEventHandler(ExportLog);
            export.Progress += new TrimblePFOExport.ProgressEventHandler(ExportProgress);
            export.ProcessingComplete += new TrimblePFOExport.ProcessingCompleteEventHandler(ExportProcessingComplete);

            export.SetOutputFolder(exportedFolder);
            export.ExportASCII();
        }


        /// <summary>
        /// The input folder comes from the first file's directory. An empty array makes filePath[0]
        /// throw, and the catch turns that into false. The loop keeps adding the remaining files
        /// after a failure, but the result stays false.
        /// </summary>
        private bool AddCorrectedFilesToExporter(TrimblePFOExport.Export export,  string[] filePath )
        {
            bool bAdded = false;

            try
            {
                string filePathFolder = Path.GetDirectoryName(filePath[0]);
                export.SetInputFolder(filePathFolder);
                bAdded = true;
                foreach (string tempfilePath in filePath)
                {
                    // Any file that fails to be added makes the whole add fail.
                    bAdded &= export.AddInputFile(tempfilePath);
                }
            }
            catch
            {
                bAdded = false;
            }
            return bAdded;
        }


        /// <summary>
        /// The library log and progress handlers below only format their text into txtSummary; they
        /// leave Cancel as received. The BaseDataManager and export progress lines omit the percent
        /// sign that the others add.
        /// </summary>
        private void BaseProviderManager_OnLog(DiffCorr.tgaCorrectLogDetailLevel DetailLevel, string Description, ref bool Cancel)
        {
 
            UpdateOutputTextBox("\tLog: " + Description + "\r\n");
        }

        private void BaseProviderManager_OnProgress(int ProgressValue, string Operation, ref bool Cancel)
        {
            UpdateOutputTextBox("\tProgress: " + Operation + ", " + ProgressValue + "%\r\n");
        }

        private void BaseDataManager_OnLog(DiffCorr.tgaCorrectLogDetailLevel DetailLevel, string Description, ref bool Cancel)
        {
            
            UpdateOutputTextBox("\tLog: " + Description + "\r\n");
        }

        private void BaseDataManager_OnProgress(int ProgressValue, string Operation, ref bool Cancel)
        {
            UpdateOutputTextBox("\tProgress: " + Operation + ", " + ProgressValue + "\r\n");
        }

        private void CorrectProcessor_OnLog(DiffCorr.tgaCorrectLogDetailLevel DetailLevel, string Description, ref bool Cancel)
        {
            UpdateOutputTextBox("\tLog: " + Description + "\r\n");
        }
            
        private void CorrectProcessor_OnProgress(int ProgressValue, string Operation, ref bool Cancel)
        {
            UpdateOutputTextBox("\tProgress: " + Operation + ", " + ProgressValue + "%\r\n");
        }

        private void ExportLog(short detailLevel, DateTime theTime, string description)
        {
            UpdateOutputTextBox("\tLog: " + description + "\r\n");
        }

        private void ExportProgress(short percent, string operation)
        {
            UpdateOutputTextBox("\tProgress: " + operation + ", " + percent + "\r\n");
        }

        /// <summary>
        /// Results are split on '\n' and each piece is printed indented, followed by the details
        /// file name.
        /// </summary>
        private void ExportProcessingComplete(bool successful, TrimblePFOExport.ExportStatistics statistics, string results, string moreDetailsFileName)
        {
            string[] lines = results.Split('\n');
            UpdateOutputTextBox("\r\n\tProcessing Complete: \r\n");
            foreach (string s in lines)
            {
                UpdateOutputTextBox("\t\t " + s + "\r\n");
            }
            UpdateOutputTextBox("\t\t " + moreDetailsFileName + "\r\n");

            // Setting the flag here makes timerClose_Tick delete the source SSF files after a
            // completed export as well as after a failed download.
            _bCleanupOnExit = true;

            StartCloseDown("Completed - Now Closing down....");
        }

        /// <summary>
        /// UpdateOutputTextBox is called from library events that may fire on other threads. When
        /// InvokeRequired is true it calls itself again through Invoke on the UI thread, where the
        /// else branch appends the text.
        /// </summary>
        delegate void UpdateOutputTextBoxCallback(string text);
        private void UpdateOutputTextBox(string text)
        {
            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.
            if (this.txtSummary.InvokeRequired)
            {
                UpdateOutputTextBoxCallback d = new UpdateOutputTextBoxCallback(UpdateOutputTextBox);
                this.Invoke(d, new object[] { text });
            }
            else
            {
                txtSummary.AppendText(text);
                // These two messages are the signal used to detect a failed base download; a
                // change in their wording would stop _bCleanupOnExit from being set.
                if (text.Contains("Unable to transfer"))
                {
                    _bCleanupOnExit = true;
                }

                if (text.Contains("No data available for selected time"))
                {
                    _bCleanupOnExit = true;
                }
            }
        }

        /// <summary>
        /// Can be called from any thread; like UpdateOutputTextBox, it re-enters itself on the UI
        /// thread before touching controls.
        /// </summary>
        delegate void StartCloseDownCallback(string text);
        private void StartCloseDown(string text)
        {
            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.
            if (this.txtSummary.InvokeRequired)
            {
                StartCloseDownCallback d = new StartCloseDownCallback(StartCloseDown);
                this.Invoke(d, new object[] { text });
            }
            else
            {
                txtSummary.AppendText(text);
                // The form closes when timerClose first ticks, 10000 ms after this, leaving the
                // output readable for that time.
                timerClose.Enabled = true;
            }
        }

        private void timerAutoStart_Tick(object sender, EventArgs e)
        {
            // The timer is turned off before running the workflow so that it does not tick again
            // every 2000 ms and start a second run.
            timerAutoStart.Enabled = false;
            RunWorkflow();
        }

        private void timerClose_Tick(object sender, EventArgs e)
        {
            // Disabled first so that the tick cannot repeat while cleanup runs.
            timerClose.Enabled = false;
            if (_bCleanupOnExit)
            {
                ClearSourceFolder();
            }
            this.Close();
        }
    }
}
