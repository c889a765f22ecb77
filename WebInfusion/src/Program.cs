using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DocuWare.WebIntegration;

namespace Telmevio.WebInfusion
{
    /// <summary>WebInfusion.exe: shows the web-client dialog that Telmevio.WebInfusion asks for and returns its result as the exit code.</summary>
    static class Program
    {
        /// <summary>The one argument is the Base64 of "-u&lt;url&gt; -t&lt;integration type&gt; -ids&lt;ids&gt; [-ha"&lt;host application&gt;"]".</summary>
        [STAThread]
        static int Main(string[] args)
        {
            try
            {
                string command = Encoding.UTF8.GetString(Convert.FromBase64String(args[0]));
                Func<string, string> option = name => Regex.Match(command, @"(?:^| )-" + name + @"(""[^""]*""|\S*)").Groups[1].Value.Trim('"');
                var dialog = new StoreViewDialog((IntegrationType)int.Parse(option("t")), option("ids"));
                return (int)dialog.Show(option("u"));
            }
            catch (Exception)
            {
                return (int)ResultType.Error;
            }
        }
    }
}
