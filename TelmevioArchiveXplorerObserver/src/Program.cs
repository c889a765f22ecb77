using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Telmevio.ArchiveXplorer.WatchDog;
using Telmevio.Docuware.PlatformServices;

namespace Telmevio.ArchiveXplorer.Observer
{
  /// <summary>
  /// ArchiveXplorerObserver.exe: runs the WatchDog with the general settings of the first profile,
  /// so that files opened for editing are stored back, and shows its notifications in the tray.
  /// </summary>
  static class Program
  {
    [STAThread]
    static void Main()
    {
      bool isNewProcessInstance;

      // The mutex that KeepWatchDogObserverAlive looks for is held for the whole run.
      using (new Mutex(true, "{64FAC2F0-9D63-4b05-95E1-2D378C24AB62}", out isNewProcessInstance))
      {
        if (!isNewProcessInstance || WatchDog.WatchDog.IsObserverRunning())
          return;

        File.WriteAllText(WatchDog.WatchDog.ObserverIdFile, Process.GetCurrentProcess().Id.ToString());
        log4net.Config.XmlConfigurator.Configure(new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArchiveXplorer.dll.config")));

        var profile = LegacySettingsProvider.Configs.GetFirstProfileForGeneralSettings();
        if (profile == null)
          return;

        var observer = WatchDog.WatchDog.Observer;
        observer.FixedBasePath = profile.FixedBasePath;
        observer.UseAlternativeWatcher = profile.UseAlternativeWatcher;
        observer.DmsProxy = new PlatformServicesProxy
                            {
                              DocuwareServer = profile.DocuwareServer,
                              DocuwareServerPort = profile.DocuwarePort,
                              UserName = profile.DocuwareUserName,
                              Password = profile.DocuwarePassword,
                              Organization = profile.DocuwareOrganization
                            };

        using (var icon = new NotifyIcon { Icon = SystemIcons.Application, Text = "ArchiveXplorer", Visible = true })
        {
          // NotificationIcon Info, Question, Warning, Error in the tray's terms.
          var icons = new[] { ToolTipIcon.Info, ToolTipIcon.None, ToolTipIcon.Warning, ToolTipIcon.Error };
          var ui = new Control();
          ui.CreateControl();
          observer.WatcherNotification += (sender, e) => ui.BeginInvoke(new Action(() => icon.ShowBalloonTip(10000, "ArchiveXplorer", e.Value.Message, icons[(int)e.Value.Icon])));

          observer.Start();
          Application.Run();
          observer.Stop();
        }
      }
    }
  }
}
