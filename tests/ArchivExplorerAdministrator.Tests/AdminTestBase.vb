Imports System.Reflection

''' <summary>
''' Each test starts with an empty settings file and a fresh copy of the demo server. The working
''' folder is moved away from the test assembly, because fMain_Load takes an existing file named
''' by the first command-line argument (here the test assembly) as a configuration to import.
''' </summary>
Public MustInherit Class AdminTestBase
    Implements IDisposable

    Protected ReadOnly ConfigFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ArchivExplorer", "ArchivExplorer.config")
    Protected ReadOnly ServerRoot As String = Path.Combine(Path.GetTempPath(), "dw-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Dim demo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo", "dwserver")
        Directory.CreateDirectory(Path.Combine(ServerRoot, "dwserver"))
        For Each f In Directory.GetFiles(demo)
            File.Copy(f, Path.Combine(ServerRoot, "dwserver", Path.GetFileName(f)))
        Next
        Environment.SetEnvironmentVariable("DW_SERVER_ROOT", ServerRoot)
        If File.Exists(ConfigFile) Then File.Delete(ConfigFile)
        Directory.SetCurrentDirectory(Path.GetTempPath())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        Directory.Delete(ServerRoot, True)
    End Sub

    ''' <summary>Runs the action and answers every message box it shows; returns their texts.</summary>
    Protected Shared Function Answer(action As Action, Optional result As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                                           texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                           f.DialogResult = result
                                       End If
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>Shows the main window as the program does: the default instance, with its Load.</summary>
    Protected Shared Function ShowMain() As fMain
        Dim main = Global.ArchivExplorerAdministrator.My.MyProject.Forms.fMain
        main.Show()
        Application.DoEvents()
        Return main
    End Function
End Class
