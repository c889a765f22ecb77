using Telmevio.Common;
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DocuWare.WebIntegration;

namespace Telmevio.WebInfusion
{
    public class WebInfusion
    {
        /// <summary>
        /// Name of host application used when calling an extension. Only to be used for extensions.
        /// </summary>
        public string HostApplicationName { get; set; }
        public string PlatformUrl { get; set; }
        public string DocuwareOrganizationId { get; set; }
        public bool IsWindowsAuthentication { get; set; }
        public string DocuwareLoginToken { get; set; }

        /// <summary>
        /// Open the "Store in document" dialog within a web browser for a group of documents
        /// </summary>
        /// <param name="documentIds">List of document ids to store.</param>
        /// <param name="sourceCabinetId">The cabinet key/guid that the documents are located in. Lower case with dashes.</param>
        /// <param name="targetCabinetGuid">GUID of the file cabinet where the documents will be stored.</param>
        /// <param name="storeDialogGuid">GUID of the store dialog to display.</param>
        /// <returns>Result type indicating what the caller of the method should do.</returns>
        public ResultType ShowStoreViewDialog(
            List<int> documentIds,
            string sourceCabinetId,
            Guid targetCabinetGuid,
            Guid storeDialogGuid)
        {
            DWIntegrationUrlParameters parameters = new DWIntegrationUrlParameters(IntegrationType.SV)
            {
                SourceCabinetId = sourceCabinetId,
                StoreDialogGuid = storeDialogGuid,
                FileCabinetGuid = targetCabinetGuid
            };

            string url = CreateIntegrationUrl(parameters);

            var processParams = CreateWebInfusionArguments(IntegrationType.SV, url, documentIds, HostApplicationName);
            using (Process helperProcess = Process.Start(GetExecutablePath(), processParams))
            {
                // Blocks the caller until the helper program exits; the exit code carries the dialog
                // outcome.
                helperProcess.WaitForExit(int.MaxValue);
                // The exit code is cast directly, so a value outside ResultType yields an unnamed enum
                // value rather than an error.
                return (ResultType)helperProcess.ExitCode;
            }
        }

        /// <summary>
        /// Open the "Index" dialog within a web browser for a document
        /// </summary>
        /// <param name="documentId">Document to display.</param>
        /// <param name="filecabinetGuid">GUID of the file cabinet where the documents is located.</param>
        /// <param name="resultlistGuid">GUID of the result list where the documents is located.</param>
        /// <returns>Result type indicating what the caller of the method should do.</returns>
        public ResultType ShowIndexDialog(
            int documentId,
            Guid filecabinetGuid,
            Guid resultlistGuid)
        {
            DWIntegrationUrlParameters parameters = new DWIntegrationUrlParameters(IntegrationType.RS)
            {
                ResultListGuid = resultlistGuid,
                FileCabinetGuid = filecabinetGuid,
                DocId = documentId.ToString()
            };

            string url = CreateIntegrationUrl(parameters);

            // The single id goes through the list overload, so the helper always receives an -ids
            // list.
            var processParams = CreateWebInfusionArguments(IntegrationType.RS, url, documentId, HostApplicationName);
            using (Process helperProcess = Process.Start(GetExecutablePath(), processParams))
            {
                helperProcess.WaitForExit(int.MaxValue);
                return (ResultType)helperProcess.ExitCode;
            }
        }

        public string CreateIntegrationUrl(DWIntegrationUrlParameters parameters)
        {
            // PlatformUrl is expected without a trailing slash, otherwise the path contains a
            // double slash.
            string webClientUrl = PlatformUrl + "/WebClient";


            var integrationInfo = new DWIntegrationInfo(webClientUrl, DocuwareOrganizationId, IsWindowsAuthentication);

            // The login token is set only without Windows authentication; with Windows
            // authentication the link carries no token.
            if (!IsWindowsAuthentication)
            {
                ((DWWebUrlLoginParameters)parameters).LoginToken = DocuwareLoginToken;
            }

            var integrationUrl = new DWIntegrationUrl(integrationInfo, parameters);

            return integrationUrl.Url;
        }

        private string GetExecutablePath()
        {
            // CodeBase is resolved to a local path so the helper is looked up next to this
            // assembly, whatever the working directory.
            string currentDir = Path.GetDirectoryName(new Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath);

            return Path.Combine(currentDir, "WebInfusion.exe");
        }

        private string CreateWebInfusionArguments(IntegrationType integrationType, string url, int docid, string appname = null)
        {
            return CreateWebInfusionArguments(integrationType, url, new List<int>() { docid }, appname);
        }

        private string CreateWebInfusionArguments(IntegrationType integrationType, string url, List<int> docids, string appname = null)
        {
            string webInfusionCommand = string.Format("-u{0} -t{1} ", url, (Int32)integrationType);
            // Joins ids with commas, e.g. 5, 7, 9 becomes "-ids5,7,9"; the leading comma left by
            // Aggregate is trimmed. An empty list gives "-ids".
            webInfusionCommand += string.Format("-ids{0} ", docids.Aggregate(string.Empty, (w, n) => w + "," + n).TrimStart(','));

            // needed to run DocuWare extensions
            if (!string.IsNullOrWhiteSpace(appname)) webInfusionCommand += string.Format(@"-ha""{0}"" ", appname);

            // The whole command line is Base64 encoded, so the URL and its characters pass to the
            // helper as a single argument.
            return webInfusionCommand.ToBase64();
        }
    }
}
