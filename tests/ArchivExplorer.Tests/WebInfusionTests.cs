/*
 * Checks two things: the integration URLs that WebInfusion builds, and the exit codes of
 * WebInfusion.exe's Main. Main is reached by reflection and given a Base64-encoded command line.
 * Helper lets each test script the page's calls on the open dialog through UiDriver.
 */
using System;
using System.Dynamic;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using DocuWare.WebIntegration;
using Telmevio.WebInfusion;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The web-client dialogs: Telmevio.WebInfusion's URLs and WebInfusion.exe's dialog and exit code.</summary>
    public class WebInfusionTests
    {
        [Fact]
        public void IndexDialogUrlIsTheWebClientsAndCarriesTheLoginTokenOnlyWithoutWindowsAuthentication()
        {
            var web = new WebInfusion { PlatformUrl = "http://dwserver/DocuWare/Platform", DocuwareOrganizationId = "1", DocuwareLoginToken = "token" };
            string url = web.CreateIntegrationUrl(new DWIntegrationUrlParameters(IntegrationType.RS) { DocId = "7" });
            Assert.StartsWith("http://dwserver/DocuWare/Platform/WebClient/", url);
            // The token is in the URL while IsWindowsAuthentication is false. After the flag is
            // set on the same instance, it is left out.
            Assert.Contains("token", url);
            web.IsWindowsAuthentication = true;
            Assert.DoesNotContain("token", web.CreateIntegrationUrl(new DWIntegrationUrlParameters(IntegrationType.RS) { DocId = "7" }));
        }

        /// <summary>Runs WebInfusion.exe's Main with the argument Telmevio.WebInfusion builds; the page's calls are made on the dialog.</summary>
        private static ResultType Helper(Action<StoreViewDialog> page)
        {
            // The integration type goes after -t as its int value. The ids 5 and 7 follow -ids.
            // The string keeps its trailing space.
            string command = "-uhttp://dwserver/DocuWare/Platform/WebClient/1/Integration?p=SV -t" + (int)IntegrationType.SV + " -ids5,7 -ha\"ArchiveXplorer\" ";
            // Main is non-public and static, so it is found with NonPublic and Static binding
            // flags.
            var main = Assembly.Load("WebInfusion").GetType("Telmevio.WebInfusion.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            int code = 0;
            // Main gets the whole command as one UTF-8 Base64 argument. UiDriver runs it and hands
            // the open form to page.
            UiDriver.Drive(() => code = (int)main.Invoke(null, new object[] { new[] { Convert.ToBase64String(Encoding.UTF8.GetBytes(command)) } }),
                form => page((StoreViewDialog)form));
            return (ResultType)code;
        }

        [Fact]
        public void HelperReportsCompletedForAStoredDocumentAndCanceledOtherwise()
        {
            Assert.Equal(ResultType.Completed, Helper(dialog =>
            {
                // The storeResult's sourceDocId of 5 is one of the ids passed in the command.
                dynamic args = new ExpandoObject();
                args.storeResult = new ExpandoObject();
                args.storeResult.sourceDocId = 5;
                args.resultDocumentInfo = new ExpandoObject();
                args.resultDocumentInfo.docId = 42;
                dialog.StoreCompleted(args);
                dialog.Completed();
            }));
            // Completed with no StoreCompleted before it gives Canceled.
            Assert.Equal(ResultType.Canceled, Helper(dialog => dialog.Completed()));
            // Main is invoked directly, with no UiDriver. Input that isn't Base64 makes it return
            // Error.
            Assert.Equal(ResultType.Error, (ResultType)(int)Assembly.Load("WebInfusion").GetType("Telmevio.WebInfusion.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new[] { "not base64" } }));
        }
    }
}
