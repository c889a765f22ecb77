<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fDetails
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fDetails))
        Me._TreeText = New System.Windows.Forms.TextBox()
        Me._ArchivFieldsDB = New System.Windows.Forms.ListBox()
        Me._TreeViewDB = New System.Windows.Forms.ListBox()
        Me._Archiv = New System.Windows.Forms.ComboBox()
        Me._ArchivGUID = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me._PanelArchiv = New System.Windows.Forms.Panel()
        Me._SearchDialogGUID = New System.Windows.Forms.ComboBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me._SearchDialogs = New System.Windows.Forms.ComboBox()
        Me._hideSystem = New System.Windows.Forms.CheckBox()
        Me._BranchSelText = New System.Windows.Forms.TextBox()
        Me._defaultClick = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me._ShowEmptyFolders = New System.Windows.Forms.CheckBox()
        Me._BranchSel = New System.Windows.Forms.ComboBox()
        Me._Win7Thumbs = New System.Windows.Forms.CheckBox()
        Me._ShowCheckedOut = New System.Windows.Forms.CheckBox()
        Me._ButtonRemoveCol = New System.Windows.Forms.Button()
        Me._ButtonAddCol = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me._ColumnView = New System.Windows.Forms.ListBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me._IDialogs = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me._SDialogs = New System.Windows.Forms.ComboBox()
        Me._Selectiv = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me._Dialogs = New System.Windows.Forms.ComboBox()
        Me._DialogGUID = New System.Windows.Forms.ComboBox()
        Me._TestURL = New System.Windows.Forms.Button()
        Me._URLBuilder = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me._URL = New System.Windows.Forms.TextBox()
        Me._ShowDeleteEmptyCheckbox = New System.Windows.Forms.CheckBox()
        Me._ShowStoreMask = New System.Windows.Forms.CheckBox()
        Me._ShowTifAsPDF = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me._ButtonFileName = New System.Windows.Forms.Button()
        Me._FileName = New System.Windows.Forms.TextBox()
        Me._ButtonRemove = New System.Windows.Forms.Button()
        Me._ArchivFields = New System.Windows.Forms.ListBox()
        Me._Treeview = New System.Windows.Forms.ListBox()
        Me._ButtonAdd = New System.Windows.Forms.Button()
        Me._AutoCheckout = New System.Windows.Forms.CheckBox()
        Me._NewFolderPerm = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me._firstVersion = New System.Windows.Forms.TextBox()
        Me._VersionNumber = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me._ButtonCancel = New System.Windows.Forms.Button()
        Me._ButtonSave = New System.Windows.Forms.Button()
        Me._FileNameDB = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me._Name = New System.Windows.Forms.TextBox()
        Me._GUID = New System.Windows.Forms.TextBox()
        Me._ButtonSelect = New System.Windows.Forms.Button()
        Me._IDialogGUID = New System.Windows.Forms.ComboBox()
        Me._SDialogGUID = New System.Windows.Forms.ComboBox()
        Me._ColumnViewDB = New System.Windows.Forms.ListBox()
        Me._ColumnText = New System.Windows.Forms.TextBox()
        Me._ArchivFieldsDBType = New System.Windows.Forms.ListBox()
        Me._ColumnViewDBType = New System.Windows.Forms.ListBox()
        Me._TreeViewDBType = New System.Windows.Forms.ListBox()
        Me._FileNameDBType = New System.Windows.Forms.TextBox()
        Me._ColumnType = New System.Windows.Forms.TextBox()
        Me._ColumnTypeText = New System.Windows.Forms.TextBox()
        Me._VersionNumberDB = New System.Windows.Forms.ComboBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me._PanelPerformance = New System.Windows.Forms.Panel()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me._PanelPerformanceSetting = New System.Windows.Forms.Panel()
        Me._perfAnnoCbx = New System.Windows.Forms.ComboBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me._perfAnnoText = New System.Windows.Forms.TextBox()
        Me._perfExtDBcbx = New System.Windows.Forms.ComboBox()
        Me._perfExtText = New System.Windows.Forms.TextBox()
        Me._perfExtCbx = New System.Windows.Forms.ComboBox()
        Me._perfAnnoDBcbx = New System.Windows.Forms.ComboBox()
        Me._PanelUpdate = New System.Windows.Forms.Panel()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me._progLabel = New System.Windows.Forms.Label()
        Me._btnSet = New System.Windows.Forms.Button()
        Me._enableTurbo = New System.Windows.Forms.CheckBox()
        Me._PanelFileProps = New System.Windows.Forms.TabPage()
        Me._MiscPropGroup = New System.Windows.Forms.GroupBox()
        Me._propRandomDB = New System.Windows.Forms.ComboBox()
        Me._propRandom = New System.Windows.Forms.ComboBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me._FilePropsGroup = New System.Windows.Forms.GroupBox()
        Me._PropFolderDB = New System.Windows.Forms.ComboBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me._PropFolder = New System.Windows.Forms.ComboBox()
        Me._PropCreateDB = New System.Windows.Forms.ComboBox()
        Me._PropModDB = New System.Windows.Forms.ComboBox()
        Me._PropPathDB = New System.Windows.Forms.ComboBox()
        Me._PropAccessDB = New System.Windows.Forms.ComboBox()
        Me._PropSizeDB = New System.Windows.Forms.ComboBox()
        Me._PropTypeDB = New System.Windows.Forms.ComboBox()
        Me._PropCreate = New System.Windows.Forms.ComboBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me._PropMod = New System.Windows.Forms.ComboBox()
        Me._PropPath = New System.Windows.Forms.ComboBox()
        Me._PropAccess = New System.Windows.Forms.ComboBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me._PropSize = New System.Windows.Forms.ComboBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me._PropType = New System.Windows.Forms.ComboBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me._PanelDocuwareDialogs = New System.Windows.Forms.TabPage()
        Me._UseDocuwareDialogs = New System.Windows.Forms.CheckBox()
        Me._DocuwareWebbasketName = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me._PanelArchiv.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me._PanelPerformance.SuspendLayout()
        Me._PanelPerformanceSetting.SuspendLayout()
        Me._PanelUpdate.SuspendLayout()
        Me._PanelFileProps.SuspendLayout()
        Me._MiscPropGroup.SuspendLayout()
        Me._FilePropsGroup.SuspendLayout()
        Me._PanelDocuwareDialogs.SuspendLayout()
        Me.SuspendLayout()
        '
        '_TreeText
        '
        resources.ApplyResources(Me._TreeText, "_TreeText")
        Me._TreeText.Name = "_TreeText"
        Me._TreeText.TabStop = False
        '
        '_ArchivFieldsDB
        '
        Me._ArchivFieldsDB.FormattingEnabled = True
        resources.ApplyResources(Me._ArchivFieldsDB, "_ArchivFieldsDB")
        Me._ArchivFieldsDB.Name = "_ArchivFieldsDB"
        Me._ArchivFieldsDB.TabStop = False
        '
        '_TreeViewDB
        '
        Me._TreeViewDB.FormattingEnabled = True
        resources.ApplyResources(Me._TreeViewDB, "_TreeViewDB")
        Me._TreeViewDB.Name = "_TreeViewDB"
        Me._TreeViewDB.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me._TreeViewDB.TabStop = False
        '
        '_Archiv
        '
        Me._Archiv.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._Archiv.FormattingEnabled = True
        resources.ApplyResources(Me._Archiv, "_Archiv")
        Me._Archiv.Name = "_Archiv"
        '
        '_ArchivGUID
        '
        Me._ArchivGUID.FormattingEnabled = True
        resources.ApplyResources(Me._ArchivGUID, "_ArchivGUID")
        Me._ArchivGUID.Name = "_ArchivGUID"
        Me._ArchivGUID.TabStop = False
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        '_PanelArchiv
        '
        Me._PanelArchiv.Controls.Add(Me._SearchDialogGUID)
        Me._PanelArchiv.Controls.Add(Me.Label25)
        Me._PanelArchiv.Controls.Add(Me._SearchDialogs)
        Me._PanelArchiv.Controls.Add(Me._hideSystem)
        Me._PanelArchiv.Controls.Add(Me._BranchSelText)
        Me._PanelArchiv.Controls.Add(Me._defaultClick)
        Me._PanelArchiv.Controls.Add(Me.Label17)
        Me._PanelArchiv.Controls.Add(Me._ShowEmptyFolders)
        Me._PanelArchiv.Controls.Add(Me._BranchSel)
        Me._PanelArchiv.Controls.Add(Me._Win7Thumbs)
        Me._PanelArchiv.Controls.Add(Me._ShowCheckedOut)
        Me._PanelArchiv.Controls.Add(Me._ButtonRemoveCol)
        Me._PanelArchiv.Controls.Add(Me._ButtonAddCol)
        Me._PanelArchiv.Controls.Add(Me.Label10)
        Me._PanelArchiv.Controls.Add(Me._ColumnView)
        Me._PanelArchiv.Controls.Add(Me.Label9)
        Me._PanelArchiv.Controls.Add(Me._IDialogs)
        Me._PanelArchiv.Controls.Add(Me.Label8)
        Me._PanelArchiv.Controls.Add(Me._SDialogs)
        Me._PanelArchiv.Controls.Add(Me._Selectiv)
        Me._PanelArchiv.Controls.Add(Me.Label7)
        Me._PanelArchiv.Controls.Add(Me._Dialogs)
        Me._PanelArchiv.Controls.Add(Me._DialogGUID)
        Me._PanelArchiv.Controls.Add(Me._TestURL)
        Me._PanelArchiv.Controls.Add(Me._URLBuilder)
        Me._PanelArchiv.Controls.Add(Me.Label5)
        Me._PanelArchiv.Controls.Add(Me._URL)
        Me._PanelArchiv.Controls.Add(Me._ShowDeleteEmptyCheckbox)
        Me._PanelArchiv.Controls.Add(Me._ShowStoreMask)
        Me._PanelArchiv.Controls.Add(Me._ShowTifAsPDF)
        Me._PanelArchiv.Controls.Add(Me.Label3)
        Me._PanelArchiv.Controls.Add(Me.Label2)
        Me._PanelArchiv.Controls.Add(Me.Label1)
        Me._PanelArchiv.Controls.Add(Me._ButtonFileName)
        Me._PanelArchiv.Controls.Add(Me._FileName)
        Me._PanelArchiv.Controls.Add(Me._ButtonRemove)
        Me._PanelArchiv.Controls.Add(Me._ArchivFields)
        Me._PanelArchiv.Controls.Add(Me._Treeview)
        Me._PanelArchiv.Controls.Add(Me._ButtonAdd)
        resources.ApplyResources(Me._PanelArchiv, "_PanelArchiv")
        Me._PanelArchiv.Name = "_PanelArchiv"
        '
        '_SearchDialogGUID
        '
        Me._SearchDialogGUID.FormattingEnabled = True
        resources.ApplyResources(Me._SearchDialogGUID, "_SearchDialogGUID")
        Me._SearchDialogGUID.Name = "_SearchDialogGUID"
        Me._SearchDialogGUID.TabStop = False
        '
        'Label25
        '
        resources.ApplyResources(Me.Label25, "Label25")
        Me.Label25.Name = "Label25"
        '
        '_SearchDialogs
        '
        Me._SearchDialogs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._SearchDialogs.FormattingEnabled = True
        resources.ApplyResources(Me._SearchDialogs, "_SearchDialogs")
        Me._SearchDialogs.Name = "_SearchDialogs"
        '
        '_hideSystem
        '
        resources.ApplyResources(Me._hideSystem, "_hideSystem")
        Me._hideSystem.Name = "_hideSystem"
        Me._hideSystem.UseVisualStyleBackColor = True
        '
        '_BranchSelText
        '
        resources.ApplyResources(Me._BranchSelText, "_BranchSelText")
        Me._BranchSelText.Name = "_BranchSelText"
        Me._BranchSelText.TabStop = False
        '
        '_defaultClick
        '
        Me._defaultClick.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._defaultClick.FormattingEnabled = True
        resources.ApplyResources(Me._defaultClick, "_defaultClick")
        Me._defaultClick.Name = "_defaultClick"
        '
        'Label17
        '
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.Name = "Label17"
        '
        '_ShowEmptyFolders
        '
        resources.ApplyResources(Me._ShowEmptyFolders, "_ShowEmptyFolders")
        Me._ShowEmptyFolders.Name = "_ShowEmptyFolders"
        Me._ShowEmptyFolders.UseVisualStyleBackColor = True
        '
        '_BranchSel
        '
        Me._BranchSel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._BranchSel.FormattingEnabled = True
        resources.ApplyResources(Me._BranchSel, "_BranchSel")
        Me._BranchSel.Name = "_BranchSel"
        '
        '_Win7Thumbs
        '
        resources.ApplyResources(Me._Win7Thumbs, "_Win7Thumbs")
        Me._Win7Thumbs.Name = "_Win7Thumbs"
        Me._Win7Thumbs.UseVisualStyleBackColor = True
        '
        '_ShowCheckedOut
        '
        resources.ApplyResources(Me._ShowCheckedOut, "_ShowCheckedOut")
        Me._ShowCheckedOut.Checked = True
        Me._ShowCheckedOut.CheckState = System.Windows.Forms.CheckState.Checked
        Me._ShowCheckedOut.Name = "_ShowCheckedOut"
        Me._ShowCheckedOut.UseVisualStyleBackColor = True
        '
        '_ButtonRemoveCol
        '
        resources.ApplyResources(Me._ButtonRemoveCol, "_ButtonRemoveCol")
        Me._ButtonRemoveCol.Name = "_ButtonRemoveCol"
        Me._ButtonRemoveCol.UseVisualStyleBackColor = True
        '
        '_ButtonAddCol
        '
        resources.ApplyResources(Me._ButtonAddCol, "_ButtonAddCol")
        Me._ButtonAddCol.Name = "_ButtonAddCol"
        Me._ButtonAddCol.UseVisualStyleBackColor = True
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        '_ColumnView
        '
        Me._ColumnView.FormattingEnabled = True
        resources.ApplyResources(Me._ColumnView, "_ColumnView")
        Me._ColumnView.Name = "_ColumnView"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        '_IDialogs
        '
        Me._IDialogs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._IDialogs.FormattingEnabled = True
        resources.ApplyResources(Me._IDialogs, "_IDialogs")
        Me._IDialogs.Name = "_IDialogs"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        '_SDialogs
        '
        Me._SDialogs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._SDialogs.FormattingEnabled = True
        resources.ApplyResources(Me._SDialogs, "_SDialogs")
        Me._SDialogs.Name = "_SDialogs"
        '
        '_Selectiv
        '
        resources.ApplyResources(Me._Selectiv, "_Selectiv")
        Me._Selectiv.Checked = True
        Me._Selectiv.CheckState = System.Windows.Forms.CheckState.Checked
        Me._Selectiv.Name = "_Selectiv"
        Me._Selectiv.UseVisualStyleBackColor = True
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        '_Dialogs
        '
        Me._Dialogs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._Dialogs.FormattingEnabled = True
        resources.ApplyResources(Me._Dialogs, "_Dialogs")
        Me._Dialogs.Name = "_Dialogs"
        '
        '_DialogGUID
        '
        Me._DialogGUID.FormattingEnabled = True
        resources.ApplyResources(Me._DialogGUID, "_DialogGUID")
        Me._DialogGUID.Name = "_DialogGUID"
        Me._DialogGUID.TabStop = False
        '
        '_TestURL
        '
        resources.ApplyResources(Me._TestURL, "_TestURL")
        Me._TestURL.Name = "_TestURL"
        Me._TestURL.UseVisualStyleBackColor = True
        '
        '_URLBuilder
        '
        resources.ApplyResources(Me._URLBuilder, "_URLBuilder")
        Me._URLBuilder.Name = "_URLBuilder"
        Me._URLBuilder.UseVisualStyleBackColor = True
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        '_URL
        '
        Me._URL.BackColor = System.Drawing.SystemColors.Window
        resources.ApplyResources(Me._URL, "_URL")
        Me._URL.Name = "_URL"
        '
        '_ShowDeleteEmptyCheckbox
        '
        resources.ApplyResources(Me._ShowDeleteEmptyCheckbox, "_ShowDeleteEmptyCheckbox")
        Me._ShowDeleteEmptyCheckbox.Name = "_ShowDeleteEmptyCheckbox"
        Me._ShowDeleteEmptyCheckbox.UseVisualStyleBackColor = True
        '
        '_ShowStoreMask
        '
        resources.ApplyResources(Me._ShowStoreMask, "_ShowStoreMask")
        Me._ShowStoreMask.Name = "_ShowStoreMask"
        Me._ShowStoreMask.UseVisualStyleBackColor = True
        '
        '_ShowTifAsPDF
        '
        resources.ApplyResources(Me._ShowTifAsPDF, "_ShowTifAsPDF")
        Me._ShowTifAsPDF.Checked = True
        Me._ShowTifAsPDF.CheckState = System.Windows.Forms.CheckState.Checked
        Me._ShowTifAsPDF.Name = "_ShowTifAsPDF"
        Me._ShowTifAsPDF.UseVisualStyleBackColor = True
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        '_ButtonFileName
        '
        resources.ApplyResources(Me._ButtonFileName, "_ButtonFileName")
        Me._ButtonFileName.Name = "_ButtonFileName"
        Me._ButtonFileName.UseVisualStyleBackColor = True
        '
        '_FileName
        '
        resources.ApplyResources(Me._FileName, "_FileName")
        Me._FileName.Name = "_FileName"
        '
        '_ButtonRemove
        '
        resources.ApplyResources(Me._ButtonRemove, "_ButtonRemove")
        Me._ButtonRemove.Name = "_ButtonRemove"
        Me._ButtonRemove.UseVisualStyleBackColor = True
        '
        '_ArchivFields
        '
        Me._ArchivFields.FormattingEnabled = True
        resources.ApplyResources(Me._ArchivFields, "_ArchivFields")
        Me._ArchivFields.Name = "_ArchivFields"
        '
        '_Treeview
        '
        Me._Treeview.FormattingEnabled = True
        resources.ApplyResources(Me._Treeview, "_Treeview")
        Me._Treeview.Name = "_Treeview"
        '
        '_ButtonAdd
        '
        resources.ApplyResources(Me._ButtonAdd, "_ButtonAdd")
        Me._ButtonAdd.Name = "_ButtonAdd"
        Me._ButtonAdd.UseVisualStyleBackColor = True
        '
        '_AutoCheckout
        '
        resources.ApplyResources(Me._AutoCheckout, "_AutoCheckout")
        Me._AutoCheckout.Name = "_AutoCheckout"
        Me._AutoCheckout.UseVisualStyleBackColor = True
        '
        '_NewFolderPerm
        '
        resources.ApplyResources(Me._NewFolderPerm, "_NewFolderPerm")
        Me._NewFolderPerm.Checked = True
        Me._NewFolderPerm.CheckState = System.Windows.Forms.CheckState.Checked
        Me._NewFolderPerm.Name = "_NewFolderPerm"
        Me._NewFolderPerm.UseVisualStyleBackColor = True
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Name = "Label12"
        '
        '_firstVersion
        '
        resources.ApplyResources(Me._firstVersion, "_firstVersion")
        Me._firstVersion.Name = "_firstVersion"
        '
        '_VersionNumber
        '
        Me._VersionNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me._VersionNumber, "_VersionNumber")
        Me._VersionNumber.FormattingEnabled = True
        Me._VersionNumber.Name = "_VersionNumber"
        '
        'Label11
        '
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Name = "Label11"
        '
        '_ButtonCancel
        '
        resources.ApplyResources(Me._ButtonCancel, "_ButtonCancel")
        Me._ButtonCancel.Name = "_ButtonCancel"
        Me._ButtonCancel.UseVisualStyleBackColor = True
        '
        '_ButtonSave
        '
        resources.ApplyResources(Me._ButtonSave, "_ButtonSave")
        Me._ButtonSave.Name = "_ButtonSave"
        Me._ButtonSave.UseVisualStyleBackColor = True
        '
        '_FileNameDB
        '
        resources.ApplyResources(Me._FileNameDB, "_FileNameDB")
        Me._FileNameDB.Name = "_FileNameDB"
        Me._FileNameDB.TabStop = False
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        '_Name
        '
        resources.ApplyResources(Me._Name, "_Name")
        Me._Name.Name = "_Name"
        '
        '_GUID
        '
        resources.ApplyResources(Me._GUID, "_GUID")
        Me._GUID.Name = "_GUID"
        Me._GUID.TabStop = False
        '
        '_ButtonSelect
        '
        resources.ApplyResources(Me._ButtonSelect, "_ButtonSelect")
        Me._ButtonSelect.Name = "_ButtonSelect"
        Me._ButtonSelect.UseVisualStyleBackColor = True
        '
        '_IDialogGUID
        '
        Me._IDialogGUID.FormattingEnabled = True
        resources.ApplyResources(Me._IDialogGUID, "_IDialogGUID")
        Me._IDialogGUID.Name = "_IDialogGUID"
        Me._IDialogGUID.TabStop = False
        '
        '_SDialogGUID
        '
        Me._SDialogGUID.FormattingEnabled = True
        resources.ApplyResources(Me._SDialogGUID, "_SDialogGUID")
        Me._SDialogGUID.Name = "_SDialogGUID"
        Me._SDialogGUID.TabStop = False
        '
        '_ColumnViewDB
        '
        Me._ColumnViewDB.FormattingEnabled = True
        resources.ApplyResources(Me._ColumnViewDB, "_ColumnViewDB")
        Me._ColumnViewDB.Name = "_ColumnViewDB"
        Me._ColumnViewDB.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me._ColumnViewDB.TabStop = False
        '
        '_ColumnText
        '
        resources.ApplyResources(Me._ColumnText, "_ColumnText")
        Me._ColumnText.Name = "_ColumnText"
        Me._ColumnText.TabStop = False
        '
        '_ArchivFieldsDBType
        '
        Me._ArchivFieldsDBType.FormattingEnabled = True
        resources.ApplyResources(Me._ArchivFieldsDBType, "_ArchivFieldsDBType")
        Me._ArchivFieldsDBType.Name = "_ArchivFieldsDBType"
        Me._ArchivFieldsDBType.TabStop = False
        '
        '_ColumnViewDBType
        '
        Me._ColumnViewDBType.FormattingEnabled = True
        resources.ApplyResources(Me._ColumnViewDBType, "_ColumnViewDBType")
        Me._ColumnViewDBType.Name = "_ColumnViewDBType"
        Me._ColumnViewDBType.TabStop = False
        '
        '_TreeViewDBType
        '
        Me._TreeViewDBType.FormattingEnabled = True
        resources.ApplyResources(Me._TreeViewDBType, "_TreeViewDBType")
        Me._TreeViewDBType.Name = "_TreeViewDBType"
        Me._TreeViewDBType.TabStop = False
        '
        '_FileNameDBType
        '
        resources.ApplyResources(Me._FileNameDBType, "_FileNameDBType")
        Me._FileNameDBType.Name = "_FileNameDBType"
        Me._FileNameDBType.TabStop = False
        '
        '_ColumnType
        '
        resources.ApplyResources(Me._ColumnType, "_ColumnType")
        Me._ColumnType.Name = "_ColumnType"
        Me._ColumnType.TabStop = False
        '
        '_ColumnTypeText
        '
        resources.ApplyResources(Me._ColumnTypeText, "_ColumnTypeText")
        Me._ColumnTypeText.Name = "_ColumnTypeText"
        Me._ColumnTypeText.TabStop = False
        '
        '_VersionNumberDB
        '
        Me._VersionNumberDB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._VersionNumberDB.FormattingEnabled = True
        resources.ApplyResources(Me._VersionNumberDB, "_VersionNumberDB")
        Me._VersionNumberDB.Name = "_VersionNumberDB"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me._PanelFileProps)
        Me.TabControl1.Controls.Add(Me._PanelDocuwareDialogs)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me._PanelArchiv)
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me._PanelPerformance)
        resources.ApplyResources(Me.TabPage2, "TabPage2")
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        '_PanelPerformance
        '
        Me._PanelPerformance.Controls.Add(Me.Label16)
        Me._PanelPerformance.Controls.Add(Me.Label15)
        Me._PanelPerformance.Controls.Add(Me._PanelPerformanceSetting)
        Me._PanelPerformance.Controls.Add(Me._PanelUpdate)
        Me._PanelPerformance.Controls.Add(Me._enableTurbo)
        resources.ApplyResources(Me._PanelPerformance, "_PanelPerformance")
        Me._PanelPerformance.Name = "_PanelPerformance"
        '
        'Label16
        '
        resources.ApplyResources(Me.Label16, "Label16")
        Me.Label16.Name = "Label16"
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Name = "Label15"
        '
        '_PanelPerformanceSetting
        '
        Me._PanelPerformanceSetting.Controls.Add(Me._perfAnnoCbx)
        Me._PanelPerformanceSetting.Controls.Add(Me.Label13)
        Me._PanelPerformanceSetting.Controls.Add(Me.Label14)
        Me._PanelPerformanceSetting.Controls.Add(Me._perfAnnoText)
        Me._PanelPerformanceSetting.Controls.Add(Me._perfExtDBcbx)
        Me._PanelPerformanceSetting.Controls.Add(Me._perfExtText)
        Me._PanelPerformanceSetting.Controls.Add(Me._perfExtCbx)
        Me._PanelPerformanceSetting.Controls.Add(Me._perfAnnoDBcbx)
        resources.ApplyResources(Me._PanelPerformanceSetting, "_PanelPerformanceSetting")
        Me._PanelPerformanceSetting.Name = "_PanelPerformanceSetting"
        '
        '_perfAnnoCbx
        '
        Me._perfAnnoCbx.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._perfAnnoCbx.FormattingEnabled = True
        resources.ApplyResources(Me._perfAnnoCbx, "_perfAnnoCbx")
        Me._perfAnnoCbx.Name = "_perfAnnoCbx"
        '
        'Label13
        '
        resources.ApplyResources(Me.Label13, "Label13")
        Me.Label13.Name = "Label13"
        '
        'Label14
        '
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.Name = "Label14"
        '
        '_perfAnnoText
        '
        resources.ApplyResources(Me._perfAnnoText, "_perfAnnoText")
        Me._perfAnnoText.Name = "_perfAnnoText"
        '
        '_perfExtDBcbx
        '
        Me._perfExtDBcbx.FormattingEnabled = True
        resources.ApplyResources(Me._perfExtDBcbx, "_perfExtDBcbx")
        Me._perfExtDBcbx.Name = "_perfExtDBcbx"
        '
        '_perfExtText
        '
        resources.ApplyResources(Me._perfExtText, "_perfExtText")
        Me._perfExtText.Name = "_perfExtText"
        '
        '_perfExtCbx
        '
        Me._perfExtCbx.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._perfExtCbx.FormattingEnabled = True
        resources.ApplyResources(Me._perfExtCbx, "_perfExtCbx")
        Me._perfExtCbx.Name = "_perfExtCbx"
        '
        '_perfAnnoDBcbx
        '
        Me._perfAnnoDBcbx.FormattingEnabled = True
        resources.ApplyResources(Me._perfAnnoDBcbx, "_perfAnnoDBcbx")
        Me._perfAnnoDBcbx.Name = "_perfAnnoDBcbx"
        '
        '_PanelUpdate
        '
        Me._PanelUpdate.Controls.Add(Me.ProgressBar1)
        Me._PanelUpdate.Controls.Add(Me._progLabel)
        Me._PanelUpdate.Controls.Add(Me._btnSet)
        resources.ApplyResources(Me._PanelUpdate, "_PanelUpdate")
        Me._PanelUpdate.Name = "_PanelUpdate"
        '
        'ProgressBar1
        '
        resources.ApplyResources(Me.ProgressBar1, "ProgressBar1")
        Me.ProgressBar1.Name = "ProgressBar1"
        '
        '_progLabel
        '
        resources.ApplyResources(Me._progLabel, "_progLabel")
        Me._progLabel.Name = "_progLabel"
        '
        '_btnSet
        '
        resources.ApplyResources(Me._btnSet, "_btnSet")
        Me._btnSet.Name = "_btnSet"
        Me._btnSet.UseVisualStyleBackColor = True
        '
        '_enableTurbo
        '
        resources.ApplyResources(Me._enableTurbo, "_enableTurbo")
        Me._enableTurbo.Name = "_enableTurbo"
        Me._enableTurbo.UseVisualStyleBackColor = True
        '
        '_PanelFileProps
        '
        Me._PanelFileProps.Controls.Add(Me._MiscPropGroup)
        Me._PanelFileProps.Controls.Add(Me._FilePropsGroup)
        resources.ApplyResources(Me._PanelFileProps, "_PanelFileProps")
        Me._PanelFileProps.Name = "_PanelFileProps"
        Me._PanelFileProps.UseVisualStyleBackColor = True
        '
        '_MiscPropGroup
        '
        Me._MiscPropGroup.Controls.Add(Me._propRandomDB)
        Me._MiscPropGroup.Controls.Add(Me._propRandom)
        Me._MiscPropGroup.Controls.Add(Me.Label30)
        resources.ApplyResources(Me._MiscPropGroup, "_MiscPropGroup")
        Me._MiscPropGroup.Name = "_MiscPropGroup"
        Me._MiscPropGroup.TabStop = False
        '
        '_propRandomDB
        '
        Me._propRandomDB.FormattingEnabled = True
        resources.ApplyResources(Me._propRandomDB, "_propRandomDB")
        Me._propRandomDB.Name = "_propRandomDB"
        '
        '_propRandom
        '
        Me._propRandom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._propRandom.FormattingEnabled = True
        resources.ApplyResources(Me._propRandom, "_propRandom")
        Me._propRandom.Name = "_propRandom"
        '
        'Label30
        '
        resources.ApplyResources(Me.Label30, "Label30")
        Me.Label30.Name = "Label30"
        '
        '_FilePropsGroup
        '
        Me._FilePropsGroup.Controls.Add(Me._PropFolderDB)
        Me._FilePropsGroup.Controls.Add(Me.Label24)
        Me._FilePropsGroup.Controls.Add(Me._PropFolder)
        Me._FilePropsGroup.Controls.Add(Me._PropCreateDB)
        Me._FilePropsGroup.Controls.Add(Me._PropModDB)
        Me._FilePropsGroup.Controls.Add(Me._PropPathDB)
        Me._FilePropsGroup.Controls.Add(Me._PropAccessDB)
        Me._FilePropsGroup.Controls.Add(Me._PropSizeDB)
        Me._FilePropsGroup.Controls.Add(Me._PropTypeDB)
        Me._FilePropsGroup.Controls.Add(Me._PropCreate)
        Me._FilePropsGroup.Controls.Add(Me.Label23)
        Me._FilePropsGroup.Controls.Add(Me._PropMod)
        Me._FilePropsGroup.Controls.Add(Me._PropPath)
        Me._FilePropsGroup.Controls.Add(Me._PropAccess)
        Me._FilePropsGroup.Controls.Add(Me.Label22)
        Me._FilePropsGroup.Controls.Add(Me._PropSize)
        Me._FilePropsGroup.Controls.Add(Me.Label21)
        Me._FilePropsGroup.Controls.Add(Me._PropType)
        Me._FilePropsGroup.Controls.Add(Me.Label20)
        Me._FilePropsGroup.Controls.Add(Me.Label18)
        Me._FilePropsGroup.Controls.Add(Me.Label19)
        resources.ApplyResources(Me._FilePropsGroup, "_FilePropsGroup")
        Me._FilePropsGroup.Name = "_FilePropsGroup"
        Me._FilePropsGroup.TabStop = False
        '
        '_PropFolderDB
        '
        Me._PropFolderDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropFolderDB, "_PropFolderDB")
        Me._PropFolderDB.Name = "_PropFolderDB"
        '
        'Label24
        '
        resources.ApplyResources(Me.Label24, "Label24")
        Me.Label24.Name = "Label24"
        '
        '_PropFolder
        '
        Me._PropFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropFolder.FormattingEnabled = True
        resources.ApplyResources(Me._PropFolder, "_PropFolder")
        Me._PropFolder.Name = "_PropFolder"
        '
        '_PropCreateDB
        '
        Me._PropCreateDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropCreateDB, "_PropCreateDB")
        Me._PropCreateDB.Name = "_PropCreateDB"
        '
        '_PropModDB
        '
        Me._PropModDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropModDB, "_PropModDB")
        Me._PropModDB.Name = "_PropModDB"
        '
        '_PropPathDB
        '
        Me._PropPathDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropPathDB, "_PropPathDB")
        Me._PropPathDB.Name = "_PropPathDB"
        '
        '_PropAccessDB
        '
        Me._PropAccessDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropAccessDB, "_PropAccessDB")
        Me._PropAccessDB.Name = "_PropAccessDB"
        '
        '_PropSizeDB
        '
        Me._PropSizeDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropSizeDB, "_PropSizeDB")
        Me._PropSizeDB.Name = "_PropSizeDB"
        '
        '_PropTypeDB
        '
        Me._PropTypeDB.FormattingEnabled = True
        resources.ApplyResources(Me._PropTypeDB, "_PropTypeDB")
        Me._PropTypeDB.Name = "_PropTypeDB"
        '
        '_PropCreate
        '
        Me._PropCreate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropCreate.FormattingEnabled = True
        resources.ApplyResources(Me._PropCreate, "_PropCreate")
        Me._PropCreate.Name = "_PropCreate"
        '
        'Label23
        '
        resources.ApplyResources(Me.Label23, "Label23")
        Me.Label23.Name = "Label23"
        '
        '_PropMod
        '
        Me._PropMod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropMod.FormattingEnabled = True
        resources.ApplyResources(Me._PropMod, "_PropMod")
        Me._PropMod.Name = "_PropMod"
        '
        '_PropPath
        '
        Me._PropPath.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropPath.FormattingEnabled = True
        resources.ApplyResources(Me._PropPath, "_PropPath")
        Me._PropPath.Name = "_PropPath"
        '
        '_PropAccess
        '
        Me._PropAccess.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropAccess.FormattingEnabled = True
        resources.ApplyResources(Me._PropAccess, "_PropAccess")
        Me._PropAccess.Name = "_PropAccess"
        '
        'Label22
        '
        resources.ApplyResources(Me.Label22, "Label22")
        Me.Label22.Name = "Label22"
        '
        '_PropSize
        '
        Me._PropSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropSize.FormattingEnabled = True
        resources.ApplyResources(Me._PropSize, "_PropSize")
        Me._PropSize.Name = "_PropSize"
        '
        'Label21
        '
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.Name = "Label21"
        '
        '_PropType
        '
        Me._PropType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._PropType.FormattingEnabled = True
        resources.ApplyResources(Me._PropType, "_PropType")
        Me._PropType.Name = "_PropType"
        '
        'Label20
        '
        resources.ApplyResources(Me.Label20, "Label20")
        Me.Label20.Name = "Label20"
        '
        'Label18
        '
        resources.ApplyResources(Me.Label18, "Label18")
        Me.Label18.Name = "Label18"
        '
        'Label19
        '
        resources.ApplyResources(Me.Label19, "Label19")
        Me.Label19.Name = "Label19"
        '
        '_PanelDocuwareDialogs
        '
        Me._PanelDocuwareDialogs.Controls.Add(Me._DocuwareWebbasketName)
        Me._PanelDocuwareDialogs.Controls.Add(Me.Label26)
        Me._PanelDocuwareDialogs.Controls.Add(Me._UseDocuwareDialogs)
        resources.ApplyResources(Me._PanelDocuwareDialogs, "_PanelDocuwareDialogs")
        Me._PanelDocuwareDialogs.Name = "_PanelDocuwareDialogs"
        Me._PanelDocuwareDialogs.UseVisualStyleBackColor = True
        '
        '_UseDocuwareDialogs
        '
        resources.ApplyResources(Me._UseDocuwareDialogs, "_UseDocuwareDialogs")
        Me._UseDocuwareDialogs.Name = "_UseDocuwareDialogs"
        Me._UseDocuwareDialogs.UseVisualStyleBackColor = True
        '
        '_DocuwareWebbasketName
        '
        Me._DocuwareWebbasketName.FormattingEnabled = True
        resources.ApplyResources(Me._DocuwareWebbasketName, "_DocuwareWebbasketName")
        Me._DocuwareWebbasketName.Name = "_DocuwareWebbasketName"
        '
        'Label26
        '
        resources.ApplyResources(Me.Label26, "Label26")
        Me.Label26.Name = "Label26"
        '
        '$this
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me._VersionNumberDB)
        Me.Controls.Add(Me._NewFolderPerm)
        Me.Controls.Add(Me._AutoCheckout)
        Me.Controls.Add(Me._ColumnTypeText)
        Me.Controls.Add(Me._ColumnType)
        Me.Controls.Add(Me._FileNameDBType)
        Me.Controls.Add(Me._TreeViewDBType)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me._ColumnViewDBType)
        Me.Controls.Add(Me._firstVersion)
        Me.Controls.Add(Me._ArchivFieldsDBType)
        Me.Controls.Add(Me._ColumnText)
        Me.Controls.Add(Me._VersionNumber)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me._ColumnViewDB)
        Me.Controls.Add(Me._SDialogGUID)
        Me.Controls.Add(Me._IDialogGUID)
        Me.Controls.Add(Me._ButtonSelect)
        Me.Controls.Add(Me._GUID)
        Me.Controls.Add(Me._Name)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me._FileNameDB)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me._ArchivGUID)
        Me.Controls.Add(Me._Archiv)
        Me.Controls.Add(Me._TreeViewDB)
        Me.Controls.Add(Me._ArchivFieldsDB)
        Me.Controls.Add(Me._ButtonSave)
        Me.Controls.Add(Me._ButtonCancel)
        Me.Controls.Add(Me._TreeText)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fDetails"
        Me._PanelArchiv.ResumeLayout(False)
        Me._PanelArchiv.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me._PanelPerformance.ResumeLayout(False)
        Me._PanelPerformance.PerformLayout()
        Me._PanelPerformanceSetting.ResumeLayout(False)
        Me._PanelPerformanceSetting.PerformLayout()
        Me._PanelUpdate.ResumeLayout(False)
        Me._PanelFileProps.ResumeLayout(False)
        Me._MiscPropGroup.ResumeLayout(False)
        Me._MiscPropGroup.PerformLayout()
        Me._FilePropsGroup.ResumeLayout(False)
        Me._FilePropsGroup.PerformLayout()
        Me._PanelDocuwareDialogs.ResumeLayout(False)
        Me._PanelDocuwareDialogs.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _TreeText As System.Windows.Forms.TextBox
    Friend WithEvents _ArchivFieldsDB As System.Windows.Forms.ListBox
    Friend WithEvents _TreeViewDB As System.Windows.Forms.ListBox
    Friend WithEvents _Archiv As System.Windows.Forms.ComboBox
    Friend WithEvents _ArchivGUID As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _PanelArchiv As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _ButtonFileName As System.Windows.Forms.Button
    Friend WithEvents _FileName As System.Windows.Forms.TextBox
    Friend WithEvents _ButtonRemove As System.Windows.Forms.Button
    Friend WithEvents _ArchivFields As System.Windows.Forms.ListBox
    Friend WithEvents _Treeview As System.Windows.Forms.ListBox
    Friend WithEvents _ButtonAdd As System.Windows.Forms.Button
    Friend WithEvents _FileNameDB As System.Windows.Forms.TextBox
    Friend WithEvents _ShowStoreMask As System.Windows.Forms.CheckBox
    Friend WithEvents _ShowTifAsPDF As System.Windows.Forms.CheckBox
    Friend WithEvents _ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents _ButtonSave As System.Windows.Forms.Button
    Friend WithEvents _TestURL As System.Windows.Forms.Button
    Friend WithEvents _URLBuilder As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents _URL As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents _Name As System.Windows.Forms.TextBox
    Friend WithEvents _Selectiv As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents _Dialogs As System.Windows.Forms.ComboBox
    Friend WithEvents _DialogGUID As System.Windows.Forms.ComboBox
    Friend WithEvents _GUID As System.Windows.Forms.TextBox
    Friend WithEvents _ButtonSelect As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents _IDialogs As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _SDialogs As System.Windows.Forms.ComboBox
    Friend WithEvents _IDialogGUID As System.Windows.Forms.ComboBox
    Friend WithEvents _SDialogGUID As System.Windows.Forms.ComboBox
    Friend WithEvents _ColumnView As System.Windows.Forms.ListBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents _ButtonRemoveCol As System.Windows.Forms.Button
    Friend WithEvents _ButtonAddCol As System.Windows.Forms.Button
    Friend WithEvents _ColumnViewDB As System.Windows.Forms.ListBox
    Friend WithEvents _ColumnText As System.Windows.Forms.TextBox
    Friend WithEvents _ArchivFieldsDBType As System.Windows.Forms.ListBox
    Friend WithEvents _ColumnViewDBType As System.Windows.Forms.ListBox
    Friend WithEvents _TreeViewDBType As System.Windows.Forms.ListBox
    Friend WithEvents _FileNameDBType As System.Windows.Forms.TextBox
    Friend WithEvents _ColumnType As System.Windows.Forms.TextBox
    Friend WithEvents _ColumnTypeText As System.Windows.Forms.TextBox
    Friend WithEvents _ShowCheckedOut As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents _VersionNumberDB As System.Windows.Forms.ComboBox
    Friend WithEvents _Win7Thumbs As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents _firstVersion As System.Windows.Forms.TextBox
    Friend WithEvents _BranchSel As System.Windows.Forms.ComboBox
    Friend WithEvents _BranchSelText As System.Windows.Forms.TextBox
    Friend WithEvents _ShowEmptyFolders As System.Windows.Forms.CheckBox
    Friend WithEvents _NewFolderPerm As System.Windows.Forms.CheckBox
    Friend WithEvents _AutoCheckout As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents _btnSet As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents _progLabel As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents _perfAnnoCbx As System.Windows.Forms.ComboBox
    Friend WithEvents _perfExtCbx As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents _perfAnnoText As System.Windows.Forms.TextBox
    Friend WithEvents _perfExtText As System.Windows.Forms.TextBox
    Friend WithEvents _perfAnnoDBcbx As System.Windows.Forms.ComboBox
    Friend WithEvents _perfExtDBcbx As System.Windows.Forms.ComboBox
    Friend WithEvents _PanelPerformance As System.Windows.Forms.Panel
    Friend WithEvents _PanelUpdate As System.Windows.Forms.Panel
    Friend WithEvents _enableTurbo As System.Windows.Forms.CheckBox
    Friend WithEvents _PanelPerformanceSetting As System.Windows.Forms.Panel
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents _defaultClick As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents _hideSystem As System.Windows.Forms.CheckBox
    Friend WithEvents _PanelFileProps As System.Windows.Forms.TabPage
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents _PropType As System.Windows.Forms.ComboBox
    Friend WithEvents _PropSize As System.Windows.Forms.ComboBox
    Friend WithEvents _PropAccess As System.Windows.Forms.ComboBox
    Friend WithEvents _PropMod As System.Windows.Forms.ComboBox
    Friend WithEvents _PropCreate As System.Windows.Forms.ComboBox
    Friend WithEvents _VersionNumber As System.Windows.Forms.ComboBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents _PropPath As System.Windows.Forms.ComboBox
    Friend WithEvents _FilePropsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents _PropCreateDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropModDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropPathDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropAccessDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropSizeDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropTypeDB As System.Windows.Forms.ComboBox
    Friend WithEvents _PropFolderDB As System.Windows.Forms.ComboBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents _PropFolder As System.Windows.Forms.ComboBox
    Friend WithEvents _MiscPropGroup As System.Windows.Forms.GroupBox
    Friend WithEvents _propRandomDB As System.Windows.Forms.ComboBox
    Friend WithEvents _propRandom As System.Windows.Forms.ComboBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents _ShowDeleteEmptyCheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents _SearchDialogs As System.Windows.Forms.ComboBox
    Friend WithEvents _SearchDialogGUID As System.Windows.Forms.ComboBox
    Friend WithEvents _PanelDocuwareDialogs As System.Windows.Forms.TabPage
    Friend WithEvents _DocuwareWebbasketName As System.Windows.Forms.ComboBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents _UseDocuwareDialogs As System.Windows.Forms.CheckBox
End Class
