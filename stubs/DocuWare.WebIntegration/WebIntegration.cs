// Stand-in for DocuWare's web integration library: the integration types and the URL of the web
// client page for an integration, with its parameters in the query.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DocuWare.WebIntegration
{
    public enum IntegrationType
    {
        /// <summary>Store view: documents of a basket are stored into a file cabinet.</summary>
        SV,
        /// <summary>Result list: a document shown with its index data.</summary>
        RS,
        PostURLDataProcessor,
        PostURLDataProcessor_Platform,
    }

    public class DWIntegrationInfo
    {
        public DWIntegrationInfo(string webClientUrl, string organization, bool isWindowsAuthentication)
        {
            WebClientUrl = webClientUrl;
            Organization = organization;
            IsWindowsAuthentication = isWindowsAuthentication;
        }

        public string WebClientUrl { get; }
        public string Organization { get; }
        public bool IsWindowsAuthentication { get; }
    }

    public class DWWebUrlLoginParameters
    {
        public string LoginToken { get; set; }
    }

    public class DWIntegrationUrlParameters : DWWebUrlLoginParameters
    {
        public DWIntegrationUrlParameters(IntegrationType type)
        {
            Type = type;
        }

        public IntegrationType Type { get; }
        public string SourceCabinetId { get; set; }
        public Guid StoreDialogGuid { get; set; }
        public Guid FileCabinetGuid { get; set; }
        public Guid ResultListGuid { get; set; }
        public string DocId { get; set; }
    }

    public class DWIntegrationUrl
    {
        public DWIntegrationUrl(DWIntegrationInfo info, DWIntegrationUrlParameters parameters)
        {
            var query = new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("p", parameters.Type.ToString()),
                new KeyValuePair<string, string>("fc", parameters.FileCabinetGuid == Guid.Empty ? null : parameters.FileCabinetGuid.ToString()),
                new KeyValuePair<string, string>("sv", parameters.StoreDialogGuid == Guid.Empty ? null : parameters.StoreDialogGuid.ToString()),
                new KeyValuePair<string, string>("rl", parameters.ResultListGuid == Guid.Empty ? null : parameters.ResultListGuid.ToString()),
                new KeyValuePair<string, string>("src", parameters.SourceCabinetId),
                new KeyValuePair<string, string>("did", parameters.DocId),
                new KeyValuePair<string, string>("lct", parameters.LoginToken),
            };
            string path = info.WebClientUrl.TrimEnd('/') + (info.IsWindowsAuthentication ? "/NTLM" : string.Empty) + "/" + Uri.EscapeDataString(info.Organization ?? string.Empty) + "/Integration";
            Url = path + "?" + string.Join("&", query.Where(q => !string.IsNullOrEmpty(q.Value)).Select(q => q.Key + "=" + Uri.EscapeDataString(q.Value)));
        }

        public string Url { get; }
    }
}
