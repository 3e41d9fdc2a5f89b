/*
 * Runs the sample's main form through whole runs under xUnit and checks the text left in its
 * summary box and the files left in its working folders. Each test first writes its input: SSF
 * text files of fixes, a provider list that names a near and a far base, and in two tests a rover
 * file in the source folder. RunForm then hosts the form on its own STA thread, waits for it to
 * close, and returns the summary captured as it closes. The constructor and Dispose switch the
 * current folder around each test, because both the form and the provider lookup resolve paths
 * against it.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace WorkflowSample.Tests
{
    // Each test starts frmWorkflowSample as Program.Main does, in a fresh current folder: the form makes
    // its working folders "C:\Workflow Sample\..." there (under Mono each is one folder of that name) and
    // the DiffCorr stand-in reads BaseProviders.txt from it. The form runs itself (auto-start timer) and
    // closes itself 10 s after the workflow ends.
    public class WorkflowTests : IDisposable
    {
        private const string Work = @"C:\Workflow Sample";
        /// <summary>
        /// A field initializer runs before the constructor body, so this holds the folder as it was
        /// before the test switched it, and Dispose puts it back.
        /// </summary>
        private readonly string _sOldFolder = Directory.GetCurrentDirectory();

        public WorkflowTests()
        {
            // The "N" format gives 32 hex digits with no hyphens, so each test gets its own empty
            // folder and no files are left over from another test.
            string sFolder = Path.Combine(Path.GetTempPath(), "wf" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(sFolder);
            Directory.SetCurrentDirectory(sFolder);
        }

        public void Dispose()
        {
            Directory.SetCurrentDirectory(_sOldFolder);
        }

        /// <summary>
        /// Builds one SSF text file: a header line with the data kind, then one fix per time at the
        /// same position, with height 10.0 and HDOP 1.1.
        /// </summary>
        private static string Fixes(string sKind, string sLat, string sLon, params string[] times)
        {
            string s = "SSF TEXT " + sKind + "\n";
            foreach (string t in times)
                s += "2026-12-15T" + t + "Z," + sLat + "," + sLon + ",10.0,1.1\n";
            return s;
        }

        /// <summary>
        /// NEAR sits about 0.014 km from the rover's -41.0001, 174.0001, and FAR sits about 556 km
        /// from it (5 degrees of latitude), so NEAR sorts first. The "Far" folder is never created.
        /// </summary>
        private static void WriteProviders(string sFolder)
        {
            File.WriteAllText("BaseProviders.txt", "Name=NEAR;Latitude=-41.0;Longitude=174.0;Height=10.0;AddressFormat=" + sFolder + "\n" +
                                                   "Name=FAR;Latitude=-36.0;Longitude=174.0;Height=10.0;AddressFormat=Far\n");
        }

        // The form's folder names hold '\'; File.Move takes such a name as Directory.* does.
        private static void WriteRover()
        {
            Directory.CreateDirectory(Work + @"\Source Files");
            string sTemp = Path.GetTempFileName();
            File.WriteAllText(sTemp, Fixes("CODE", "-41.0001", "174.0001", "01:00:00", "01:00:05", "04:00:00"));
            File.Move(sTemp, Work + @"\Source Files/rover.SSF");
        }

        private static string RunForm()
        {
            string sSummary = null;
            Exception error = null;
            Thread thread = new Thread(() =>
            {
                try
                {
                    frmWorkflowSample form = new frmWorkflowSample();
                    // The summary is read in FormClosing, while the form's controls still exist.
                    form.FormClosing += (s, e) => sSummary = form.Controls["txtSummary"].Text;
                    Application.Run(form);
                }
                catch (Exception ex) { error = ex; }
            });
            // Windows Forms expects its UI thread to be single-threaded apartment.
            thread.SetApartmentState(ApartmentState.STA);
            // If the form never closes, a background thread does not keep the test process alive
            // after the Join below times out.
            thread.IsBackground = true;
            thread.Start();
            Assert.True(thread.Join(TimeSpan.FromSeconds(60)), "the form did not close");
            // An exception on the form thread would not reach xUnit, so it is kept in error and
            // checked here.
            Assert.Null(error);
            return sSummary;
        }

        private static int Count(string sFolder, string sWild)
        {
            // A folder that was never made counts as 0 files, so the zero checks pass whether or
            // not the form created it.
            return Directory.Exists(Work + @"\" + sFolder) ? Directory.GetFiles(Work + @"\" + sFolder, sWild).Length : 0;
        }

        [Fact]
        public void RunsWorkflowEndToEnd()
        {
            Directory.CreateDirectory("Near");
            // base1 spans the rover's first run, from 01:00:00 to 01:00:05. base2 is 5 s before
            // the rover's 04:00:00 fix. Both overlap the session span, so both are copied.
            File.WriteAllText("Near/base1.ssf", Fixes("CODE", "-41.0", "174.0", "00:59:50", "01:00:02", "01:00:10"));
            File.WriteAllText("Near/base2.ssf", Fixes("CODE", "-41.0", "174.0", "03:59:55"));
            WriteProviders("Near");
            WriteRover();

            string sSummary = RunForm();

            Assert.Contains("Searching for base data from NEAR", sSummary);
            Assert.Contains("Differential Correction Complete", sSummary);
            Assert.Contains("Processing Complete", sSummary);
            Assert.Contains("Completed - Now Closing down", sSummary);
            Assert.Equal(2, Count("Base Files", "*.ssf"));
            Assert.Equal(2, Count("Corrected Files", "*.cor"));    // a 3 h gap makes two segments
            Assert.Equal(2, Count("Exported Files", "*.txt"));
            Assert.Equal(0, Count("Source Files", "*.SSF"));
        }

        [Fact]
        public void NoSsfFilesEndsAndCloses()
        {
            // No rover file is written, so the form finds no SSF input.
            WriteProviders("Near");

            string sSummary = RunForm();

            Assert.Contains("No SSF data files were selected", sSummary);
            Assert.Contains("Aborting...", sSummary);
            Assert.DoesNotContain("Differential Correction", sSummary);
        }

        [Fact]
        public void MissingBaseDataCleansUpWithoutExport()
        {
            // The "Missing" folder is never created, so the base transfer logs "Unable to transfer
            // ... not found" and copies nothing.
            WriteProviders("Missing");
            WriteRover();

            string sSummary = RunForm();

            Assert.Contains("Unable to transfer", sSummary);
            Assert.Contains("Download RINEX Failed! Cleaning up.", sSummary);
            Assert.DoesNotContain("Correction Export in progress", sSummary);
            Assert.Equal(0, Count("Corrected Files", "*.cor"));
            Assert.Equal(0, Count("Exported Files", "*"));
            Assert.Equal(0, Count("Source Files", "*.SSF"));
        }
    }
}
