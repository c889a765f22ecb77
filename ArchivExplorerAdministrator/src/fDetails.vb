' Edits one explorer configuration for a DocuWare file cabinet and exports it as an
' fMain.myConfig. On load, the form lists the cabinets of the first organization. LoadConfig then
' replays fMain.CurrentConf through the same move routines that the buttons use. Display names, DB
' field names and field types are kept in parallel list or combo controls at matching indexes;
' every move shifts all three together and rebuilds the comma-joined text boxes that SaveSettings
' reads. SaveSettings validates the form and appends a new config to fMain.myConfs; leaving
' without saving re-adds CurrentConf. _btnSet_Click writes a derived file extension into documents
' whose extension field is empty.
Imports System.Text
Imports DocuWare.Platform.ServerClient

Public Class fDetails
    ''' <summary>
    ''' Copied from fMain when the form is created. The load routine treats 0 as German and anything
    ''' else as English, while every message box treats 1 as English and anything else as German.
    ''' </summary>
    Dim isoLang As Byte = fMain.isoLang
    ''' <summary>
    ''' Set by Cancel and by a successful save before they close the form, so FormClosing skips the
    ''' save prompt and just disposes.
    ''' </summary>
    Dim bClicked As Boolean
    ''' <summary>
    ''' True after the last column add or remove, and False after a tree add or remove; a
    ''' double-click on the available fields repeats that kind of add.
    ''' </summary>
    Dim bColumn As Boolean = False
    Dim bCancle As Boolean = False
    ''' <summary>
    ''' Always False, so the load routine hides and unchecks _AutoCheckout and every save writes
    ''' autoCheckOut as False.
    ''' </summary>
    Private Function IsSP3() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Runs on any close not started by Cancel or a successful save. The prompt appears only while
    ''' _PanelArchiv is enabled, which SetGuid allows only after a cabinet id was applied. Yes
    ''' cancels this close and hands over to SaveSettings: on success it closes again with bClicked
    ''' set, and on a validation error the form stays open. No re-adds CurrentConf and disposes.
    ''' Cancel keeps the form open.
    ''' </summary>
    Private Sub fDetails_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not bClicked Then
            If _PanelArchiv.Enabled Then
                Dim bEx As DialogResult = MessageBox.Show(IIf(isoLang = 1, "Save the settings?", "Wollen Sie die Einstellungen Speichern?"), IIf(isoLang = 1, "Save settings", "Einstellungen Speichern"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                If bEx = System.Windows.Forms.DialogResult.Yes Then
                    ' The close must be cancelled here because SaveSettings calls Me.Close itself
                    ' on success; a failed validation must leave the form open for correction.
                    e.Cancel = True
                    SaveSettings()
                Else
                    If bEx = System.Windows.Forms.DialogResult.Cancel Then
                        e.Cancel = True
                    Else
                        If bEx = System.Windows.Forms.DialogResult.No Then
                            ' Discarding the edits still has to put the configuration being edited
                            ' back into the list; a new configuration has no CurrentConf.
                            If Not fMain.CurrentConf Is Nothing Then
                                fMain.myConfs.Add(fMain.CurrentConf)
                            End If
                            Me.Dispose()
                        End If
                    End If
                End If
            Else
                Me.Dispose()
            End If
        Else
            Me.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Fills the static choices, loads the cabinet list, applies any existing configuration, and
    ''' then forces the hidden options off. Any exception from the server calls ends the dialog.
    ''' </summary>
    Private Sub fDetails_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try
            ' The order of these four entries is fixed: LoadConfig and SaveSettings translate
            ' between stored defaultClick codes and these indexes 0 to 3.
            If isoLang = 0 Then
                _defaultClick.Items.Add("Dokument öffnen")
                _defaultClick.Items.Add("Dokument bearbeiten")
                _defaultClick.Items.Add("Mit WebClient öffnen")
                _defaultClick.Items.Add("Als Ergebnisliste im WebClient öffnen")
            Else
                _defaultClick.Items.Add("Open Document")
                _defaultClick.Items.Add("Edit Document")
                _defaultClick.Items.Add("Open in WebClient")
                _defaultClick.Items.Add("Open as resultlist in WebClient")
            End If
            _DocuwareWebbasketName.Items.Clear()
            ' This is the default for a new configuration or a non-numeric stored value;
            ' LoadConfig overwrites it when a numeric code exists.
            _defaultClick.SelectedIndex = 0
            ' Cabinets laden
            Dim Cabinet As DocuWare.Platform.ServerClient.FileCabinet
            ' Only the organization at index 0 is read. Baskets go to the web basket list, and
            ' every other cabinet fills _Archiv and _ArchivGUID at the same index, so a name
            ' selection can be mirrored to its id.
            For Each Cabinet In fMain.serviceCon.Organizations.Item(0).GetFileCabinetsFromFilecabinetsRelation.FileCabinet
                If Not (Cabinet.IsBasket) Then
                    _Archiv.Items.Add(Cabinet.Name)
                    _ArchivGUID.Items.Add(Cabinet.Id)
                Else
                    _DocuwareWebbasketName.Items.Add(Cabinet.Name)
                End If
            Next
            ' vorhandene Config laden
            LoadConfig()
            ' IsSP3 returns False, so the else branch always runs and the auto-checkout option is
            ' hidden and cleared after LoadConfig has set it.
            If IsSP3() Then
                _AutoCheckout.Visible = True
            Else
                _AutoCheckout.Visible = False
                _AutoCheckout.Checked = False
            End If
            ' This runs after LoadConfig, so a stored Win7Thumbs value is overwritten and the next
            ' save writes False.
            _Win7Thumbs.Checked = False
            _Win7Thumbs.Visible = False

        Catch ex As Exception
            If isoLang = 1 Then
                MessageBox.Show("Error connecting to DocuWare: " & ex.Message, "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("Fehler bei der DocuWare Verbindung: " & ex.Message, "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            ' An edited configuration was taken from the list and goes back; a new one has none.
            If fMain.CurrentConf IsNot Nothing Then fMain.myConfs.Add(fMain.CurrentConf)
            ' Closed once the dialog runs: a form disposed inside its own Load ends the program under Mono.
            BeginInvoke(New MethodInvoker(AddressOf Close))
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when CurrentConf is Nothing, which means a new configuration. Otherwise it
    ''' selects the stored cabinet, reloads that cabinet's fields through SetGuid, and then replays
    ''' tree levels, columns and the file name in their stored order. Each replay finds a DB name in
    ''' the available list and selects the same index in the display list, so the three available
    ''' lists must still be parallel at that point.
    ''' </summary>
    Private Sub LoadConfig()
        Dim myConfig As fMain.myConfig = fMain.CurrentConf
        If Not myConfig Is Nothing Then
            ' This only holds when no file name is replayed: AddFileName sets _FileName.Text, and
            ' its TextChanged handler enables the version controls again.
            _VersionNumber.Enabled = False
            _Name.Text = myConfig.Name
            ' Setting the text picks the matching cabinet id in the list; the name list then
            ' follows by index, and SetGuid uses the id text to load the fields.
            _ArchivGUID.Text = myConfig.GUID
            _Archiv.SelectedIndex = _ArchivGUID.SelectedIndex
            SetGuid()
            ' A stored Tree such as "A,B" adds level A and then level B. A name that is no longer
            ' among the available DB fields gives IndexOf −1, which clears the selection, and
            ' addToTree then exits, so that level is dropped.
            Dim myArray() As String = Split(myConfig.Tree, ",")
            Dim i As Int32
            Dim s As String
            For Each s In myArray
                i = _ArchivFieldsDB.Items.IndexOf(s)
                _ArchivFields.SelectedIndex = i
                addToTree()
            Next
            ' Columns are replayed the same way, in stored order. A missing field is skipped
            ' because the cleared selection makes addToColumn exit.
            Dim myColumnArray() As String = Split(myConfig.Columns, ",")
            Dim j As Int32
            For Each s In myColumnArray
                j = _ArchivFieldsDB.Items.IndexOf(s)
                _ArchivFields.SelectedIndex = j
                addToColumn()
            Next
            ' File Name laden
            If (myConfig.FileName <> "") Then
                ' The file name field is looked up by its DB name like the tree levels.
                ' AddFileName takes the selected field because _FileName is still empty at this
                ' point.
                i = _ArchivFieldsDB.Items.IndexOf(myConfig.FileName)
                _ArchivFields.SelectedIndex = i
                AddFileName()
            End If
            ' Callbacks laden
            _DialogGUID.Text = myConfig.TreeDialog
            _Dialogs.SelectedIndex = _DialogGUID.SelectedIndex
            _SearchDialogGUID.Text = myConfig.SearchDialog
            _SearchDialogs.SelectedIndex = _SearchDialogGUID.SelectedIndex
            _IDialogGUID.Text = myConfig.IDialog
            _IDialogs.SelectedIndex = _IDialogGUID.SelectedIndex
            _SDialogGUID.Text = myConfig.SDialog
            _SDialogs.SelectedIndex = _SDialogGUID.SelectedIndex
            _VersionNumberDB.Text = myConfig.VersionNumber
            _VersionNumber.SelectedIndex = _VersionNumberDB.SelectedIndex
            _Selectiv.Checked = myConfig.Selectiv
            _BranchSel.Text = myConfig.SelectivField
            _BranchSelText.Text = myConfig.SelectivFrom
            _NewFolderPerm.Checked = myConfig.newFolderPerm
            _ShowCheckedOut.Checked = myConfig.ShowCheckedOut
            _ShowStoreMask.Checked = myConfig.StoreMask
            _ShowDeleteEmptyCheckbox.Checked = myConfig.ShowDeleteEmptyCheckbox
            _ShowTifAsPDF.Checked = myConfig.TifAsPDF
            _hideSystem.Checked = myConfig.bHideSystem
            _Win7Thumbs.Checked = myConfig.Win7Thumbs
            _firstVersion.Text = myConfig.firstVersion
            _ShowEmptyFolders.Checked = myConfig.showEmptyFolders
            _URL.Text = myConfig.URL

            _AutoCheckout.Checked = myConfig.autoCheckOut
            _perfExtText.Text = myConfig.ExtensionField
            _PropAccessDB.Text = myConfig.propAccess
            _PropCreateDB.Text = myConfig.propCreate
            _PropFolderDB.Text = myConfig.propFolder
            _PropModDB.Text = myConfig.propMod
            _PropSizeDB.Text = myConfig.propSize
            _PropTypeDB.Text = myConfig.propExt
            _PropPathDB.Text = myConfig.propPath
            _propRandomDB.Text = myConfig.propRandom

            _UseDocuwareDialogs.Checked = myConfig.UseDocuwareDialogs
            _DocuwareWebbasketName.Text = myConfig.DocuwareWebbasketName

            ' Converts a stored action code into a list index. SaveSettings converts back with
            ' 0→6, 1→0, 2→1 and 3→5. For example, a stored 1 shows "Open in WebClient" (index 2)
            ' and is saved again as 1, while stored codes 2, 3 and 4 show index 0 and are saved as
            ' 6.
            Dim myStr As String = myConfig.defaultClick
            If IsNumeric(myStr) Then
                Dim index As Integer = 0
                Select Case CInt(myStr)
                    Case 0
                        index = 1
                    Case 1
                        index = 2
                    Case 2, 3, 4
                        index = 0
                    Case 5
                        index = 3
                    Case 6
                        index = 0
                End Select
                _defaultClick.SelectedIndex = index
            End If

            ' The annotation DB name selects the same index in the display combo. No handler on
            ' that combo fills the text box, so the text is assigned directly.
            If Not myConfig.AnnotationField = "" Then
                i = _perfAnnoDBcbx.Items.IndexOf(myConfig.AnnotationField)
                _perfAnnoCbx.SelectedIndex = i
                _perfAnnoText.Text = myConfig.AnnotationField
            End If

            If Not myConfig.ExtensionField = "" Then
                ' Selecting the display combo runs _perfExtCbx_SelectedIndexChanged, which already
                ' copies the DB name into the text box; the assignment below repeats it with the
                ' stored value.
                i = _perfExtDBcbx.Items.IndexOf(myConfig.ExtensionField)
                _perfExtCbx.SelectedIndex = i
                _perfExtText.Text = myConfig.ExtensionField
            End If

            ' CheckedChanged fires only when the value actually changes, so the update panel is
            ' set explicitly here for the case where the checkbox already had the stored value.
            _enableTurbo.Checked = myConfig.bTurboMode
            If _enableTurbo.Checked Then
                _PanelUpdate.Enabled = True
            Else
                _PanelUpdate.Enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Marks tree mode so that a later double-click on the available fields also adds a tree level.
    ''' </summary>
    Private Sub _ButtonAdd_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonAdd.Click
        bColumn = False
        addToTree()
    End Sub
    ''' <summary>
    ''' Moves the selected available field to the end of the tree. All three tree lists get the same
    ''' indentation of 5 spaces for each existing level: the first level gets none and the third
    ''' gets 10. The field is then removed from the three available lists at the same index.
    ''' Afterwards the tree DB names are rebuilt into _TreeText (for example "Year,Month"), and the
    ''' branch list is refilled with the display names, which drops any branch selection.
    ''' </summary>
    Private Sub addToTree()
        If _ArchivFields.SelectedItem Is Nothing Then Exit Sub
        Dim sp As String = New String(" "c, _Treeview.Items.Count * 5)
        ' The index found in the display list is used for all three parallel lists, so they must
        ' stay aligned.
        Dim i As Integer = _ArchivFields.Items.IndexOf(_ArchivFields.SelectedItem)
        _Treeview.Items.Add(sp & _ArchivFields.Items.Item(i).ToString())
        _TreeViewDB.Items.Add(sp & _ArchivFieldsDB.Items.Item(i).ToString)
        _TreeViewDBType.Items.Add(sp & _ArchivFieldsDBType.Items.Item(i).ToString)
        _ArchivFields.Items.RemoveAt(i)
        _ArchivFieldsDB.Items.RemoveAt(i)
        _ArchivFieldsDBType.Items.RemoveAt(i)
        Dim sb As New StringBuilder
        ' Names are trimmed because the stored indentation would otherwise end up in the saved
        ' Tree string; the trailing comma is removed below, and an empty tree gives "".
        For i = 0 To _TreeViewDB.Items.Count - 1
            sb.Append((_TreeViewDB.Items.Item(i).ToString.Trim & ","))
        Next
        _BranchSel.Items.Clear()
        For i = 0 To _Treeview.Items.Count - 1
            _BranchSel.Items.Add(_Treeview.Items(i).ToString.Trim)
        Next
        _TreeText.Text = sb.ToString.TrimEnd(",".ToCharArray)
    End Sub
    ''' <summary>
    ''' Moves the selected available field to the end of the column lists without indentation. It
    ''' then rebuilds three comma-joined strings in column order: DB names into _ColumnText (saved
    ''' as Columns), field types into _ColumnType (saved as ColumnFormats), and display names into
    ''' _ColumnTypeText (saved as ColumnsText).
    ''' </summary>
    Private Sub addToColumn()
        If _ArchivFields.SelectedItem Is Nothing Then Exit Sub
        Dim i As Integer = _ArchivFields.Items.IndexOf(_ArchivFields.SelectedItem)
        _ColumnView.Items.Add(_ArchivFields.Items.Item(i).ToString())
        _ColumnViewDB.Items.Add(_ArchivFieldsDB.Items.Item(i).ToString)
        _ColumnViewDBType.Items.Add(_ArchivFieldsDBType.Items.Item(i).ToString)
        _ArchivFields.Items.RemoveAt(i)
        _ArchivFieldsDB.Items.RemoveAt(i)
        _ArchivFieldsDBType.Items.RemoveAt(i)
        Dim sb As New StringBuilder
        For i = 0 To _ColumnViewDB.Items.Count - 1
            sb.Append((_ColumnViewDB.Items.Item(i).ToString.Trim & ","))
        Next
        _ColumnText.Text = sb.ToString.TrimEnd(",".ToCharArray)
        Dim sb2 As New StringBuilder
        For i = 0 To _ColumnViewDBType.Items.Count - 1
            sb2.Append((_ColumnViewDBType.Items.Item(i).ToString.Trim & ","))
        Next
        _ColumnType.Text = sb2.ToString.TrimEnd(",".ToCharArray)
        Dim sb3 As New StringBuilder
        ' The loop counts the type list but reads the display list; both hold the same number of
        ' entries because every move changes all three together.
        For i = 0 To _ColumnViewDBType.Items.Count - 1
            sb3.Append((_ColumnView.Items.Item(i).ToString.Trim & ","))
        Next
        _ColumnTypeText.Text = sb3.ToString.TrimEnd(",".ToCharArray)

    End Sub
    ''' <summary>
    ''' Only the deepest level (the last entry) can be removed, so the indentation of the remaining
    ''' levels stays correct. The trimmed entries are appended to the end of the available lists,
    ''' not put back at their old position, and the tree string and branch list are rebuilt as in
    ''' addToTree.
    ''' </summary>
    Private Sub _ButtonRemove_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonRemove.Click
        bColumn = False
        If _Treeview.Items.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer = _Treeview.Items.Count - 1
        _ArchivFields.Items.Add(_Treeview.Items(i).ToString.Trim)
        _ArchivFieldsDB.Items.Add(_TreeViewDB.Items(i).ToString.Trim)
        _ArchivFieldsDBType.Items.Add(_TreeViewDBType.Items(i).ToString.Trim)
        _Treeview.Items.RemoveAt(i)
        _TreeViewDB.Items.RemoveAt(i)
        _TreeViewDBType.Items.RemoveAt(i)
        Dim sb As New StringBuilder
        For i = 0 To _TreeViewDB.Items.Count - 1
            sb.Append((_TreeViewDB.Items.Item(i).ToString.Trim & ","))
        Next

        _BranchSel.Items.Clear()
        For i = 0 To _Treeview.Items.Count - 1
            _BranchSel.Items.Add(_Treeview.Items(i).ToString.Trim)
        Next

        _TreeText.Text = sb.ToString.TrimEnd(",".ToCharArray)
    End Sub

    Private Sub _ButtonFileName_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonFileName.Click
        AddFileName()
    End Sub
    ''' <summary>
    ''' Works as a toggle. With no file name set, it moves the selected available field into the
    ''' three file-name boxes and shows "&lt;-". Otherwise it appends the file-name field back to
    ''' the available lists, clears the boxes and shows "-&gt;". Each change to _FileName.Text
    ''' enables or disables the version controls through _FileName_TextChanged.
    ''' </summary>
    Private Sub AddFileName()

        If _FileName.Text = "" Then
            If _ArchivFields.SelectedItem Is Nothing Then Exit Sub
            Dim i As Integer = _ArchivFields.Items.IndexOf(_ArchivFields.SelectedItem)
            _FileName.Text = _ArchivFields.Items.Item(i)
            _ArchivFields.Items.RemoveAt(i)
            _FileNameDB.Text = _ArchivFieldsDB.Items.Item(i)
            _ArchivFieldsDB.Items.RemoveAt(i)
            _FileNameDBType.Text = _ArchivFieldsDBType.Items.Item(i)
            _ArchivFieldsDBType.Items.RemoveAt(i)
            _ButtonFileName.Text = "<-"
        Else
            _ArchivFields.Items.Add(_FileName.Text)
            _FileName.Text = ""
            _ArchivFieldsDB.Items.Add(_FileNameDB.Text)
            _FileNameDB.Text = ""
            _ArchivFieldsDBType.Items.Add(_FileNameDBType.Text)
            _FileNameDBType.Text = ""
            _ButtonFileName.Text = "->"
        End If
    End Sub

    ''' <summary>
    ''' Repeats whichever kind of add or remove was used last, as recorded in bColumn.
    ''' </summary>
    Private Sub _ArchivFields_DoubleClick(sender As Object, e As System.EventArgs) Handles _ArchivFields.DoubleClick
        If Not bColumn Then
            _ButtonAdd_Click(sender, e)
        Else
            _ButtonAddCol_Click(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' A double-click on the tree always removes the deepest level, whichever entry was clicked.
    ''' </summary>
    Private Sub _Treeview_DoubleClick(sender As Object, e As System.EventArgs) Handles _Treeview.DoubleClick
        _ButtonRemove_Click(sender, e)
    End Sub


    ''' <summary>
    ''' Keeps the hidden id list on the same index as the name list. The fields are loaded only when
    ''' the select button runs SetGuid.
    ''' </summary>
    Private Sub _Archiv_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _Archiv.SelectedIndexChanged
        _ArchivGUID.SelectedIndex = _Archiv.SelectedIndex
    End Sub
    Private Sub _VersionNumber_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _VersionNumber.SelectedIndexChanged
        _VersionNumberDB.SelectedIndex = _VersionNumber.SelectedIndex
    End Sub
    Private Sub _ButtonSelect_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonSelect.Click
        SetGuid()
    End Sub
    ''' <summary>
    ''' Applies the chosen cabinet id to _GUID and reloads all of that cabinet's field and dialog
    ''' lists, which also clears the tree, the columns and the dialog choices. With no id, it only
    ''' disables the settings panel, which also turns off the save prompt in FormClosing.
    ''' </summary>
    Private Sub SetGuid()
        If Not _ArchivGUID.Text = "" Then
            Me._GUID.Text = _ArchivGUID.Text
            LoadFields()
            _PanelArchiv.Enabled = True
        Else
            _PanelArchiv.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Clears every list that depends on the cabinet and refills it from the cabinet fetched by the
    ''' id in _GUID. The version, performance and property combos start with a blank entry at index
    ''' 0, so "no field" can be chosen and the display and DB combos stay aligned by index.
    ''' </summary>
    Private Sub LoadFields()
        _Treeview.Items.Clear()
        _TreeViewDB.Items.Clear()
        _TreeViewDBType.Items.Clear()
        _ArchivFields.Items.Clear()
        _ArchivFieldsDB.Items.Clear()
        _ArchivFieldsDBType.Items.Clear()

        _ColumnView.Items.Clear()
        _ColumnViewDB.Items.Clear()
        _ColumnViewDBType.Items.Clear()
        _Dialogs.Items.Clear()
        _DialogGUID.Items.Clear()
        _SearchDialogs.Items.Clear()
        _SearchDialogGUID.Items.Clear()
        _IDialogs.Items.Clear()
        _IDialogGUID.Items.Clear()
        _SDialogs.Items.Clear()
        _SDialogGUID.Items.Clear()

        _VersionNumber.Items.Clear()
        _VersionNumberDB.Items.Clear()
        _TreeText.Text = ""
        _ColumnText.Text = ""
        _ColumnTypeText.Text = ""
        _ColumnType.Text = ""
        _VersionNumber.Items.Add("")
        _VersionNumberDB.Items.Add("")
        _firstVersion.Text = ""

        _perfAnnoCbx.Items.Clear()
        _perfAnnoDBcbx.Items.Clear()
        _perfAnnoText.Text = ""
        _perfExtCbx.Items.Clear()
        _perfExtDBcbx.Items.Clear()
        _perfExtText.Text = ""
        _perfAnnoCbx.Items.Add("")
        _perfAnnoDBcbx.Items.Add("")
        _perfExtCbx.Items.Add("")
        _perfExtDBcbx.Items.Add("")

        _NewFolderPerm.Checked = False
        _Win7Thumbs.Checked = False
        _ShowEmptyFolders.Checked = False
        _AutoCheckout.Checked = False

        ' Felder durchgehen
        Dim stGUID As String = Me._GUID.Text
        Dim s As String
        Dim myCab As DocuWare.Platform.ServerClient.FileCabinet = DocuWare.Platform.ServerClient.ServiceConnectionExtensions.GetFileCabinet(fMain.serviceCon, stGUID)
        Dim myDI As DocuWare.Platform.ServerClient.FileCabinetField
        Dim myD As DocuWare.Platform.ServerClient.DialogInfo
        Dim i As Integer = 0

        ' Every combo in both property groups gets a blank first entry. Below, combos whose names
        ' end in "DB" receive DB field names and the others receive display names, in the same
        ' order, which is what lets ComboChanged pair them by index.
        For Each ctrl As Object In _FilePropsGroup.Controls
            If TypeOf ctrl Is ComboBox Then
                ctrl.items.clear()
                ctrl.items.add("")
            End If
        Next
        For Each ctrl As Object In _MiscPropGroup.Controls
            If TypeOf ctrl Is ComboBox Then
                ctrl.items.clear()
                ctrl.items.add("")
            End If
        Next

        For Each myDI In myCab.Fields
            ' Only string fields longer than 3 characters are offered for the annotation and
            ' extension fields.
            If myDI.DWFieldType = DWFieldType.String And myDI.Length > 3 Then
                _perfAnnoCbx.Items.Add(myDI.DisplayName)
                _perfAnnoDBcbx.Items.Add(myDI.DBFieldName)
                _perfExtCbx.Items.Add(myDI.DisplayName)
                _perfExtDBcbx.Items.Add(myDI.DBFieldName)
            End If

            ' A field is offered for the tree, columns, file name and property combos only if it
            ' has one of these seven types, is in the index scope and is not DWFULLTEXT.
            If myDI.DWFieldType = DWFieldType.Date Or myDI.DWFieldType = DWFieldType.Decimal Or myDI.DWFieldType = DWFieldType.Double Or myDI.DWFieldType = DWFieldType.Int Or myDI.DWFieldType = DWFieldType.String Or myDI.DWFieldType = DWFieldType.Memo Or myDI.DWFieldType = DWFieldType.Keywords Then
                If myDI.Scope = DocuWare.Platform.ServerClient.FileCabinetFieldScope.Index Then
                    If Not myDI.DBFieldName = "DWFULLTEXT" Then
                        For Each ctrl As Object In _FilePropsGroup.Controls
                            If TypeOf ctrl Is ComboBox Then
                                If ctrl.name.ToString.EndsWith("DB") = True Then
                                    ctrl.items.add(myDI.DBFieldName)
                                Else
                                    ctrl.items.add(myDI.DisplayName)
                                End If
                            End If
                        Next
                        For Each ctrl As Object In _MiscPropGroup.Controls
                            If TypeOf ctrl Is ComboBox Then
                                If ctrl.name.ToString.EndsWith("DB") = True Then
                                    ctrl.items.add(myDI.DBFieldName)
                                Else
                                    ctrl.items.add(myDI.DisplayName)
                                End If
                            End If
                        Next
                        _ArchivFields.Items.Add(myDI.DisplayName)
                        _ArchivFieldsDB.Items.Add(myDI.DBFieldName)
                        _ArchivFieldsDBType.Items.Add(myDI.DWFieldType.ToString)
                        ' Version numbers can use only the remaining String, Int and Double
                        ' fields.
                        If Not myDI.DWFieldType = DWFieldType.Memo And Not myDI.DWFieldType = DWFieldType.Date And Not myDI.DWFieldType = DWFieldType.Decimal And Not myDI.DWFieldType = DWFieldType.Keywords Then
                            _VersionNumber.Items.Add(myDI.DisplayName)
                            _VersionNumberDB.Items.Add(myDI.DBFieldName)
                        End If
                    End If

                End If
            End If
        Next
        ' Index 0 is the blank entry. Selecting it runs _perfExtCbx_SelectedIndexChanged, which
        ' sets the extension text to that blank DB entry.
        _perfExtCbx.SelectedIndex = 0
        _perfAnnoCbx.SelectedIndex = 0

        ' Each search dialog is added to both the tree-dialog list and the search-dialog list,
        ' with its id at the same index in the matching id list. " (Standard)" marks the default
        ' dialog.
        For Each myD In myCab.GetDialogInfosFromSearchesRelation.Dialog
            s = ""
            If myD.IsDefault Then
                s = " (Standard)"
            End If
            _Dialogs.Items.Add(myD.DisplayName & s)
            _DialogGUID.Items.Add(myD.Id)
            _SearchDialogs.Items.Add(myD.DisplayName & s)
            _SearchDialogGUID.Items.Add(myD.Id)
        Next

        'dialog laden
        Dim sId As String
        For Each myD In myCab.GetDialogInfosFromDialogsRelation.Dialog
            ' Only result-list dialogs are offered for the info box. An id such as "i_abc" (prefix
            ' compared without case) is stored as "abc", so saved IDialog values hold the
            ' shortened id.
            If myD.Type = DialogTypes.ResultList Then
                s = ""
                If myD.IsDefault Then
                    s = " (Standard)"
                End If
                _IDialogs.Items.Add(myD.DisplayName & s)
                sId = myD.Id
                If sId.StartsWith("i_", StringComparison.InvariantCultureIgnoreCase) Then
                    sId = sId.Substring(2)
                End If
                _IDialogGUID.Items.Add(sId)
            End If
        Next
        'Richtig aber es fehlt der Resultlist dialog!

        For Each myD In myCab.GetDialogInfosFromStoresRelation.Dialog
            s = ""
            If myD.IsDefault Then
                s = " (Standard)"
            End If
            ' Store dialogs are appended after the search dialogs in the tree-dialog list, so that
            ' list holds both kinds, and they also fill the store-dialog list.
            _Dialogs.Items.Add(myD.DisplayName & s)
            _DialogGUID.Items.Add(myD.Id)
            _SDialogs.Items.Add(myD.DisplayName & s)
            _SDialogGUID.Items.Add(myD.Id)
        Next
    End Sub

    ''' <summary>
    ''' Keeps each file-property combo and its "DB" partner on the same index. The partner is found
    ''' by control name in _FilePropsGroup. TrimEnd strips every trailing uppercase D and B
    ''' character, not just the suffix, so this pairing works only while a base name does not end in
    ''' one of those letters. The partner's own handler then sets this combo to the index it already
    ''' has, which raises no further event.
    ''' </summary>
    Private Sub ComboChanged(sender As System.Object, e As System.EventArgs) Handles _PropType.SelectedIndexChanged, _PropSize.SelectedIndexChanged, _PropAccess.SelectedIndexChanged, _PropMod.SelectedIndexChanged, _PropCreate.SelectedIndexChanged, _PropPath.SelectedIndexChanged, _PropCreateDB.SelectedIndexChanged, _PropModDB.SelectedIndexChanged, _PropPathDB.SelectedIndexChanged, _PropAccessDB.SelectedIndexChanged, _PropSizeDB.SelectedIndexChanged, _PropTypeDB.SelectedIndexChanged, _PropFolderDB.SelectedIndexChanged, _PropFolder.SelectedIndexChanged
        If sender.name.ToString.EndsWith("DB") = True Then
            Dim partner As ComboBox = _FilePropsGroup.Controls.Item(sender.name.ToString.TrimEnd("DB".ToCharArray))
            Dim changed As ComboBox = sender
            partner.SelectedIndex = changed.SelectedIndex
        Else
            Dim partner As ComboBox = _FilePropsGroup.Controls.Item(sender.name & "DB")
            Dim changed As ComboBox = sender
            partner.SelectedIndex = changed.SelectedIndex
        End If
    End Sub

    ''' <summary>
    ''' Does the same pairing for the combos in _MiscPropGroup.
    ''' </summary>
    Private Sub ComboChangedMisc(sender As System.Object, e As System.EventArgs) Handles _propRandomDB.SelectedIndexChanged, _propRandom.SelectedIndexChanged
        If sender.name.ToString.EndsWith("DB") = True Then
            Dim partner As ComboBox = _MiscPropGroup.Controls.Item(sender.name.ToString.TrimEnd("DB".ToCharArray))
            Dim changed As ComboBox = sender
            partner.SelectedIndex = changed.SelectedIndex
        Else
            Dim partner As ComboBox = _MiscPropGroup.Controls.Item(sender.name & "DB")
            Dim changed As ComboBox = sender
            partner.SelectedIndex = changed.SelectedIndex
        End If
    End Sub

    ''' <summary>
    ''' bClicked must be set before Close so that FormClosing disposes without asking to save.
    ''' </summary>
    Private Sub _ButtonCancel_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonCancel.Click
        bClicked = True
        If Not fMain.CurrentConf Is Nothing Then
            fMain.myConfs.Add(fMain.CurrentConf)
        End If
        Me.Close()
    End Sub

    Private Sub _ButtonSave_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonSave.Click
        SaveSettings()
    End Sub
    ''' <summary>
    ''' Builds a fresh config from the controls and checks it in a fixed order: performance mode
    ''' needs an extension field (failing this also clears the checkbox), then a cabinet, a name, at
    ''' least one tree level, a tree dialog, an info-box dialog, and a store dialog when the store
    ''' mask is shown, and finally a name not yet used in fMain.myConfs. Only the first failed check
    ''' is reported. On success, it either appends the config and closes, or returns True when
    ''' bStayOpen is set. Every other path returns the default False.
    ''' </summary>
    Private Function SaveSettings(Optional bStayOpen As Boolean = False) As Boolean
        Dim myConfig As New fMain.myConfig
        myConfig.FileName = _FileNameDB.Text
        myConfig.GUID = Me._GUID.Text
        myConfig.Name = _Name.Text
        myConfig.StoreMask = _ShowStoreMask.Checked
        myConfig.ShowDeleteEmptyCheckbox = _ShowDeleteEmptyCheckbox.Checked
        myConfig.TifAsPdf = _ShowTifAsPDF.Checked
        myConfig.Tree = _TreeText.Text
        myConfig.URL = _URL.Text
        myConfig.Selectiv = _Selectiv.Checked
        myConfig.ShowCheckedOut = _ShowCheckedOut.Checked

        myConfig.showEmptyFolders = _ShowEmptyFolders.Checked
        myConfig.TreeDialog = _DialogGUID.Text
        myConfig.SearchDialog = _SearchDialogGUID.Text
        myConfig.IDialog = _IDialogGUID.Text
        myConfig.SDialog = _SDialogGUID.Text
        myConfig.Columns = _ColumnText.Text
        myConfig.ColumnsText = _ColumnTypeText.Text
        myConfig.ColumnFormats = _ColumnType.Text
        myConfig.VersionNumber = _VersionNumberDB.Text
        myConfig.SelectivFrom = _BranchSelText.Text
        myConfig.SelectivField = _BranchSel.Text
        myConfig.Win7Thumbs = _Win7Thumbs.Checked
        myConfig.firstVersion = _firstVersion.Text
        myConfig.newFolderPerm = _NewFolderPerm.Checked
        myConfig.autoCheckOut = _AutoCheckout.Checked
        myConfig.bHideSystem = _hideSystem.Checked
        myConfig.ExtensionField = _perfExtText.Text
        myConfig.AnnotationField = _perfAnnoText.Text
        myConfig.bTurboMode = _enableTurbo.Checked

        Dim myDefaultClick As Integer
        ' Converts the list index into the stored action code; LoadConfig reverses this. With no
        ' selection (−1), the code stays 0.
        Select Case _defaultClick.SelectedIndex
            Case 0
                myDefaultClick = 6
            Case 1
                myDefaultClick = 0
            Case 2
                myDefaultClick = 1
            Case 3
                myDefaultClick = 5
        End Select
        myConfig.defaultClick = myDefaultClick
        myConfig.propAccess = _PropAccessDB.Text
        myConfig.propCreate = _PropCreateDB.Text
        myConfig.propExt = _PropTypeDB.Text
        myConfig.propFolder = _PropFolderDB.Text
        myConfig.propMod = _PropModDB.Text
        myConfig.propSize = _PropSizeDB.Text
        myConfig.propPath = _PropPathDB.Text
        myConfig.propRandom = _propRandomDB.Text

        myConfig.UseDocuwareDialogs = _UseDocuwareDialogs.Checked
        myConfig.DocuwareWebbasketName = _DocuwareWebbasketName.Text

        ' This check runs before all the others. Clearing the checkbox also disables both
        ' performance panels through its CheckedChanged handler.
        If myConfig.bTurboMode And myConfig.ExtensionField = "" Then
            If isoLang = 1 Then
                MessageBox.Show("To activate the performance mode, please assign the extension to a DocuWare field", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("Um den Performance Modus zu aktivieren, weisen Sie bitte die Dateierweiterung einem DocuWare Feld zu", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            myConfig.bTurboMode = False
            _enableTurbo.Checked = False
        Else
            If myConfig.GUID = "" Then
                If isoLang = 1 Then
                    MessageBox.Show("Please select a file cabinet", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Bitte wählen Sie ein Archiv aus", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Else
                If myConfig.Name = "" Then
                    If isoLang = 1 Then
                        MessageBox.Show("Please enter a name for the configuration", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        MessageBox.Show("Bitte geben Sie einen Namen für die Konfiguration ein", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                Else
                    If myConfig.Tree = "" Then
                        If isoLang = 1 Then
                            MessageBox.Show("You mustchoose at least one branch", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Else
                            MessageBox.Show("Sie müssen mindestens eine Ebene festlegen", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    Else
                        If myConfig.TreeDialog = "" Then
                            If isoLang = 1 Then
                                MessageBox.Show("Please select as dialog for the treestructure", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Else
                                MessageBox.Show("Bitte wählen Sie einen Archiv Dialog für die Baumstruktur aus", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If
                        Else
                            If myConfig.IDialog = "" Then
                                If isoLang = 1 Then
                                    MessageBox.Show("Please select a dialog for the infobox", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else
                                    MessageBox.Show("Bitte wählen Sie einen Infobox Dialog aus", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                            Else
                                ' A store dialog is required only while the store mask option is
                                ' checked.
                                If myConfig.SDialog = "" And myConfig.StoreMask = True Then
                                    If isoLang = 1 Then
                                        MessageBox.Show("Please select a storage dialog", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Else
                                        MessageBox.Show("Bitte wählen Sie einen Ablage Dialog aus", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If
                                Else
                                    ' nun check ob der name bereits besteht:
                                    Dim myTemp As fMain.myConfig
                                    Dim gefunden As Boolean = False
                                    ' Names are compared in lower case, so "Archive" and "ARCHIVE"
                                    ' count as the same name.
                                    For Each myTemp In fMain.myConfs
                                        If myTemp.Name.ToLower = myConfig.Name.ToLower Then
                                            If isoLang = 1 Then
                                                MessageBox.Show("The name is already being used by another configuration", "Error saving settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            Else
                                                MessageBox.Show("Der Name wird bereits für eine andere Konfiguration verwendet", "Fehler beim Speichern der Einstellungen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            End If
                                            gefunden = True
                                            Exit For
                                        End If
                                    Next
                                    If Not gefunden Then
                                        ' _btnSet_Click passes True to run only the validation:
                                        ' the config is neither added nor is the form closed.
                                        If Not bStayOpen Then
                                            fMain.myConfs.Add(myConfig)
                                            bClicked = True
                                            Me.Close()
                                        Else
                                            Return True
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Requires a URL starting with "http", compared without case, so "https" also passes. It asks
    ''' for a document id, with "1" as the default, and opens the URL with "&amp;did=" plus the
    ''' escaped id; for example, "12 3" becomes "12%203". The URL must therefore already contain a
    ''' query string. An empty answer, as from a cancelled input box, opens nothing.
    ''' </summary>
    Private Sub _TestURL_Click(sender As System.Object, e As System.EventArgs) Handles _TestURL.Click
        If _URL.TextLength = 0 Then
            If isoLang = 1 Then
                MessageBox.Show("Please enter a URL for the integration", "WebClient Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("Bitte geben Sie erst eine URL für die Integration ein", "WebClient Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            If Not _URL.Text.StartsWith("http", StringComparison.CurrentCultureIgnoreCase) Then
                If isoLang = 1 Then
                    MessageBox.Show("The URL you entered is not a valid URL", "WebClient Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Sie haben keine gültige URL eingegeben", "WebClient Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Else
                Dim DID As String
                If isoLang = 1 Then
                    DID = InputBox("Please enter a existing DOCID", "WebClient Test", "1")
                Else
                    DID = InputBox("Bitte geben Sie eine beliebige DOCID ein", "WebClient Test", "1")
                End If
                If Not DID = "" Then
                    Telmevio.Common.Win32.ShellExecute(_URL.Text & "&did=" & Uri.EscapeDataString(DID))
                End If
            End If
        End If

    End Sub

    Private Sub _URLBuilder_Click(sender As System.Object, e As System.EventArgs) Handles _URLBuilder.Click
        ' Opens the URL builder modally through its default form instance.
        fURL.ShowDialog()
    End Sub
    Private Sub _ShowStoreMask_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles _ShowStoreMask.CheckedChanged, _ShowDeleteEmptyCheckbox.CheckedChanged

    End Sub
    ''' <summary>
    ''' Each visible dialog combo moves its hidden id combo to the same index; SaveSettings reads
    ''' the id combo's text.
    ''' </summary>
    Private Sub _IDialogs_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _IDialogs.SelectedIndexChanged
        _IDialogGUID.SelectedIndex = _IDialogs.SelectedIndex
    End Sub
    Private Sub _Dialogs_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _Dialogs.SelectedIndexChanged
        _DialogGUID.SelectedIndex = _Dialogs.SelectedIndex
    End Sub
    Private Sub _SearchDialogs_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _SearchDialogs.SelectedIndexChanged
        _SearchDialogGUID.SelectedIndex = _SearchDialogs.SelectedIndex
    End Sub
    Private Sub _SDialogs_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _SDialogs.SelectedIndexChanged
        _SDialogGUID.SelectedIndex = _SDialogs.SelectedIndex
    End Sub

    ''' <summary>
    ''' Marks column mode so that a later double-click on the available fields adds a column.
    ''' </summary>
    Private Sub _ButtonAddCol_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonAddCol.Click
        bColumn = True
        addToColumn()
    End Sub
    ''' <summary>
    ''' Unlike the tree, this removes the selected column, not the last one. With no selection the
    ''' index is −1, the list indexer throws, and the empty Catch leaves everything unchanged. The
    ''' removed entries are appended to the end of the available lists, and the three column strings
    ''' are rebuilt as in addToColumn.
    ''' </summary>
    Private Sub _ButtonRemoveCol_Click(sender As System.Object, e As System.EventArgs) Handles _ButtonRemoveCol.Click
        bColumn = True
        Try
            If _ColumnView.Items.Count = 0 Then
                Exit Sub
            End If
            Dim i As Integer = _ColumnView.SelectedIndex
            _ArchivFields.Items.Add(_ColumnView.Items(i).ToString.Trim)
            _ArchivFieldsDB.Items.Add(_ColumnViewDB.Items(i).ToString.Trim)
            _ArchivFieldsDBType.Items.Add(_ColumnViewDBType.Items(i).ToString.Trim)
            _ColumnView.Items.RemoveAt(i)
            _ColumnViewDB.Items.RemoveAt(i)
            _ColumnViewDBType.Items.RemoveAt(i)
            Dim sb As New StringBuilder
            For i = 0 To _ColumnViewDB.Items.Count - 1
                sb.Append((_ColumnViewDB.Items.Item(i).ToString.Trim & ","))
            Next
            _ColumnText.Text = sb.ToString.TrimEnd(",".ToCharArray)
            Dim sb2 As New StringBuilder
            For i = 0 To _ColumnViewDBType.Items.Count - 1
                sb2.Append((_ColumnViewDBType.Items.Item(i).ToString.Trim & ","))
            Next
            _ColumnType.Text = sb2.ToString.TrimEnd(",".ToCharArray)
            Dim sb3 As New StringBuilder
            For i = 0 To _ColumnViewDBType.Items.Count - 1
                sb3.Append((_ColumnView.Items.Item(i).ToString.Trim & ","))
            Next
            _ColumnTypeText.Text = sb3.ToString.TrimEnd(",".ToCharArray)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _ColumnView_DoubleClick(sender As Object, e As System.EventArgs) Handles _ColumnView.DoubleClick
        Try
            ' With nothing selected, a double-click removes the last column.
            If _ColumnView.SelectedIndex = -1 Then
                _ColumnView.SelectedIndex = _ColumnView.Items.Count - 1
            End If
            _ButtonRemoveCol_Click(sender, e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A version number is offered only while a file name field is set. Clearing the text selects
    ''' the blank first entry, whose handler moves the DB combo to its blank entry too, so no
    ''' version field is saved.
    ''' </summary>
    Private Sub _FileName_TextChanged(sender As System.Object, e As System.EventArgs) Handles _FileName.TextChanged
        If _FileName.Text = "" Then
            _VersionNumber.Text = ""
            _VersionNumber.Enabled = False
            _firstVersion.Enabled = False

        Else
            _VersionNumber.Enabled = True
            _firstVersion.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Stores the DB names from the chosen level down to the deepest one. For tree levels A, B and
    ''' C, choosing B (index 1) gives "B,C". The branch list holds the tree's display names at the
    ''' same indexes as _TreeViewDB.
    ''' </summary>
    Private Sub _BranchSel_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _BranchSel.SelectedIndexChanged
        Dim i As Integer

        _BranchSelText.Text = ""
        Dim sb As New StringBuilder
        For i = _BranchSel.SelectedIndex To _TreeViewDB.Items.Count - 1
            sb.Append((_TreeViewDB.Items.Item(i).ToString.Trim & ","))
        Next
        _BranchSelText.Text = sb.ToString.Trim.TrimEnd(","c)
    End Sub

    ''' <summary>
    ''' Fills the extension field of existing documents. It first validates the form through
    ''' SaveSettings(True) without saving, then queries the cabinet's first search dialog for
    ''' documents whose extension field is EMPTY(). After the user confirms, it writes a lower-case
    ''' extension into each document that still has no value. Returns inside the Try still pass
    ''' through Finally, which enables the button again.
    ''' </summary>
    Private Sub _btnSet_Click(sender As System.Object, e As System.EventArgs) Handles _btnSet.Click
        If SaveSettings(True) = False Then
            Return
        End If
        _btnSet.Enabled = False
        Try
            Dim sPropname As String = _perfExtText.Text
            Dim bField As Boolean = False
            Dim bPDf As Boolean = _ShowTifAsPDF.Checked
            Dim stGUID As String = Me._GUID.Text
            Dim myCabinet As DocuWare.Platform.ServerClient.FileCabinet = DocuWare.Platform.ServerClient.ServiceConnectionExtensions.GetFileCabinet(fMain.serviceCon, stGUID)
            Dim query As New DocuWare.Platform.ServerClient.DialogExpression
            query.Operation = DocuWare.Platform.ServerClient.DialogExpressionOperation.And
            query.Condition = New List(Of DialogExpressionCondition)
            query.Condition.Add(DocuWare.Platform.ServerClient.DialogExpressionCondition.Create(sPropname, "EMPTY()"))
            ' The first request asks for up to 99 hits; the total in Count decides whether a
            ' second, complete request follows.
            query.Count = 99
            query.SortOrder = New List(Of DocuWare.Platform.ServerClient.SortedField)
            Dim myDialogInfos = myCabinet.GetDialogInfosFromSearchesRelation()
            Dim myDialog = myDialogInfos.Dialog.Item(0).GetDialogFromSelfRelation()
            Dim queryresult = myDialog.Query.PostToDialogExpressionRelationForDocumentsQueryResult(query)
            Dim iTotal As Integer = queryresult.Count.Value
            ' The first answer holds one page; all hits are asked for, so that every document is updated.
            If queryresult.Items.Count < iTotal Then query.Count = iTotal : queryresult = myDialog.Query.PostToDialogExpressionRelationForDocumentsQueryResult(query)

            Dim msg As String = IIf(isoLang = 1, "You are about to update " & iTotal & " documents. This Operation can take very long depending on the number of documents that will be updated. Do you really want to start the process?", "Sind dabei " & iTotal & " Dokumente zu aktualisieren. Dies kann abhängig von der Anzahl an Dokumenten sehr lange dauern. Wollen Sie den Vorgang jetzt starten?")
            ' The second button, Cancel, is the default, so pressing Enter does not start the
            ' update.
            Dim dResult As DialogResult = MessageBox.Show(msg, "ArchivExplorer", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)

            If dResult = Windows.Forms.DialogResult.Cancel Then
                Return
            End If

            Dim loop1 As Integer
            If iTotal > 0 Then
                ' The progress bar counts every hit, including skipped documents. Me.Refresh
                ' repaints because the loop runs on the UI thread.
                ProgressBar1.Maximum = iTotal
                _progLabel.Text = "0 / " & iTotal
                ProgressBar1.Value = 0

                Dim doc As DocuWare.Platform.ServerClient.Document
                For loop1 = 0 To iTotal - 1
                    Try
                        ProgressBar1.Value += 1
                        _progLabel.Text = ProgressBar1.Value & " / " & iTotal
                        Me.Refresh()
                        doc = queryresult.Items.Item(loop1)
                        If doc Is Nothing Then
                        Else
                            ' A document without sections is skipped. Exit Try leaves only the
                            ' inner Try, so the loop goes on with the next document.
                            If doc.Sections.Count = 0 Then
                                Exit Try
                            End If
                            ' Takes the text after the first dot of the first section's name:
                            ' "scan.page.tif" gives "page". A name without a dot throws here, and
                            ' the outer Catch skips that document.
                            Dim ext As String = Split(doc.Sections(0).OriginalFileName, ".")(1)
                            Dim fieldsize As Long = 0

                            Dim bOther As Boolean = False
                            ' For several sections, the extension becomes "zip" if any section is
                            ' not an image. For example, "a.tif" and "b.docx" give zip, while
                            ' "a.tif" and "b.jpg" give "pdf" when TIFF is shown as PDF and "tif"
                            ' otherwise. With no dot, InStrRev returns 0 and Mid compares the
                            ' whole name.
                            If doc.Sections.Count > 1 Then
                                Dim bMulti As Boolean = False
                                If doc.Sections.Count > 1 Then
                                    For Each sec As DocuWare.Platform.ServerClient.Section In doc.Sections
                                        If (Not Mid(sec.OriginalFileName, InStrRev(sec.OriginalFileName, ".") + 1).ToUpper.Contains("TIF") And Not Mid(sec.OriginalFileName, InStrRev(sec.OriginalFileName, ".") + 1).ToUpper = "JPG") And Not Mid(sec.OriginalFileName, InStrRev(sec.OriginalFileName, ".") + 1).ToUpper = "BMP" And Not Mid(sec.OriginalFileName, InStrRev(sec.OriginalFileName, ".") + 1).ToUpper = "GIF" Then
                                            bMulti = True
                                            Exit For
                                        End If
                                    Next
                                Else
                                    For Each sec As DocuWare.Platform.ServerClient.Section In doc.Sections

                                        If (Not Mid(sec.OriginalFileName, InStrRev(sec.OriginalFileName, ".") + 1).ToUpper.Contains("TIF")) Then
                                            bMulti = True
                                            Exit For
                                        End If

                                    Next
                                End If


                                If bMulti = True Then
                                    ext = "zip"
                                Else
                                    If bPDf Then
                                        ext = "pdf"
                                    Else
                                        ext = "tif"
                                    End If
                                End If
                            Else
                                ' With one section, any extension containing "TIF" becomes "pdf"
                                ' when the PDF option is set. Otherwise "DWTIFF" in any case is
                                ' replaced by "tif", and other extensions are kept as they are.
                                If bPDf And ext.ToUpper.Contains("TIF") Then
                                    ext = "pdf"
                                Else
                                    ext = Replace(ext, "DWTIFF", "tif", 1, -1, CompareMethod.Text)
                                End If
                            End If

                            Dim fieldValue As String = ""
                            ' A failed read counts as an empty value, so the field is then
                            ' written. Documents that already have a value are left unchanged.
                            Try
                                fieldValue = doc.GetDocumentIndexFieldsFromFieldsRelation.Item(sPropname).ToString
                            Catch ex2 As Exception
                            End Try
                            If fieldValue = "" Then
                                Try
                                    Dim editField2 As New DocuWare.Platform.ServerClient.DocumentIndexFields()
                                    editField2.Field = New List(Of DocuWare.Platform.ServerClient.DocumentIndexField)
                                    editField2.Field.Add(DocuWare.Platform.ServerClient.DocumentIndexField.Create(sPropname, ext.ToLower))
                                    ' Only the extension field is sent. A rejected update is
                                    ' ignored, and the loop continues with the next document.
                                    doc.PutToFieldsRelationForDocumentIndexFields(editField2)
                                Catch ex3 As Exception
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                Next
                doc = Nothing

            End If
            myCabinet = Nothing
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            MessageBox.Show(ex.Message, "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            _btnSet.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' The DB combo follows by index, and its DB name goes into the text box that SaveSettings
    ''' stores as ExtensionField and _btnSet_Click queries.
    ''' </summary>
    Private Sub _perfExtCbx_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles _perfExtCbx.SelectedIndexChanged
        _perfExtDBcbx.SelectedIndex = _perfExtCbx.SelectedIndex
        _perfExtText.Text = _perfExtDBcbx.SelectedItem.ToString
    End Sub
    ''' <summary>
    ''' Both performance panels follow the checkbox. SaveSettings rejects an enabled checkbox that
    ''' has no extension field.
    ''' </summary>
    Private Sub _enableTurbo_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles _enableTurbo.CheckedChanged
        _PanelPerformanceSetting.Enabled = _enableTurbo.Checked
        If _enableTurbo.Checked Then
            _PanelUpdate.Enabled = True
        Else
            _PanelUpdate.Enabled = False
        End If
    End Sub

End Class
