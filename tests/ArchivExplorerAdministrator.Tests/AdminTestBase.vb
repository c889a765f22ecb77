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
        For Each f In Directory.GetFiles(demo, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(ServerRoot, "dwserver", f.Substring(demo.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Environment.SetEnvironmentVariable("DW_SERVER_ROOT", ServerRoot)
        If File.Exists(ConfigFile) Then File.Delete(ConfigFile)
        fMain.myConfs = New fMain.myConfigs
        fMain.CurrentConf = New fMain.myConfig
        Directory.SetCurrentDirectory(Path.GetTempPath())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        Directory.Delete(ServerRoot, True)
    End Sub

    ''' <summary>
    ''' Runs the action and answers every message box it shows, in turn with the given answers (then
    ''' OK); hands every other window it opens once to onForm. Returns the texts of the message boxes.
    ''' </summary>
    Protected Shared Function Drive(action As Action, Optional onForm As Action(Of Form) = Nothing, Optional answers As DialogResult() = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim failure As Exception = Nothing
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If Not f.Visible OrElse TypeOf f Is fMain OrElse Not seen.Add(f) Then Continue For
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                           f.DialogResult = If(answers IsNot Nothing AndAlso answers.Length >= texts.Count, answers(texts.Count - 1), DialogResult.OK)
                                       ElseIf onForm IsNot Nothing Then
                                           ' Posted, so that the windows the handler opens are answered in turn.
                                           Dim form = f
                                           f.BeginInvoke(Sub()
                                                             Try
                                                                 onForm(form)
                                                             Catch ex As Exception
                                                                 failure = If(failure, ex)
                                                                 form.Close()
                                                             End Try
                                                         End Sub)
                                       End If
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        If failure IsNot Nothing Then Throw New Exception("in a window: " & failure.Message, failure)
        Return texts
    End Function

    ''' <summary>Shows the main window as the program does: the default instance, with its Load.</summary>
    Protected Shared Function ShowMain() As fMain
        Dim main = Global.ArchivExplorerAdministrator.My.MyProject.Forms.fMain
        main.Show()
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>Writes the connection to the demo server into the settings, as the main window saves it.</summary>
    Protected Shared Function Connected(Optional language As String = "1") As Settings
        Dim s As New Settings
        s.SaveSetting("LANGUAGE", language)
        s.SaveSetting("USER", "admin")
        s.SaveSetting("PASSWORD", mCrypt.QuickEncrypt("admin"))
        s.SaveSetting("SERVER", "dwserver")
        s.SaveSetting("ORGANISATION", "Telmevio")
        Return s
    End Function
End Class
