<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fMain))
        Me._G1 = New System.Windows.Forms.GroupBox()
        Me._ButtonTest = New System.Windows.Forms.Button()
        Me._Credentials = New System.Windows.Forms.GroupBox()
        Me._Pass = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me._User = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me._UseWinAuth = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me._DWServer = New System.Windows.Forms.TextBox()
        Me._DWOrg = New System.Windows.Forms.TextBox()
        Me._G2 = New System.Windows.Forms.GroupBox()
        Me._ButtonDel = New System.Windows.Forms.Button()
        Me._ButtonConfig = New System.Windows.Forms.Button()
        Me._ButtonAdd = New System.Windows.Forms.Button()
        Me._Configs = New System.Windows.Forms.ListBox()
        Me._ButtonSave = New System.Windows.Forms.Button()
        Me._ButtonEnd = New System.Windows.Forms.Button()
        Me._G3 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me._ButtonUnReg = New System.Windows.Forms.Button()
        Me._ButtonReg = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.statVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me._LicStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HinzufügenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ImportierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportierenFürIndexingServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZentraleEinstellungToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetCentralConfigToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ProtectWithPasswordToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpeichernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.BeendenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LizenzverwaltungToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpracheToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeutschToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnglischToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.SaveFileDialogService = New System.Windows.Forms.SaveFileDialog()
        Me._G1.SuspendLayout()
        Me._Credentials.SuspendLayout()
        Me._G2.SuspendLayout()
        Me._G3.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_G1
        '
        Me._G1.Controls.Add(Me._ButtonTest)
        Me._G1.Controls.Add(Me._Credentials)
        Me._G1.Controls.Add(Me._UseWinAuth)
        Me._G1.Controls.Add(Me.Label5)
        Me._G1.Controls.Add(Me.Label4)
        Me._G1.Controls.Add(Me._DWServer)
        Me._G1.Controls.Add(Me._DWOrg)
        resources.ApplyResources(Me._G1, "_G1")
        Me._G1.Name = "_G1"
        Me._G1.TabStop = False
        '
        '_ButtonTest
        '
        resources.ApplyResources(Me._ButtonTest, "_ButtonTest")
        Me._ButtonTest.Name = "_ButtonTest"
        Me._ButtonTest.UseVisualStyleBackColor = True
        '
        '_Credentials
        '
        Me._Credentials.Controls.Add(Me._Pass)
        Me._Credentials.Controls.Add(Me.Label2)
        Me._Credentials.Controls.Add(Me._User)
        Me._Credentials.Controls.Add(Me.Label1)
        resources.ApplyResources(Me._Credentials, "_Credentials")
        Me._Credentials.Name = "_Credentials"
        Me._Credentials.TabStop = False
        '
        '_Pass
        '
        resources.ApplyResources(Me._Pass, "_Pass")
        Me._Pass.Name = "_Pass"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        '_User
        '
        resources.ApplyResources(Me._User, "_User")
        Me._User.Name = "_User"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        '_UseWinAuth
        '
        resources.ApplyResources(Me._UseWinAuth, "_UseWinAuth")
        Me._UseWinAuth.Checked = True
        Me._UseWinAuth.CheckState = System.Windows.Forms.CheckState.Checked
        Me._UseWinAuth.Name = "_UseWinAuth"
        Me._UseWinAuth.UseVisualStyleBackColor = True
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        '_DWServer
        '
        resources.ApplyResources(Me._DWServer, "_DWServer")
        Me._DWServer.Name = "_DWServer"
        '
        '_DWOrg
        '
        resources.ApplyResources(Me._DWOrg, "_DWOrg")
        Me._DWOrg.Name = "_DWOrg"
        '
        '_G2
        '
        Me._G2.Controls.Add(Me._ButtonDel)
        Me._G2.Controls.Add(Me._ButtonConfig)
        Me._G2.Controls.Add(Me._ButtonAdd)
        Me._G2.Controls.Add(Me._Configs)
        resources.ApplyResources(Me._G2, "_G2")
        Me._G2.Name = "_G2"
        Me._G2.TabStop = False
        '
        '_ButtonDel
        '
        resources.ApplyResources(Me._ButtonDel, "_ButtonDel")
        Me._ButtonDel.Name = "_ButtonDel"
        Me._ButtonDel.UseVisualStyleBackColor = True
        '
        '_ButtonConfig
        '
        resources.ApplyResources(Me._ButtonConfig, "_ButtonConfig")
        Me._ButtonConfig.Name = "_ButtonConfig"
        Me._ButtonConfig.UseVisualStyleBackColor = True
        '
        '_ButtonAdd
        '
        resources.ApplyResources(Me._ButtonAdd, "_ButtonAdd")
        Me._ButtonAdd.Name = "_ButtonAdd"
        Me._ButtonAdd.UseVisualStyleBackColor = True
        '
        '_Configs
        '
        Me._Configs.FormattingEnabled = True
        resources.ApplyResources(Me._Configs, "_Configs")
        Me._Configs.Name = "_Configs"
        '
        '_ButtonSave
        '
        resources.ApplyResources(Me._ButtonSave, "_ButtonSave")
        Me._ButtonSave.Name = "_ButtonSave"
        Me._ButtonSave.UseVisualStyleBackColor = True
        '
        '_ButtonEnd
        '
        resources.ApplyResources(Me._ButtonEnd, "_ButtonEnd")
        Me._ButtonEnd.Name = "_ButtonEnd"
        Me._ButtonEnd.UseVisualStyleBackColor = True
        '
        '_G3
        '
        Me._G3.Controls.Add(Me.Label7)
        Me._G3.Controls.Add(Me._ButtonUnReg)
        Me._G3.Controls.Add(Me._ButtonReg)
        resources.ApplyResources(Me._G3, "_G3")
        Me._G3.Name = "_G3"
        Me._G3.TabStop = False
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        '_ButtonUnReg
        '
        resources.ApplyResources(Me._ButtonUnReg, "_ButtonUnReg")
        Me._ButtonUnReg.Name = "_ButtonUnReg"
        Me._ButtonUnReg.UseVisualStyleBackColor = True
        '
        '_ButtonReg
        '
        resources.ApplyResources(Me._ButtonReg, "_ButtonReg")
        Me._ButtonReg.Name = "_ButtonReg"
        Me._ButtonReg.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statVersion, Me._LicStatus})
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'statVersion
        '
        Me.statVersion.Name = "statVersion"
        resources.ApplyResources(Me.statVersion, "statVersion")
        '
        '_LicStatus
        '
        Me._LicStatus.Name = "_LicStatus"
        resources.ApplyResources(Me._LicStatus, "_LicStatus")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.UpdatesToolStripMenuItem, Me.SpracheToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HinzufügenToolStripMenuItem, Me.ToolStripSeparator2, Me.ImportierenToolStripMenuItem, Me.ExportierenToolStripMenuItem, Me.ExportierenFürIndexingServiceToolStripMenuItem, Me.ZentraleEinstellungToolStripMenuItem, Me.SetCentralConfigToolStripMenuItem, Me.ToolStripSeparator1, Me.ProtectWithPasswordToolStripMenuItem, Me.SpeichernToolStripMenuItem, Me.ToolStripSeparator3, Me.BeendenToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'HinzufügenToolStripMenuItem
        '
        Me.HinzufügenToolStripMenuItem.Image = My.Resources.Resources.NewDocumentHS
        resources.ApplyResources(Me.HinzufügenToolStripMenuItem, "HinzufügenToolStripMenuItem")
        Me.HinzufügenToolStripMenuItem.Name = "HinzufügenToolStripMenuItem"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'ImportierenToolStripMenuItem
        '
        Me.ImportierenToolStripMenuItem.Image = My.Resources.Resources.openHS
        resources.ApplyResources(Me.ImportierenToolStripMenuItem, "ImportierenToolStripMenuItem")
        Me.ImportierenToolStripMenuItem.Name = "ImportierenToolStripMenuItem"
        '
        'ExportierenToolStripMenuItem
        '
        Me.ExportierenToolStripMenuItem.Image = My.Resources.Resources.MoveToFolderHS
        resources.ApplyResources(Me.ExportierenToolStripMenuItem, "ExportierenToolStripMenuItem")
        Me.ExportierenToolStripMenuItem.Name = "ExportierenToolStripMenuItem"
        '
        'ExportierenFürIndexingServiceToolStripMenuItem
        '
        Me.ExportierenFürIndexingServiceToolStripMenuItem.Image = My.Resources.Resources.MoveToFolderHS
        Me.ExportierenFürIndexingServiceToolStripMenuItem.Name = "ExportierenFürIndexingServiceToolStripMenuItem"
        resources.ApplyResources(Me.ExportierenFürIndexingServiceToolStripMenuItem, "ExportierenFürIndexingServiceToolStripMenuItem")
        '
        'ZentraleEinstellungToolStripMenuItem
        '
        Me.ZentraleEinstellungToolStripMenuItem.Checked = True
        Me.ZentraleEinstellungToolStripMenuItem.CheckOnClick = True
        Me.ZentraleEinstellungToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ZentraleEinstellungToolStripMenuItem.Name = "ZentraleEinstellungToolStripMenuItem"
        resources.ApplyResources(Me.ZentraleEinstellungToolStripMenuItem, "ZentraleEinstellungToolStripMenuItem")
        '
        'SetCentralConfigToolStripMenuItem
        '
        Me.SetCentralConfigToolStripMenuItem.Name = "SetCentralConfigToolStripMenuItem"
        resources.ApplyResources(Me.SetCentralConfigToolStripMenuItem, "SetCentralConfigToolStripMenuItem")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'ProtectWithPasswordToolStripMenuItem
        '
        Me.ProtectWithPasswordToolStripMenuItem.Image = My.Resources.Resources.ProtectFormHS1
        Me.ProtectWithPasswordToolStripMenuItem.Name = "ProtectWithPasswordToolStripMenuItem"
        resources.ApplyResources(Me.ProtectWithPasswordToolStripMenuItem, "ProtectWithPasswordToolStripMenuItem")
        '
        'SpeichernToolStripMenuItem
        '
        Me.SpeichernToolStripMenuItem.Image = My.Resources.Resources.SaveAll
        resources.ApplyResources(Me.SpeichernToolStripMenuItem, "SpeichernToolStripMenuItem")
        Me.SpeichernToolStripMenuItem.Name = "SpeichernToolStripMenuItem"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'BeendenToolStripMenuItem
        '
        Me.BeendenToolStripMenuItem.Name = "BeendenToolStripMenuItem"
        resources.ApplyResources(Me.BeendenToolStripMenuItem, "BeendenToolStripMenuItem")
        '
        'UpdatesToolStripMenuItem
        '
        Me.UpdatesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LizenzverwaltungToolStripMenuItem})
        Me.UpdatesToolStripMenuItem.Name = "UpdatesToolStripMenuItem"
        resources.ApplyResources(Me.UpdatesToolStripMenuItem, "UpdatesToolStripMenuItem")
        '
        'LizenzverwaltungToolStripMenuItem
        '
        Me.LizenzverwaltungToolStripMenuItem.Image = My.Resources.Resources.ProtectFormHS
        Me.LizenzverwaltungToolStripMenuItem.Name = "LizenzverwaltungToolStripMenuItem"
        resources.ApplyResources(Me.LizenzverwaltungToolStripMenuItem, "LizenzverwaltungToolStripMenuItem")
        '
        'SpracheToolStripMenuItem
        '
        Me.SpracheToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeutschToolStripMenuItem, Me.EnglischToolStripMenuItem})
        Me.SpracheToolStripMenuItem.Name = "SpracheToolStripMenuItem"
        resources.ApplyResources(Me.SpracheToolStripMenuItem, "SpracheToolStripMenuItem")
        '
        'DeutschToolStripMenuItem
        '
        Me.DeutschToolStripMenuItem.CheckOnClick = True
        Me.DeutschToolStripMenuItem.Image = My.Resources.Resources.flag_icon_german
        resources.ApplyResources(Me.DeutschToolStripMenuItem, "DeutschToolStripMenuItem")
        Me.DeutschToolStripMenuItem.Name = "DeutschToolStripMenuItem"
        '
        'EnglischToolStripMenuItem
        '
        Me.EnglischToolStripMenuItem.CheckOnClick = True
        Me.EnglischToolStripMenuItem.Image = My.Resources.Resources.flag_icon_english
        resources.ApplyResources(Me.EnglischToolStripMenuItem, "EnglischToolStripMenuItem")
        Me.EnglischToolStripMenuItem.Name = "EnglischToolStripMenuItem"
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.FileName = "archivexplorer.aec"
        resources.ApplyResources(Me.SaveFileDialog, "SaveFileDialog")
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "archivexplorer.aec"
        resources.ApplyResources(Me.OpenFileDialog, "OpenFileDialog")
        '
        'FolderBrowserDialog
        '
        Me.FolderBrowserDialog.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'SaveFileDialogService
        '
        Me.SaveFileDialogService.FileName = "ArchivExplorer.config"
        resources.ApplyResources(Me.SaveFileDialogService, "SaveFileDialogService")
        '
        '$this
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me._G3)
        Me.Controls.Add(Me._ButtonEnd)
        Me.Controls.Add(Me._ButtonSave)
        Me.Controls.Add(Me._G1)
        Me.Controls.Add(Me._G2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "fMain"
        Me._G1.ResumeLayout(False)
        Me._G1.PerformLayout()
        Me._Credentials.ResumeLayout(False)
        Me._Credentials.PerformLayout()
        Me._G2.ResumeLayout(False)
        Me._G3.ResumeLayout(False)
        Me._G3.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _G1 As GroupBox
    Friend WithEvents _DWServer As TextBox
    Friend WithEvents _DWOrg As TextBox
    Friend WithEvents _Credentials As GroupBox
    Friend WithEvents _Pass As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents _User As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents _UseWinAuth As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents _ButtonTest As Button
    Friend WithEvents _G2 As GroupBox
    Friend WithEvents _ButtonConfig As Button
    Friend WithEvents _ButtonAdd As Button
    Friend WithEvents _Configs As ListBox
    Friend WithEvents _ButtonDel As Button
    Friend WithEvents _ButtonSave As Button
    Friend WithEvents _ButtonEnd As Button
    Friend WithEvents _G3 As GroupBox
    Friend WithEvents _ButtonReg As Button
    Friend WithEvents _ButtonUnReg As Button
    Friend WithEvents Label7 As Label
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents _LicStatus As ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents HinzufügenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ImportierenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExportierenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents SpeichernToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents BeendenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UpdatesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LizenzverwaltungToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveFileDialog As SaveFileDialog
    Friend WithEvents OpenFileDialog As OpenFileDialog
    Friend WithEvents statVersion As ToolStripStatusLabel
    Friend WithEvents ZentraleEinstellungToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FolderBrowserDialog As FolderBrowserDialog
    Friend WithEvents ProtectWithPasswordToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SpracheToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeutschToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EnglischToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExportierenFürIndexingServiceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveFileDialogService As SaveFileDialog
    Friend WithEvents SetCentralConfigToolStripMenuItem As ToolStripMenuItem
End Class
