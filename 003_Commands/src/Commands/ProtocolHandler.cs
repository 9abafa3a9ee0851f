using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Web;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands
{
    class ProtocolHandler
    {
        // Downloads is a known folder that began with Windows Vista
        [DllImport("shell32.dll", EntryPoint = "SHGetKnownFolderPath", CharSet = CharSet.Auto)]
        private static extern int SHGetKnownFolderPath(ref Guid id, int flags, IntPtr token, out IntPtr path);

        private static Guid FolderDownloads = new Guid("374DE290-123F-4565-9164-39C4925E467B");

        static void HandlePackageUri(string[] path, System.Collections.Specialized.NameValueCollection query)
        {
            if (path.Length != 1)
                return;
            if (path[0].ToLower() == "search")
            {
                string term = query.Get("q");
                if (string.IsNullOrWhiteSpace(term))
                    term = query.Get("name");
                if (string.IsNullOrWhiteSpace(term))
                    return;

                // Pass the term as one quoted string argument to the search prompt
                term = new string(term.Where(c => c != '\"' && !char.IsControl(c)).ToArray()).Trim();
                if (string.IsNullOrWhiteSpace(term))
                    return;

                RhinoApp.RunScript($"_-PackageManager _Search \"{term}\"", true);
            }
        }

        static void HandleLicenseUri(string url)
        {
            DeferToIdle(() =>
            {
                var args = new NamedParametersEventArgs();
                args.Set("url", url);
                HostUtils.ExecuteNamedCallback("Rhino.Runtime.LicenseManager.ActivateLicenseFromUrl", args);
            });

            // Deferring to idle will prevent the license manager dialog from blocking the process that raised the protocol URI.
            // This is especially important when raising the protocol URI from a browser, where the browser is waiting for all
            // synchronous scripts to finish.
        }

        static void DeferToIdle(Action action)
        {
            EventHandler handler = null;
            handler = (sender, e) =>
            {
                RhinoApp.Idle -= handler;
                try { action.Invoke(); }
                catch (Exception ex) { HostUtils.ExceptionReport(ex); }
            };
            RhinoApp.Idle += handler;
        }

        static string DownloadFile(string url, System.ComponentModel.AsyncCompletedEventHandler handler, System.Collections.Specialized.NameValueCollection userToken)
        {
            if (string.IsNullOrWhiteSpace(url))
                return null;
            // Any web page can raise the link with any url: download and open the file only when the user agrees
            if (Dialogs.ShowMessage($"Download and open {url}?", "Open File", ShowMessageButton.YesNo, ShowMessageIcon.Question) != ShowMessageResult.Yes)
                return null;
            var rhinoDownloadsPath = GetDownloadsFolder();

            // get the filename from the url, and create the full download path for the file
            var uri = new Uri(url);
            var filename = Path.GetFileName(uri.LocalPath);
            var fullDownloadsDirectory = Path.Combine(rhinoDownloadsPath, "Rhino");
            Directory.CreateDirectory(fullDownloadsDirectory); // ensure the target directory exists
            var downloadPath = Path.Combine(fullDownloadsDirectory, filename);

            var webClient = new WebClient();
            webClient.DownloadProgressChanged += DownloadFileProgressChanged;
            webClient.DownloadFileCompleted += DownloadFileComplete;
            webClient.DownloadFileCompleted += FileProtocolHandler_DownloadComplete;
            StatusBar.ShowProgressMeter(0, 100, filename, true, true);
            userToken["filename"] = downloadPath;
            webClient.DownloadFileAsync(uri, downloadPath, userToken);
            while (webClient.IsBusy)
                RhinoApp.Wait();

            return downloadPath;
        }

        static void DownloadFileComplete(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            StatusBar.HideProgressMeter();
        }

        static void DownloadFileProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            StatusBar.UpdateProgressMeter(e.ProgressPercentage, true);
        }

        public static void HandleProtocolUrl(object sender, NamedParametersEventArgs args)
        {
            // Wait for any current processes like Rhino startup or a previous file opening to complete before
            // handing our file load issue.
            RhinoApp.Wait();

            if (args.TryGetString("url", out string url))
            {
                url = url.Trim(new char[] { '\"' });
                RhinoApp.WriteLine("Handling url: " + url);

                var uri = new Uri(url);
                var path = uri.LocalPath.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
                var query = HttpUtility.ParseQueryString(uri.Query);

                switch (uri.Host.ToLowerInvariant())
                {
                    case "package":
                        HandlePackageUri(path, query);
                        break;
                    case "license":
                        HandleLicenseUri(url);
                        break;
                    case "file":
                        var userToken = new System.Collections.Specialized.NameValueCollection();
                        userToken["noun"] = uri.Host.ToString().ToLower();
                        userToken["verb"] = uri.LocalPath.Trim(new char[] { '/' });
                        DownloadFile(query.Get("url"), FileProtocolHandler_DownloadComplete, userToken);
                        break;
                    default:
                        //Do nothing because we don't know this protocol
                        break;
                }
            }
        }

        static void FileProtocolHandler_DownloadComplete(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            var userToken = e.UserState as System.Collections.Specialized.NameValueCollection;
            UnsafeNativeMethods.RHC_RhOpenFileFromProtocolHandler(userToken.Get("verb"), userToken.Get("filename"));
        }

        /// <summary>
        /// Gets the "Downloads" known folder (a.k.a. FOLDERID_Downloads).
        /// </summary>
        /// <returns>The path of the "Downloads" known folder.</returns>
        public static string GetDownloadsFolder()
        {
            if (Environment.OSVersion.Version.Major < 6) throw new NotSupportedException();
            IntPtr pszPath = IntPtr.Zero;
            try
            {
                SHGetKnownFolderPath(ref FolderDownloads, 0, IntPtr.Zero, out pszPath);
                return Marshal.PtrToStringUni(pszPath);
            }
            finally
            {
                Marshal.FreeCoTaskMem(pszPath);
            }
        }

        static string numberPattern = " ({0})";

        public static string NextAvailableFilename(string path)
        {
            // Short-cut if already available
            if (!File.Exists(path))
                return path;

            // If path has extension then insert the number pattern just before the extension and return next filename
            if (Path.HasExtension(path))
                return GetNextFilename(path.Insert(path.LastIndexOf(Path.GetExtension(path)), numberPattern));

            // Otherwise just append the pattern to the path and return next filename
            return GetNextFilename(path + numberPattern);
        }

        private static string GetNextFilename(string pattern)
        {
            string firstFilename = string.Format(pattern, 1);
            if (firstFilename == pattern)
                throw new ArgumentException("The pattern must include an index place-holder", "pattern");

            if (!File.Exists(firstFilename))
                return firstFilename; // short-circuit if no matches

            int min = 1, max = 2; // min is inclusive, max is exclusive/untested

            while (File.Exists(string.Format(pattern, max)))
            {
                min = max;
                max *= 2;
            }

            while (max != min + 1)
            {
                int pivot = (max + min) / 2;
                if (File.Exists(string.Format(pattern, pivot)))
                    min = pivot;
                else
                    max = pivot;
            }

            return string.Format(pattern, max);
        }
    }
}
