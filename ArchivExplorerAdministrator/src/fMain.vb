Imports DocuWare.Platform.ServerClient
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32
Imports System.Text
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' Main administration form. It keeps the drive configurations in memory and loads and saves them
''' through the Settings object. It also tests DocuWare connections and starts the helper programs
''' that register, unregister and restart the Explorer extension.
''' </summary>
Public Class fMain
    ''' <summary>
    ''' When True, the version label and the window title get a "beta" suffix at load.
    ''' </summary>
    Private isBeta As Boolean = False
    ''' <summary>
    ''' Public Shared, so one list lives for the whole process and other classes can reach it
    ''' without an instance of this form. RemoveEntry and CopyEntry replace the whole object, so a
    ''' reference kept elsewhere goes stale after those calls.
    ''' </summary>
    Public Shared myConfs As New myConfigs
    ''' <summary>
    ''' Configuration handed to the details dialog: the chosen entry before an edit, and Nothing
    ''' before a new entry or after an import.
    ''' </summary>
    Public Shared CurrentConf As New myConfig
    Private myS As New Settings
    ''' <summary>
    ''' Set by ConnectDW and by the test button; each successful connect replaces the previous
    ''' connection.
    ''' </summary>
    Public Shared serviceCon As ServiceConnection
    Private bButtonPressed As Boolean = False
    ''' <summary>
    ''' Unsaved-change flag. It is set when the dialog for a new or edited entry opens and when a
    ''' central file is copied in. It is cleared after a successful save, registration or import. It
    ''' decides whether closing asks to save and whether saving offers an Explorer restart.
    ''' </summary>
    Private ConfigChanged As Boolean = False
    ''' <summary>
    ''' Set once the user presses Unregister; for the rest of the session it suppresses the "not
    ''' registered" prompt in FormClosing and DoEnd.
    ''' </summary>
    Private bUnreged As Boolean = False
    ''' <summary>
    ''' True while Ctrl is held; _ButtonConfig_Click then copies the selected entry instead of
    ''' editing it.
    ''' </summary>
    Private showCopy As Boolean = False
    ''' <summary>
    ''' UI language code used by every message: 0 means German, 1 means any other language. It
    ''' starts from the UI culture, so "de" gives 0 and "fr" gives 1. New then overrides it with a
    ''' saved LANGUAGE value of "0" or "1".
    ''' </summary>
    Public isoLang As Byte = IIf(My.Application.UICulture.TwoLetterISOLanguageName.ToUpper = "DE", 0, 1)
    ''' <summary>
    ''' Re-entry guard for FormClosing; it is reset when the user cancels so that a later close asks
    ''' again.
    ''' </summary>
    Private _isClosing As Boolean = False

    ''' <summary>
    ''' Typed list over CollectionBase. It keeps insertion order, which SaveToFile uses to number
    ''' the sections, and it allows duplicate names.
    ''' </summary>
    Public Class myConfigs
        Inherits System.Collections.CollectionBase

        Public Sub Add(ByVal _myConfig As myConfig)
            List.Add(_myConfig)
        End Sub

        Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As myConfig
            Get
                ' Throws if index is out of range or if the stored item is not a myConfig.
                Return CType(List.Item(index), myConfig)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Plain data holder for one drive configuration. SaveToFile writes each field under its own
    ''' key, LoadFromFile reads it back, and CopyEntry copies the fields one by one, so a new field
    ''' must be added in all three places.
    ''' </summary>
    Public Class myConfig
        Public Name As String
        Public GUID As String
        Public Tree As String
        Public FileName As String
        Public URL As String
        Public TifAsPdf As Boolean
        Public StoreMask As Boolean
        Public ShowDeleteEmptyCheckbox As Boolean
        Public Selectiv As Boolean
        Public TreeDialog As String
        Public SearchDialog As String
        Public IDialog As String
        Public SDialog As String
        Public Columns As String
        Public ColumnsText As String
        Public ColumnFormats As String
        Public SelectivFrom As String
        Public SelectivField As String
        Public ShowCheckedOut As Boolean
        Public VersionNumber As String
        Public Win7Thumbs As Boolean
        Public firstVersion As String
        Public showEmptyFolders As Boolean
        Public newFolderPerm As Boolean
        Public autoCheckOut As Boolean
        Public bTurboMode As Boolean
        Public ExtensionField As String
        Public AnnotationField As String
        Public defaultClick As String
        Public bHideSystem As Boolean

        Public propCreate As String
        Public propMod As String
        Public propAccess As String
        Public propSize As String
        Public propExt As String
        Public propFolder As String
        Public propPath As String
        Public propRandom As String
        Public UseDocuwareDialogs As Boolean
        Public DocuwareWebbasketName As String
    End Class

    ''' <summary>
    ''' Asks about unsaved changes first: Yes saves, No discards, Cancel keeps the form open. Then,
    ''' if the extension is not registered yet, it offers to register it.
    ''' </summary>
    Private Sub fMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _isClosing Then
            Return
        End If

        _isClosing = True
        Dim res As DialogResult

        If Not bButtonPressed Then
            If ConfigChanged Then
                If isoLang = 1 Then
                    res = MessageBox.Show("Do you want to save your settings?", "Save settings", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Else
                    res = MessageBox.Show("Wollen Sie die Einstellungen Speichern?", "Einstellungen Speichern", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                End If

                If res = DialogResult.Yes Then
                    SaveToFile()
                ElseIf res = DialogResult.Cancel Then
                    ' Cancelling must also clear the guard; otherwise the next close attempt would
                    ' return at once and skip every prompt.
                    e.Cancel = True
                    _isClosing = False
                    Return
                End If
            End If
        End If

        ' Same condition as in DoEnd. The prompt appears only when at least one configuration
        ' exists, the Register button is still enabled because CheckRegistration found no approval
        ' entry, and the user has not unregistered in this session.
        If bUnreged = False And _ButtonReg.Enabled And _Configs.Items.Count > 0 Then
            If isoLang = 1 Then
                res = MessageBox.Show("You have not registered the Extension and the new drive will not show up." & vbCrLf & "Do you want to register it now?", "Save settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Else
                res = MessageBox.Show("Sie haben die ArchivExplorer Erweiterung noch nicht im Explorer registriert." & vbCrLf & "Dadurch wird das neue Laufwerk noch nicht angezeigt." & vbCrLf & "Wollen Sie das Laufwerk jetzt aktivieren?", "Einstellungen Speichern", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            End If

            If res = DialogResult.Yes Then
                doReg()
            End If
        End If
    End Sub

    ''' <summary>
    ''' IntPtr.Size is 8 only in a 64-bit process, so this reports the process and not the OS: a
    ''' 32-bit process on 64-bit Windows gets False.
    ''' </summary>
    Private Function Is64Bit() As Boolean
        If IntPtr.Size = 8 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Licence check that writes its result to the status label. It first accepts a stored key that
    ''' matches mCrypt.QuickEncrypt of a string built from the organisation name in upper case.
    ''' Otherwise it falls back to SecuLib.cLic. It returns True when either path accepts the
    ''' licence.
    ''' </summary>
    Private Function DSL() As Boolean
        Dim sOrga As String = myS.GetSetting("ORGANISATION", "General")
        If sOrga = "" Then
            sOrga = myS.GetSetting("ORGANISATION", "General")
        End If
        ' The key is looked up in the settings first. Only when that is empty is the per-user
        ' registry value read, and if one is found it is copied into the settings so the next call
        ' finds it there.
        Dim sLic As String = myS.GetSetting("LICSTRING", "General")
        If sLic = "" Then
            Try
                Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\ArchivExplorer", False)
                If (Not (regkey Is Nothing)) Then
                    sLic = regkey.GetValue("LicenseKey")
                    If sLic <> "" Then
                        myS.SaveSetting("LICSTRING", sLic, "General")
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Try
            If sLic <> "" Then
                ' Uppercasing the organisation makes the match independent of how the name was
                ' typed, so "Org" and "ORG" compare alike. Any exception in this block falls
                ' through to the SecuLib path instead of failing.
                If sLic = mCrypt.QuickEncrypt("TELMEVIO" + sOrga.ToUpper + "ARCHIVEXPLORER") Then
                    Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\ArchivExplorer\LicenseKey", False)
                    If (Not (regkey Is Nothing)) Then
                        Try
                            regkey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\ArchivExplorer")
                            regkey.SetValue("LicenseKey", sLic, Microsoft.Win32.RegistryValueKind.String)
                        Catch
                        End Try
                    End If
                    _LicStatus.Text = IIf(isoLang = 1, "Licensed to: ", "Lizensiert für Organisation: ") & sOrga
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try

        ' Fallback path: Init must succeed before Status, Check or Register are used. A False from
        ' Init, or any exception, leaves the "problem with the licensing system" text and returns
        ' False.
        Dim myLic As New SecuLib.cLic
        Try


            If myLic.Init(1810, isoLang, False) Then
                _LicStatus.Text = myLic.Status()
                ' A successful Check stores the key under LICSTRING, where the first branch of the
                ' next call reads it.
                If myLic.Check() Then
                    myS.SaveSetting("LICSTRING", myLic.Key(), "General")
                    Return True
                Else
                    ' When Check fails, the result of Register alone decides the return value.
                    If myLic.Register("") Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
            If isoLang = 1 Then
                _LicStatus.Text = "There is a Problem with the licensing system. Please check your installation"
            Else
                _LicStatus.Text = "Es besteht ein Problem mit dem Lizensierungs System. Bitte überprüfen Sie Ihre Installation"
            End If
            Return False
        Catch ex As Exception
            If isoLang = 1 Then
                _LicStatus.Text = "There is a Problem with the licensing system. Please check your installation"
            Else
                _LicStatus.Text = "Es besteht ein Problem mit dem Lizensierungs System. Bitte überprüfen Sie Ihre Installation"
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pressing Ctrl relabels the edit button to Copy and sets showCopy, which _ButtonConfig_Click
    ''' reads to choose between editing and copying.
    ''' </summary>
    Private Sub fMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control Then
            showCopy = True
            If isoLang = 1 Then
                _ButtonConfig.Text = "Copy"
            Else
                _ButtonConfig.Text = "Kopieren"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing Ctrl raises KeyUp with Control no longer set, which restores the Edit label and
    ''' the edit behaviour.
    ''' </summary>
    Private Sub fMain_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If Not e.Control Then
            showCopy = False
            If isoLang = 1 Then
                _ButtonConfig.Text = "Edit"
            Else
                _ButtonConfig.Text = "Bearbeiten"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Startup order: version label, then the file association, then either a one-shot import from
    ''' the command line that ends the process, or the normal DoInit path.
    ''' </summary>
    Private Sub fMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            statVersion.Text = "Version: " & My.Application.Info.Version.ToString
            If isBeta Then
                statVersion.Text &= " beta"
                Me.Text &= " - " & My.Application.Info.Version.ToString & " (beta)"
            End If
        Catch ex As Exception
            MsgBox(ex.Message())
        End Try
        ' Runs on every start, so the association always points at the current path of the
        ' executable.
        AssignFileType()
        Try
            ' A file passed on the command line, as the .aec association does through "%l", is
            ' imported without the normal UI. The process ends after opening Explorer, so the form
            ' is never used in that case.
            If My.Application.CommandLineArgs.Count > 0 Then
                Dim sFile As String = My.Application.CommandLineArgs(0).ToString
                If System.IO.File.Exists(sFile) Then
                    ' Passing bImport False makes importFile restart Explorer and report the file
                    ' as active instead of showing the import message.
                    importFile(sFile, False)
                    ' The restart helper was started without waiting, so this fixed pause of 5000
                    ' ms is the only delay before the new Explorer window is requested.
                    Threading.Thread.Sleep(5000)
                    ' The second class identifier in this path is the same one that
                    ' CheckRegistration looks for in the approved shell extensions list.
                    Dim myRoot = """::{20D04FE0-3AEA-1069-A2D8-08002B30309D}\::{0C83238F-AE09-4467-89C1-5280BDD0A319}"""
                    Try
                        Process.Start("explorer.exe", "/e,/select," & myRoot)
                    Catch
                    End Try
                    End
                End If
            End If
        Catch
        End Try

        ' Cleared before DoInit, so only a central file copied in by CheckCentralConfig marks the
        ' session as changed.
        ConfigChanged = False
        DoInit()
        ' Sets the Register and Unregister buttons, whose state FormClosing and DoEnd read to
        ' decide whether to offer registration.
        CheckRegistration()
    End Sub

    ''' <summary>
    ''' Registers .aec files to open with this program. The extension points to the ArchivExplorer
    ''' class, whose open command passes the file path in quotes. Writing under HKEY_CLASSES_ROOT
    ''' can fail without rights; any failure is ignored and startup continues.
    ''' </summary>
    Private Sub AssignFileType()
        Try
            My.Computer.Registry.ClassesRoot.CreateSubKey(".aec").SetValue("", "ArchivExplorer", RegistryValueKind.String)
            My.Computer.Registry.ClassesRoot.CreateSubKey("ArchivExplorer\shell\open\command").SetValue("", Application.ExecutablePath & " ""%l"" ", RegistryValueKind.String)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The extension counts as registered when the Approved shell extension key holds a non-empty
    ''' value named by its class identifier. A missing key, a missing value or any exception leaves
    ''' Register enabled and Unregister disabled.
    ''' </summary>
    Private Sub CheckRegistration()
        Try
            Dim regkey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", False)
            If (Not (regkey Is Nothing)) Then
                Dim approved As String = regkey.GetValue("{0C83238F-AE09-4467-89C1-5280BDD0A319}", "").ToString
                regkey.Close()
                If approved <> "" Then
                    _ButtonReg.Enabled = False
                    _ButtonUnReg.Enabled = True
                    Return
                End If
            End If
        Catch ex As Exception
        End Try
        _ButtonReg.Enabled = True
        _ButtonUnReg.Enabled = False
    End Sub

    ''' <summary>
    ''' Reads the machine-wide central file path. When one is set, it copies that file over the
    ''' user's local configuration and checks the menu item. An empty value disables and unchecks
    ''' the menu item and copies nothing.
    ''' </summary>
    Private Sub CheckCentralConfig()
        Try
            Dim CentralConfig As String = ""
            Dim regkey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\ArchivExplorer", False)
            If (Not (regkey Is Nothing)) Then
                CentralConfig = regkey.GetValue("CENTRALCONFIGFILE", "").ToString
                regkey.Close()
            End If
            If CentralConfig = "" Then
                ZentraleEinstellungToolStripMenuItem.Enabled = False
            End If

            If CentralConfig <> "" Then
                ZentraleEinstellungToolStripMenuItem.Checked = True
                ' A value not ending in .aec is taken as a folder: "\\srv\cfg" becomes
                ' "\\srv\cfg\archivexplorer.aec" and "C:\cfg\" becomes
                ' "C:\cfg\archivexplorer.aec". Both tests ignore case.
                If Not CentralConfig.EndsWith(".aec", StringComparison.CurrentCultureIgnoreCase) Then
                    If Not CentralConfig.EndsWith("\", StringComparison.CurrentCultureIgnoreCase) Then
                        CentralConfig &= "\archivexplorer.aec"
                    Else
                        CentralConfig &= "archivexplorer.aec"
                    End If
                End If
                If File.Exists(CentralConfig) Then
                    ' Overwrites the local file in the roaming AppData folder. If that folder does
                    ' not exist, the copy throws, and the outer Catch leaves the local file
                    ' unchanged without a message.
                    File.Copy(CentralConfig, System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ArchivExplorer\ArchivExplorer.config", True)
                    ' A copied central file counts as an unsaved change, so closing will ask to
                    ' save.
                    ConfigChanged = True
                Else
                    If isoLang = 1 Then
                        MessageBox.Show("There was no configuration file found under the path stored in the registry:" & vbCrLf & CentralConfig, "Error importing settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        MessageBox.Show("Unter dem in der Registry gespeicherten Pfad zur zentralen Konfigurationsdatei " & vbCrLf & "wurde keine Konfigurationsdatei gefunden:" & vbCrLf & CentralConfig, "Fehler beim Import der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
            Else
                ZentraleEinstellungToolStripMenuItem.Checked = False
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Stores the central path under HKEY_LOCAL_MACHINE, which normally needs administrator rights;
    ''' a failure of this first write is shown to the user. The same value is also written under
    ''' WOW6432Node, and a failure of that second write is ignored.
    ''' </summary>
    Private Sub SetCentralConfig(path As String)
        Try
            Dim RegKeyHKLM As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\ArchivExplorer")
            RegKeyHKLM.SetValue("CENTRALCONFIGFILE", path)
            RegKeyHKLM.Close()
            Try
                Dim RegKeyHKLM32 As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\WOW6432Node\ArchivExplorer")
                RegKeyHKLM32.SetValue("CENTRALCONFIGFILE", path)
                RegKeyHKLM32.Close()
            Catch ex As Exception

            End Try

        Catch ex As Exception
            If isoLang = 1 Then
                MessageBox.Show("Cannot set central configuration file in the registry: " & vbCrLf & ex.Message, "Set central configuration file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Der zentrale Pfad zur Konfigurationsdatei konnte nicht in der Registry gesetzt werden: " & vbCrLf & ex.Message, "Zentralen Konfigurationspfad setzen", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared startup and re-import sequence. CheckCentralConfig runs first, so a central file is
    ''' in place before LoadFromFile reads the settings. LoadFromFile appends to myConfs, so a
    ''' caller that runs this a second time must clear the list first, as importFile does.
    ''' </summary>
    Private Sub DoInit()
        CheckCentralConfig()
        LoadFromFile()
        ' A stored CONFIDENT value that decrypts to something non-empty shows the login dialog
        ' modally before the groups are enabled; an empty setting skips the dialog.
        Dim sBase64 As String = myS.GetSetting("CONFIDENT", "General")
        If sBase64 <> "" Then
            If mCrypt.QuickDecrypt(sBase64) <> "" Then
                Dim login As New fLogin(sBase64)
                login.ShowDialog()
            End If
        End If

        _G1.Enabled = True
        _G2.Enabled = True
        _G3.Enabled = True
    End Sub

    ''' <summary>
    ''' Windows authentication ignores user and password, so their box is disabled while it is
    ''' checked.
    ''' </summary>
    Private Sub _UseWinAuth_CheckedChanged(sender As Object, e As EventArgs) Handles _UseWinAuth.CheckedChanged
        If _UseWinAuth.Checked Then
            _Credentials.Enabled = False
        Else
            _Credentials.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Test button: creates a real connection from the entered values and keeps it in serviceCon.
    ''' User and password are required only without Windows authentication; server and organisation
    ''' are required in both cases.
    ''' </summary>
    Private Sub _ButtonTest_Click(sender As Object, e As EventArgs) Handles _ButtonTest.Click
        If _UseWinAuth.Checked = False Then
            If (_User.TextLength = 0) Or (_Pass.TextLength = 0) Then
                If isoLang = 1 Then
                    MessageBox.Show("Enter your DocuWare username and password or activate the windows authentication", "Connection to DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Geben Sie entweder Benutzer und Passwort ein oder aktivieren Sie die Windows Authentifizierung", "Verbindung mit DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If
                Return
            End If
        End If

        If (_DWServer.TextLength > 0) And (_DWOrg.TextLength > 0) Then
            Try
                ' BuildPlatformUri turns a bare host, or host:port, into the full Platform
                ' address. Any exception from building the address or from connecting lands in the
                ' Catch below and is shown as a message.
                Dim platformUri = BuildPlatformUri(_DWServer.Text)
                If _UseWinAuth.Checked Then
                    ' Uses the credentials of the logged-on Windows user; the organisation field
                    ' is not passed in this branch.
                    serviceCon = ServiceConnection.CreateWithWindowsAuthentication(platformUri, System.Net.CredentialCache.DefaultCredentials)
                Else
                    serviceCon = ServiceConnection.Create(platformUri, _User.Text, _Pass.Text, _DWOrg.Text)
                End If

                If isoLang = 1 Then
                    MessageBox.Show("Connected to DocuWare successfully", "Connection to DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Die Verbindung wurde erfolgreich hergestellt", "Verbindung mit DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                If isoLang = 1 Then
                    MessageBox.Show(ex.Message, "Connection to DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show(ex.Message, "Verbindung mit DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If

            End Try
        Else
            If isoLang = 1 Then
                MessageBox.Show("Please fill out all connection parameters", "Connection DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("Bitte füllen Sie alle Verbindungseinstellungen aus", "Verbindung mit DocuWare", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Connects with the current form values and reports success as a Boolean, showing the error
    ''' text on failure. The status label shows a progress text during the call, and Refresh paints
    ''' it before the blocking connect. Finally restores the old text on both paths.
    ''' </summary>
    Private Function ConnectDW() As Boolean
        Dim previousStatus As String = _LicStatus.Text
        _LicStatus.Text = IIf(isoLang = 1, "Connectng to DocuWare", "Stelle Verbindung zu DocuWare her...")
        Refresh()
        Try
            Dim platformUri = BuildPlatformUri(_DWServer.Text)
            If _UseWinAuth.Checked Then
                serviceCon = ServiceConnection.CreateWithWindowsAuthentication(platformUri, System.Net.CredentialCache.DefaultCredentials)
            Else
                serviceCon = ServiceConnection.Create(platformUri, _User.Text, _Pass.Text, _DWOrg.Text)
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, IIf(isoLang = 1, "Connection to DocuWare", "Verbindung mit DocuWare"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            _LicStatus.Text = previousStatus
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the list without every entry whose name equals sName, so all duplicates of that
    ''' name go. An unknown name leaves the list unchanged. The list box is then refilled from the
    ''' new list.
    ''' </summary>
    Private Sub RemoveEntry(sName As String)
        Dim newList As New myConfigs
        For Each myC As myConfig In myConfs
            If myC.Name <> sName Then
                newList.Add(myC)
            End If
        Next
        ' Clearing the old collection invalidates any enumerator over it, so the next MoveNext
        ' would throw; the edit loop returns right after calling this method for that reason.
        myConfs.Clear()
        myConfs = newList
        LoadConfigs()
    End Sub

    ''' <summary>
    ''' Inserts a field-by-field copy right after each entry named sName and keeps the order of the
    ''' others. The copy's name gets "Copy of " or "Kopie von " in front. Copying "Main" twice gives
    ''' two entries named "Copy of Main", which RemoveEntry and the edit loop then treat as one
    ''' name.
    ''' </summary>
    Private Sub CopyEntry(sName As String)
        Dim newList As New myConfigs
        For Each myC As myConfig In myConfs
            If myC.Name = sName Then
                newList.Add(myC)
                Dim newC As myConfig = New myConfig
                ' The GUID string is copied unchanged, so the original and the copy carry the same
                ' value.
                newC.GUID = myC.GUID
                newC.Tree = myC.Tree
                newC.FileName = myC.FileName
                newC.URL = myC.URL
                newC.TifAsPdf = myC.TifAsPdf
                newC.StoreMask = myC.StoreMask
                newC.ShowDeleteEmptyCheckbox = myC.ShowDeleteEmptyCheckbox
                newC.Selectiv = myC.Selectiv
                newC.TreeDialog = myC.TreeDialog
                newC.SearchDialog = myC.SearchDialog
                newC.IDialog = myC.IDialog
                newC.SDialog = myC.SDialog
                newC.Columns = myC.Columns
                newC.SelectivFrom = myC.SelectivFrom
                newC.SelectivField = myC.SelectivField
                newC.ColumnsText = myC.ColumnsText
                newC.ColumnFormats = myC.ColumnFormats
                newC.ShowCheckedOut = myC.ShowCheckedOut
                newC.VersionNumber = myC.VersionNumber
                newC.Win7Thumbs = myC.Win7Thumbs
                newC.newFolderPerm = myC.newFolderPerm
                newC.showEmptyFolders = myC.showEmptyFolders
                newC.firstVersion = myC.firstVersion
                newC.autoCheckOut = myC.autoCheckOut
                newC.AnnotationField = myC.AnnotationField
                newC.ExtensionField = myC.ExtensionField
                newC.bHideSystem = myC.bHideSystem
                newC.bTurboMode = myC.bTurboMode
                newC.defaultClick = myC.defaultClick
                newC.propAccess = myC.propAccess
                newC.propCreate = myC.propCreate
                newC.propExt = myC.propExt
                newC.propFolder = myC.propFolder
                newC.propMod = myC.propMod
                newC.propSize = myC.propSize
                newC.propPath = myC.propPath
                newC.propRandom = myC.propRandom
                newC.UseDocuwareDialogs = myC.UseDocuwareDialogs
                newC.DocuwareWebbasketName = myC.DocuwareWebbasketName

                If isoLang = 1 Then
                    newC.Name = "Copy of " & myC.Name
                Else
                    newC.Name = "Kopie von " & myC.Name
                End If

                newList.Add(newC)
            Else
                newList.Add(myC)
            End If
        Next
        myConfs.Clear()
        myConfs = newList
        LoadConfigs()
    End Sub

    ''' <summary>
    ''' The list box holds names only; handlers map a selected name back to a myConfig by comparing
    ''' Name.
    ''' </summary>
    Private Sub LoadConfigs()
        _Configs.Items.Clear()
        For Each myC As myConfig In myConfs
            _Configs.Items.Add(myC.Name)
        Next
    End Sub

    Private Sub _ButtonAdd_Click(sender As Object, e As EventArgs) Handles _ButtonAdd.Click
        NewConfig()
    End Sub

    ''' <summary>
    ''' A new entry is only possible with a working connection. CurrentConf set to Nothing is what
    ''' the details dialog gets for a new entry, as opposed to the chosen entry when editing.
    ''' </summary>
    Private Sub NewConfig()
        If ConnectDW() Then
            ConfigChanged = True
            CurrentConf = Nothing
            fDetails.ShowDialog()
            LoadConfigs()
        End If
    End Sub

    ''' <summary>
    ''' Handles both the button and a double click on the list. With Ctrl held it copies the
    ''' selected entry; otherwise it opens the details dialog on that entry.
    ''' </summary>
    Private Sub _ButtonConfig_Click(sender As Object, e As EventArgs) Handles _ButtonConfig.Click, _Configs.DoubleClick
        If _Configs.SelectedItem IsNot Nothing Then
            ConfigChanged = True
            Dim cText As String
            cText = _Configs.SelectedItem.ToString()
            If cText <> "" Then
                ' A copy needs no connection; an edit without one would show another server's cabinets or none.
                If Not ConnectDW() AndAlso Not showCopy Then Return
                If showCopy Then
                    CopyEntry(cText)
                Else
                    For Each myC As myConfig In myConfs
                        If myC.Name = cText Then
                            Try
                                ' The entry is taken out of myConfs before the dialog opens, so
                                ' after the dialog the list holds it only if it is added back
                                ' while the dialog is shown.
                                CurrentConf = myC
                                RemoveEntry(myC.Name)
                                fDetails.ShowDialog()
                                LoadConfigs()
                            Catch ex As Exception

                            End Try
                            ' This Return is needed because RemoveEntry cleared the collection
                            ' this loop is enumerating, and another MoveNext would throw.
                            Return
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes only after Yes in the confirmation; RemoveEntry then removes every entry with the
    ''' selected name.
    ''' </summary>
    Private Sub _ButtonDel_Click(sender As Object, e As EventArgs) Handles _ButtonDel.Click
        If _Configs.SelectedItem IsNot Nothing Then
            Dim cText As String
            cText = _Configs.SelectedItem.ToString()
            If cText <> "" Then
                Dim DeleteQuestion As String
                If isoLang = 1 Then
                    DeleteQuestion = "Do you really want to delete the configuration """ & cText & """ ?"
                Else
                    DeleteQuestion = "Wollen Sie die Konfiguration """ & cText & """ wirklich löschen?"
                End If
                If MessageBox.Show(DeleteQuestion, IIf(isoLang = 1, "Confirm delete", "Löschen bestätigen"), _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    RemoveEntry(cText)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A user who is not an administrator only gets a warning; registration is attempted anyway.
    ''' </summary>
    Private Sub _ButtonReg_Click(sender As Object, e As EventArgs) Handles _ButtonReg.Click
        If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) = False Then
            If isoLang = 1 Then
                MsgBox("Your rights may not be sufficiant to register the extension." & vbCrLf & "If the DocuWare drive does not appear in your Windows Explorer, please try again with a different user account")
            Else
                MsgBox("Sie verfügen möglicherweise nicht über aureichende Benutzerrechte um die Erweiterung im Windows Explorer zu registrieren" & vbCrLf & "Fall das DocuWare Laufwerk nicht erscheint, versuchen Sie es erneut mit einem anderen Benutzer")
            End If
        End If
        doReg()
    End Sub

    ''' <summary>
    ''' Saves the settings, then registers the extension. Both the 32-bit and the 64-bit helper are
    ''' started with -i, each in its own Try, so a missing helper does not stop the other. Then the
    ''' Explorer restart helper runs, a new Explorer window opens at the extension root, and the
    ''' buttons switch to the registered state.
    ''' </summary>
    Private Sub doReg()
        If _Configs.Items.Count = 0 Then
            If isoLang = 1 Then
                MessageBox.Show("There is no configuration available", "ArchivExplorer Registration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("Es ist noch keine Konfiguration vorhanden", "ArchivExplorer Registrieren", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return
        End If
        ' SaveToFile catches and shows its own errors, so a failed save does not stop
        ' registration.
        Try
            SaveToFile()
        Catch ex As Exception

        End Try


        Dim previousStatus As String = _LicStatus.Text
        If isoLang = 1 Then
            _LicStatus.Text = "Restarting Windows Explorer..."
        Else
            _LicStatus.Text = "Starte Windows Explorer neu..."
        End If
        Refresh()
        Try
            Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
            Dim sTarget As String = s_Path & "LogicNP.EZNamespaceExtensions.dll"
            Dim sDll As String = s_Path & "ArchivExplorer.dll"


            Dim regFile As String = ""
            Dim Startstring As String = ""
            '---------- 32bit -----------------
            Try
                regFile = s_Path & "ArchivExplorerReg32.exe"
                Startstring = """" & regFile & """ -i """ & sTarget & """ """ & sDll & """"
                ' Shell with Wait False returns as soon as the process starts, so the two helpers
                ' and the restart helper may run at the same time.
                Shell(Startstring, AppWinStyle.MinimizedFocus, False)
            Catch ex2 As Exception

            End Try
            '----------- 64bit -----------------
            Try
                regFile = s_Path & "ArchivExplorerReg64.exe"
                Startstring = """" & regFile & """ -i """ & sTarget & """ """ & sDll & """"
                Shell(Startstring, AppWinStyle.MinimizedFocus, False)
            Catch ex2 As Exception

            End Try

            '------------- Neustart des Explorers ---------------
            Shell(s_Path & "ArchivExplorerRestart.exe", AppWinStyle.MinimizedFocus, False)
            ' Fixed pause before asking for the new window. If starting the restart helper above
            ' throws, the outer Catch shows the error and the buttons keep their state.
            Threading.Thread.Sleep(5000)

            Dim myRoot = """::{20D04FE0-3AEA-1069-A2D8-08002B30309D}\::{0C83238F-AE09-4467-89C1-5280BDD0A319}"""
            Try
                Process.Start("explorer.exe", "/e,/select," & myRoot)
            Catch
            End Try
            ' Reached only when nothing above threw. Registration also clears the change flag, so
            ' closing will not ask to save again.
            ConfigChanged = False
            _ButtonUnReg.Enabled = True
            _ButtonReg.Enabled = False
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        _LicStatus.Text = previousStatus
    End Sub

    ''' <summary>
    ''' bUnreged is set whatever UnReg reported, which stops the close and exit prompts from
    ''' offering registration again.
    ''' </summary>
    Private Sub _ButtonUnReg_Click(sender As Object, e As EventArgs) Handles _ButtonUnReg.Click
        UnReg()
        bUnreged = True
    End Sub

    ''' <summary>
    ''' Unregisters with -u. In a 64-bit process both helpers run; in a 32-bit process only the
    ''' 32-bit one runs. The restart helper starts right after, with no pause, and the buttons
    ''' switch to the unregistered state.
    ''' </summary>
    Private Sub UnReg()
        Dim previousStatus As String = _LicStatus.Text
        _LicStatus.Text = "Starte Windows Explorer neu..."
        Try
            Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
            Dim sDll As String = s_Path & "ArchivExplorer.dll"
            Dim sTarget As String = s_Path & "LogicNP.EZNamespaceExtensions.dll"

            Dim regFile As String = ""

            If Is64Bit() Then
                regFile = s_Path & "ArchivExplorerReg64.exe"
                ' doReg registers the 32-bit extension on a 64-bit system too.
                Shell("""" & s_Path & "ArchivExplorerReg32.exe"" -u """ & sDll & """ """ & sTarget & """", AppWinStyle.MinimizedFocus, False)
            Else
                regFile = s_Path & "ArchivExplorerReg32.exe"
            End If

            Dim Startstring As String = """" & regFile & """ -u """ & sDll & """ """ & sTarget & """"
            Shell(Startstring, AppWinStyle.MinimizedFocus, False)
            Shell(s_Path & "ArchivExplorerRestart.exe", AppWinStyle.MinimizedFocus, False)
            _ButtonUnReg.Enabled = False
            _ButtonReg.Enabled = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        _LicStatus.Text = previousStatus
    End Sub

    ''' <summary>
    ''' Reads the connection settings and every configuration into myConfs, appending to what is
    ''' already there. An empty stored user means Windows authentication. SETTINGS holds the names
    ''' joined by ";", and each name is looked up in the ConfigurationNames section to find the
    ''' section that holds its values.
    ''' </summary>
    Private Sub LoadFromFile()
        Dim sUser As String = myS.GetSetting("USER", "General")
        Dim sPass As String = myS.GetSetting("PASSWORD", "General")
        If sUser = "" Then
            _UseWinAuth.Checked = True
        Else
            _UseWinAuth.Checked = False
            _User.Text = sUser
            _Pass.Text = mCrypt.QuickDecrypt(sPass)
        End If

        _DWOrg.Text = myS.GetSetting("ORGANISATION", "General")
        _DWServer.Text = myS.GetSetting("SERVER", "General")

        Dim configs As String = myS.GetSetting("SETTINGS", "General")
        ' Empty pieces, such as the middle one in "A;;B", are skipped.
        Dim configArray As String() = Split(configs, ";")
        Dim configName As String = ""
        For Each s As String In configArray
            If s <> "" Then
                Dim config As New myConfig
                config.Name = s
                configName = myS.GetSetting(s, "ConfigurationNames")

                config.TreeDialog = myS.GetSetting("DIALOGID", configName)
                config.SearchDialog = myS.GetSetting("DIALOGIDSEARCH", configName)

                config.FileName = myS.GetSetting("FILENAME", configName)
                config.GUID = myS.GetSetting("GUID", configName)
                ' Booleans are stored as text. A value containing "true" in any case reads as
                ' True, so "True" gives True, while "False" or an empty value gives False.
                config.Selectiv = myS.GetSetting("SELECTIV", configName).ToLower.Contains("true")
                config.StoreMask = myS.GetSetting("SHOWSTOREDIALOG", configName).ToLower.Contains("true")
                config.ShowDeleteEmptyCheckbox = myS.GetSetting("SHOWDELETEEMPTY", configName).ToLower.Contains("true")
                config.TifAsPdf = myS.GetSetting("TIFASPDF", configName).ToLower.Contains("true")

                config.ShowCheckedOut = myS.GetSetting("SHOWCHECKEDOUT", configName).ToLower.Contains("true")

                config.Tree = myS.GetSetting("TREE", configName)

                config.SelectivField = myS.GetSetting("SELECTIVFIELD", configName)
                config.SelectivFrom = myS.GetSetting("SELECTIVFROM", configName)
                config.Columns = myS.GetSetting("COLUMNS", configName)
                config.URL = myS.GetSetting("WEBCLIENTURL", configName)
                config.Win7Thumbs = myS.GetSetting("WIN7THUMBS", configName).ToLower.Contains("true")
                config.showEmptyFolders = myS.GetSetting("SHOWEMPTYFOLDERS", configName).ToLower.Contains("true")

                config.IDialog = myS.GetSetting("DIALOGIDI", configName)
                config.SDialog = myS.GetSetting("DIALOGIDS", configName)

                config.firstVersion = myS.GetSetting("FIRSTVERSION", configName)
                config.VersionNumber = myS.GetSetting("VERSIONNUMBER", configName)

                config.bHideSystem = myS.GetSetting("HIDESYSTEM", configName).ToLower.Contains("true")
                config.ColumnFormats = myS.GetSetting("COLUMNFORMATS", configName)
                config.ColumnsText = myS.GetSetting("COLUMNSTEXT", configName)

                config.autoCheckOut = myS.GetSetting("AUTOCHECKOUT", configName).ToLower.Contains("true")
                config.newFolderPerm = myS.GetSetting("FOLDERSASINDEX", configName).ToLower.Contains("true")

                config.ExtensionField = myS.GetSetting("EXTENSIONFIELD", configName)
                config.AnnotationField = myS.GetSetting("ANNOTATIONFIELD", configName)
                config.bTurboMode = myS.GetSetting("TURBOMODE", configName).ToLower.Contains("true")
                config.defaultClick = myS.GetSetting("DEFAULTCLICK", configName)
                config.propCreate = myS.GetSetting("PROPERTYCREATIONDATE", configName)
                config.propMod = myS.GetSetting("PROPERTYMODIFIEDDATE", configName)
                config.propAccess = myS.GetSetting("PROPERTYACCESSDATE", configName)
                config.propSize = myS.GetSetting("PROPERTYSIZE", configName)
                config.propExt = myS.GetSetting("PROPERTYEXTENSION", configName)
                config.propFolder = myS.GetSetting("PROPERTYFOLDER", configName)
                config.propPath = myS.GetSetting("PROPERTYPATH", configName)
                config.propRandom = myS.GetSetting("RANDOMFIELD", configName)
                config.UseDocuwareDialogs = myS.GetSetting("WEBCLIENTDIALOGS", configName).ToLower.Contains("true")
                config.DocuwareWebbasketName = myS.GetSetting("WEBBASKETNAME", configName)
                myConfs.Add(config)
            End If
        Next
        LoadConfigs()
    End Sub

    ''' <summary>
    ''' Writes the connection settings and every configuration, and returns False after showing the
    ''' error if any write throws. Entries are numbered in list order: for entries "A" and "B",
    ''' ConfigurationNames maps A to Config1 and B to Config2, and SETTINGS becomes "A;B".
    ''' </summary>
    Private Function SaveToFile() As Boolean
        Try
            Dim configs As New StringBuilder()

            Dim mySubKey As String
            If _UseWinAuth.Checked Then
                ' With Windows authentication the user is stored empty, which LoadFromFile reads
                ' back as Windows authentication; the password is stored as the encryption of an
                ' empty string.
                myS.SaveSetting("USER", "", "General")
                myS.SaveSetting("PASSWORD", mCrypt.QuickEncrypt(""), "General")
            Else
                myS.SaveSetting("USER", _User.Text, "General")
                myS.SaveSetting("PASSWORD", mCrypt.QuickEncrypt(_Pass.Text), "General")
            End If
            myS.SaveSetting("CENTRALCONFIG", ZentraleEinstellungToolStripMenuItem.Checked, "General")


            myS.SaveSetting("SERVER", _DWServer.Text, "General")
            myS.SaveSetting("ORGANISATION", _DWOrg.Text, "General")
            ' LANGUAGE follows the menu check, 0 for German and 1 otherwise; New reads it on the
            ' next start.
            myS.SaveSetting("LANGUAGE", IIf(DeutschToolStripMenuItem.Checked, 0, 1), "General")


            Dim myCounter As Integer = 1
            For Each myC As myConfig In myConfs
                mySubKey = "Config" & myCounter
                configs.Append(myC.Name & ";")
                myS.SaveSetting(myC.Name, mySubKey, "ConfigurationNames")
                myS.SaveSetting("GUID", myC.GUID, mySubKey)
                myS.SaveSetting("TREE", myC.Tree, mySubKey)
                myS.SaveSetting("FILENAME", myC.FileName, mySubKey)
                myS.SaveSetting("TIFASPDF", myC.TifAsPdf.ToString, mySubKey)
                myS.SaveSetting("SHOWSTOREDIALOG", myC.StoreMask.ToString, mySubKey)
                myS.SaveSetting("SHOWDELETEEMPTY", myC.ShowDeleteEmptyCheckbox.ToString, mySubKey)

                myS.SaveSetting("DIALOGID", myC.TreeDialog, mySubKey)
                myS.SaveSetting("DIALOGIDSEARCH", myC.SearchDialog, mySubKey)

                myS.SaveSetting("DIALOGIDS", myC.SDialog, mySubKey)
                myS.SaveSetting("DIALOGIDI", myC.IDialog, mySubKey)
                myS.SaveSetting("SELECTIV", myC.Selectiv.ToString, mySubKey)
                myS.SaveSetting("WEBCLIENTURL", myC.URL, mySubKey)
                myS.SaveSetting("COLUMNS", myC.Columns, mySubKey)
                myS.SaveSetting("SELECTIVFIELD", myC.SelectivField, mySubKey)
                myS.SaveSetting("SELECTIVFROM", myC.SelectivFrom, mySubKey)
                ' Some booleans are passed without ToString and rely on implicit conversion. Both
                ' forms store "True" or "False", which the Contains("true") test in LoadFromFile
                ' accepts.
                myS.SaveSetting("WIN7THUMBS", myC.Win7Thumbs, mySubKey)
                myS.SaveSetting("SHOWCHECKEDOUT", myC.ShowCheckedOut, mySubKey)
                myS.SaveSetting("SHOWEMPTYFOLDERS", myC.showEmptyFolders, mySubKey)

                myS.SaveSetting("COLUMNSTEXT", myC.ColumnsText, mySubKey)
                myS.SaveSetting("FOLDERSASINDEX", myC.newFolderPerm, mySubKey)
                myS.SaveSetting("VERSIONNUMBER", myC.VersionNumber, mySubKey)
                myS.SaveSetting("COLUMNFORMATS", myC.ColumnFormats, mySubKey)
                myS.SaveSetting("HIDESYSTEM", myC.bHideSystem, mySubKey)
                myS.SaveSetting("FIRSTVERSION", myC.firstVersion, mySubKey)
                myS.SaveSetting("AUTOCHECKOUT", myC.autoCheckOut, mySubKey)
                myS.SaveSetting("EXTENSIONFIELD", myC.ExtensionField, mySubKey)
                myS.SaveSetting("ANNOTATIONFIELD", myC.AnnotationField, mySubKey)

                myS.SaveSetting("TURBOMODE", myC.bTurboMode, mySubKey)
                myS.SaveSetting("DEFAULTCLICK", myC.defaultClick, mySubKey)
                myS.SaveSetting("PROPERTYCREATIONDATE", myC.propCreate, mySubKey)
                myS.SaveSetting("PROPERTYMODIFIEDDATE", myC.propMod, mySubKey)
                myS.SaveSetting("PROPERTYACCESSDATE", myC.propAccess, mySubKey)
                myS.SaveSetting("PROPERTYSIZE", myC.propSize, mySubKey)
                myS.SaveSetting("PROPERTYEXTENSION", myC.propExt, mySubKey)
                myS.SaveSetting("PROPERTYFOLDER", myC.propFolder, mySubKey)
                myS.SaveSetting("PROPERTYPATH", myC.propPath, mySubKey)
                myS.SaveSetting("RANDOMFIELD", myC.propRandom, mySubKey)
                myS.SaveSetting("WEBCLIENTDIALOGS", myC.UseDocuwareDialogs, mySubKey)
                myS.SaveSetting("WEBBASKETNAME", myC.DocuwareWebbasketName, mySubKey)
                myCounter += 1
            Next
            ' TrimEnd drops the trailing separator; with no entries, SETTINGS becomes "".
            myS.SaveSetting("SETTINGS", configs.ToString().TrimEnd(";".ToCharArray), "General")
            Return True
        Catch ex As Exception
            If isoLang = 1 Then
                MessageBox.Show(ex.Message, "Save configuration", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show(ex.Message, "Konfigurationen speichern", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        End Try
    End Function

    Private Sub _ButtonSave_Click(sender As Object, e As EventArgs) Handles _ButtonSave.Click
        DoSave()
    End Sub

    ''' <summary>
    ''' Saves, and offers an Explorer restart only if something changed since the last save. A
    ''' failed save shows its own message and leaves ConfigChanged set.
    ''' </summary>
    Private Sub DoSave()
        If SaveToFile() Then
            If ConfigChanged Then
                Dim SaveQuestion As String
                If isoLang = 1 Then
                    SaveQuestion = "Do you want to restart the explorer to activate your changes?"
                Else
                    SaveQuestion = "Wollen Sie den Explorer neu starten um die Änderungen zu aktivieren?"
                End If

                If MessageBox.Show(SaveQuestion, IIf(isoLang = 1, "Restart Explorer", "Explorer neu starten"), _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim previousStatus As String = _LicStatus.Text
                    If isoLang = 1 Then
                        _LicStatus.Text = "Restarting windows explorer..."
                    Else
                        _LicStatus.Text = "Starte Windows Explorer neu..."
                    End If
                    Refresh()

                    Try
                        Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
                        Shell(s_Path & "ArchivExplorerRestart.exe", AppWinStyle.MinimizedFocus, False)
                    Catch

                    End Try
                    Try
                        ' Overwrites ICSharpCode.SharpZipLib.dll in the program folder with
                        ' DSZipLib.dll. This happens only on this restart path, and a missing
                        ' source or a locked target is ignored.
                        System.IO.File.Copy(My.Application.Info.DirectoryPath & "\DSZipLib.dll", My.Application.Info.DirectoryPath & "\ICSharpCode.SharpZipLib.dll", True)
                    Catch ex As Exception

                    End Try
                    _LicStatus.Text = previousStatus
                End If
            End If
            If isoLang = 1 Then
                MessageBox.Show("The configuration was saved successfully", "Save configuration", MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
            Else
                MessageBox.Show("Die Konfiguration wurde erfolgreich gespeichert", "Konfigurationen speichern", MessageBoxButtons.OK, _
                                MessageBoxIcon.Information)
            End If
            ' Reached only after a successful save.
            ConfigChanged = False
        End If
    End Sub

    Private Sub _ButtonEnd_Click(sender As Object, e As EventArgs) Handles _ButtonEnd.Click
        DoEnd()
    End Sub
    ''' <summary>
    ''' Exit path for the button and the menu: offers registration, saves, offers an Explorer
    ''' restart when something changed, then ends the process.
    ''' </summary>
    Private Sub DoEnd()
        If bUnreged = False And _ButtonReg.Enabled And _Configs.Items.Count > 0 Then
            Dim res As DialogResult
            If isoLang = 1 Then
                res = MessageBox.Show("You have not registered the Extension and the new drive will not show up." & vbCrLf & "Do you want to register it now?", "Save settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Else
                res = MessageBox.Show("Sie haben die ArchivExplorer Erweiterung noch nicht im Explorer registriert." & vbCrLf & "Dadurch wird das neue Laufwerk noch nicht angezeigt." & vbCrLf & "Wollen Sie das Laufwerk jetzt aktivieren?", "Einstellungen Speichern", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            End If

            If res = DialogResult.Yes Then
                doReg()
            End If
        End If
        ' If the save fails, the error is shown and the application stays open; the End below,
        ' which stops the process at once, only runs inside this branch.
        If SaveToFile() Then
            If ConfigChanged Then

                Dim SaveQuestion As String
                If isoLang = 1 Then
                    SaveQuestion = "Do you want to restart the explorer to activate your changes?"
                Else
                    SaveQuestion = "Wollen Sie den Explorer neu starten um die Änderungen zu aktivieren?"
                End If

                If MessageBox.Show(SaveQuestion, IIf(isoLang = 1, "Restart Explorer", "Explorer neu starten"), _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim previousStatus As String = _LicStatus.Text
                    If isoLang = 1 Then
                        _LicStatus.Text = "Restarting windows explorer..."
                    Else
                        _LicStatus.Text = "Starte Windows Explorer neu..."
                    End If
                    Refresh()

                    Try
                        Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
                        Shell(s_Path & "ArchivExplorerRestart.exe", AppWinStyle.MinimizedFocus, False)
                    Catch

                    End Try
                    _LicStatus.Text = previousStatus
                End If
            End If
            End
        End If
    End Sub

    ''' <summary>
    ''' Opens the SecuLib registration with the same Init arguments as DSL, then runs DSL again to
    ''' refresh the status label. Any exception is ignored.
    ''' </summary>
    Private Sub LizenzverwaltungToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LizenzverwaltungToolStripMenuItem.Click
        Try


            Dim myLic As New SecuLib.cLic
            myLic.Init(1810, isoLang, False)
            myLic.Register("")
            DSL()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub HinzufügenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HinzufügenToolStripMenuItem.Click
        NewConfig()
    End Sub

    Private Sub SpeichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripMenuItem.Click
        DoSave()
    End Sub

    ''' <summary>
    ''' Import through the file dialog; in this mode importFile shows the success message.
    ''' </summary>
    Private Sub ImportierenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportierenToolStripMenuItem.Click
        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            If OpenFileDialog.FileName <> "" Then
                importFile(OpenFileDialog.FileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces the local configuration file with sFile and reloads everything from it. The list
    ''' and CurrentConf are cleared first because LoadFromFile appends. With bImport False, used by
    ''' the command-line path, it restarts Explorer and names the file as active instead of showing
    ''' the import message.
    ''' </summary>
    Private Sub importFile(sFile As String, Optional bImport As Boolean = True)

        Dim sTargetFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ArchivExplorer\ArchivExplorer.config"
        Try
            File.Copy(sFile, sTargetFile, True)
            _Configs.Items.Clear()
            Try
                myConfs.Clear()
                CurrentConf = Nothing
            Catch
            End Try
            ' DoInit runs CheckCentralConfig again, so when a central path is set, that file is
            ' copied over the one just imported before it is loaded.
            DoInit()
            ' Saving right away and then clearing ConfigChanged make the imported state count as
            ' saved.
            SaveToFile()
            ConfigChanged = False
            If bImport Then
                If isoLang = 1 Then
                    MessageBox.Show("The settings were imported successfully", "Configuration import", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Die Einstellungen wurden erfolgreich importiert", "Konfiguration importiert", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                Try
                    Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
                    Shell(s_Path & "ArchivExplorerRestart.exe", AppWinStyle.MinimizedFocus, False)
                Catch

                End Try
                If isoLang = 1 Then
                    ' The file name is the text after the last backslash: "C:\cfg\team.aec" gives
                    ' "team.aec". With no backslash, InStrRev returns 0 and Mid from position 1
                    ' gives the whole string.
                    MessageBox.Show("The settings from file " & Mid(sFile, InStrRev(sFile, "\") + 1) & " are now active.", "ArchivExplorer Configuration", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Die Einstellungen aus der Datei " & Mid(sFile, InStrRev(sFile, "\") + 1) & " sind nun aktiv.", "ArchivExplorer Konfiguration", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, IIf(isoLang = 1, "Error Importing", "Fehler beim Importieren"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub
    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        DoEnd()
    End Sub

    ''' <summary>
    ''' Saves first, so the local file reflects the current list, then copies it to the chosen path.
    ''' If the local file does not exist, nothing happens and no message is shown.
    ''' </summary>
    Private Sub ExportierenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportierenToolStripMenuItem.Click
        SaveToFile()
        Dim sFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ArchivExplorer\ArchivExplorer.config"

        If Not File.Exists(sFile) Then

        Else
            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                If SaveFileDialog.FileName <> "" Then
                    Try
                        File.Copy(sFile, SaveFileDialog.FileName, True)
                        If isoLang = 1 Then
                            MessageBox.Show("The settings were exported successfully", "Configuration export", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            MessageBox.Show("Die Einstellungen wurden erfolgreich exportiert", "Konfiguration exportiert", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                    Catch ex As Exception
                        MessageBox.Show(ex.Message, IIf(isoLang = 1, "Error Exporting", "Fehler beim Exportieren"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub ProtectWithPasswordToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProtectWithPasswordToolStripMenuItem.Click
        fLoginSet.ShowDialog()
    End Sub
    ''' <summary>
    ''' Field initializers, including isoLang from the UI culture, run before this body, so a saved
    ''' LANGUAGE of "0" or "1" overrides the culture guess and any other value keeps it. The local
    ''' myS shadows the field of the same name.
    ''' </summary>
    Sub New()

        Dim myS As New Settings
        Dim sLang As String = myS.GetSetting("LANGUAGE", "General")
        If sLang = "0" Or sLang = "1" Then
            ' The string "0" or "1" converts implicitly to the Byte field.
            isoLang = sLang
        End If
        Dim cult As String = "en-US"
        Select Case isoLang
            Case 0
                cult = "de-DE"
            Case Else
                cult = "en-US"
        End Select
        ' The UI culture is switched before InitializeComponent, so anything the designer code
        ' reads through the current UI culture uses the chosen language.
        My.Application.ChangeUICulture(cult)
        ' This call is required by the designer.
        InitializeComponent()
        ' The menu checks are set after InitializeComponent, because the items do not exist before
        ' it runs.
        If isoLang = 0 Then
            DeutschToolStripMenuItem.Checked = True
        Else
            EnglischToolStripMenuItem.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' The two language items act as a pair: each click sets the other item to the opposite state,
    ''' and isoLang follows the English item. RestartApp then saves LANGUAGE from the German item
    ''' and relaunches.
    ''' </summary>
    Private Sub DeutschToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeutschToolStripMenuItem.Click
        EnglischToolStripMenuItem.Checked = Not DeutschToolStripMenuItem.Checked
        If EnglischToolStripMenuItem.Checked Then
            isoLang = 1
        Else
            isoLang = 0
        End If
        RestartApp()
    End Sub
    Private Sub EnglischToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnglischToolStripMenuItem.Click
        DeutschToolStripMenuItem.Checked = Not EnglischToolStripMenuItem.Checked
        If EnglischToolStripMenuItem.Checked Then
            isoLang = 1
        Else
            isoLang = 0
        End If
        RestartApp()
    End Sub

    ''' <summary>
    ''' Saves, including LANGUAGE, then starts a new instance of this executable and ends the
    ''' current one with End, so New in the new instance applies the language.
    ''' </summary>
    Private Sub RestartApp()
        SaveToFile()
        Dim s_Path As String = My.Application.Info.DirectoryPath & "\"
        If isoLang = 1 Then
            MessageBox.Show("The ArchivExplorer Administration will be restarted now", "GAPI Installation", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Die ArchivExplorer Konfiguration wird nun neu gestartet", "GAPI Installation", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' The executable path is quoted so that a folder with spaces still starts; Shell returns
        ' without waiting for the new instance.
        Shell("""" & Application.ExecutablePath & """", AppWinStyle.NormalFocus)
        End
    End Sub

    ''' <summary>
    ''' Same sequence as the normal export, but through the separate service save dialog.
    ''' </summary>
    Private Sub ExportierenFürIndexingServiceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportierenFürIndexingServiceToolStripMenuItem.Click
        SaveToFile()
        Dim sFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ArchivExplorer\ArchivExplorer.config"

        If Not File.Exists(sFile) Then

        Else
            If SaveFileDialogService.ShowDialog() = DialogResult.OK Then
                If SaveFileDialogService.FileName <> "" Then
                    Try
                        File.Copy(sFile, SaveFileDialogService.FileName, True)
                        If isoLang = 1 Then
                            MessageBox.Show("The settings were exported successfully", "Configuration export", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            MessageBox.Show("Die Einstellungen wurden erfolgreich exportiert", "Konfiguration exportiert", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                    Catch ex As Exception
                        MessageBox.Show(ex.Message, IIf(isoLang = 1, "Error Exporting", "Fehler beim Exportieren"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the current central path as the default in an input box, stores the new path and
    ''' applies it at once, because CheckCentralConfig copies that file over the local
    ''' configuration. A missing registry value gives Nothing, which the input box shows as empty.
    ''' </summary>
    Private Sub SetCentralConfigToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetCentralConfigToolStripMenuItem.Click
        Dim CentralConfig As String = ""
        Dim regkey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\ArchivExplorer", False)
        If (Not (regkey Is Nothing)) Then
            CentralConfig = regkey.GetValue("CENTRALCONFIGFILE")
            regkey.Close()
        End If
        Dim sTitle As String
        Dim sMsg As String
        If isoLang = 1 Then
            sMsg = "Please enter the location of the central configuration file"
            sTitle = "Set central configuration path"
        Else
            sMsg = "Bitte geben Sie den Speicherort der zentralen Konfigurationsdatei ein"
            sTitle = "Zentralen Konfigurationspfad setzen"
        End If

        CentralConfig = InputBox(sMsg, sTitle, CentralConfig)
        ' Cancel gives "", which would erase the central path.
        If CentralConfig = "" Then Return
        SetCentralConfig(CentralConfig)
        CheckCentralConfig()
    End Sub

    ''' <summary>
    ''' Turns what the user typed into the Platform service address. Any path that does not end in
    ''' "/DocuWare/Platform/" (case ignored) is replaced by that path, together with any query and
    ''' fragment. A non-default port is kept.
    ''' </summary>
    Public Function BuildPlatformUri(ByVal uriString As String) As Uri
        Dim parsedUri As Uri
        ' "host:port" parses with the host as scheme and no host; it is read as an http address.
        Dim isnew = (Uri.TryCreate(uriString, UriKind.Absolute, parsedUri) AndAlso parsedUri.Host <> "") OrElse Uri.TryCreate("http://" & uriString, UriKind.Absolute, parsedUri)
        If Not isnew Then
            Dim builder = New UriBuilder("http", uriString)
            builder.Path = "/DocuWare/Platform/"
            Return builder.Uri
        Else
            If Not parsedUri.AbsolutePath.EndsWith("/DocuWare/Platform/", StringComparison.InvariantCultureIgnoreCase) Then
                Dim builder As UriBuilder
                If parsedUri.IsDefaultPort Then
                    builder = New UriBuilder(parsedUri.Scheme, parsedUri.Host)
                Else
                    builder = New UriBuilder(parsedUri.Scheme, parsedUri.Host, parsedUri.Port)
                End If
                builder.Path = "/DocuWare/Platform/"
                Return builder.Uri
            End If

            Return parsedUri
        End If
    End Function
End Class
