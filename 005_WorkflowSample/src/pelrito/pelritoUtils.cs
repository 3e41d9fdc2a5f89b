/*
 * Static helpers that delete one file or all files in a folder matching a wildcard, reporting
 * success by whether the files are gone afterwards rather than by exceptions.
 */
using System.IO;

namespace pelrito
{
    public class pelritoUtils
    {

        public static bool DeleteFile(string sTarget)
        {
            if (!File.Exists(sTarget))
                return true;

            // Exceptions are swallowed; the following existence check alone decides the result.
            try { File.Delete(sTarget); }
            catch { }

            if (File.Exists(sTarget))
                return false;

            return true;
        }

        /// <summary>
        /// A missing folder counts as success; one failed delete sets the result to false but the
        /// rest are still tried.
        /// </summary>
        public static bool DeleteFiles(string sFolder, string sWild)
        {
            bool bok = true;

            if (!Directory.Exists(sFolder))
                return true;

            string[] roverFiles = Directory.GetFiles(sFolder, sWild);

            foreach (string s in roverFiles)
            {
                if (!pelrito.pelritoUtils.DeleteFile(s))
                    bok = false;
            }
            return bok;
        }


    }

}
