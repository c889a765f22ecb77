''' <summary>
''' Sets the password that protects the administration (General/CONFIDENT, read back by fLogin at
''' start). An empty password removes the protection.
''' </summary>
Public Class fLoginSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The language is read once, when the form is created; 1 selects the English texts and any
    ''' other value the German ones.
    ''' </summary>
    Dim isoLang As Byte = fMain.isoLang
    Friend WithEvents PasswordTextBox As New TextBox With {.UseSystemPasswordChar = True, .Location = New Point(12, 32), .Width = 260}
    Friend WithEvents OK As New Button With {.Text = "OK", .Location = New Point(116, 68)}
    ''' <summary>
    ''' Cancel has no click handler. Its DialogResult closes the modal dialog, and CancelButton also
    ''' maps Escape to it.
    ''' </summary>
    Friend WithEvents Cancel As New Button With {.Location = New Point(197, 68), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "ArchivExplorer"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(284, 103)
        Cancel.Text = IIf(isoLang = 1, "Cancel", "Abbrechen")
        Controls.Add(New Label With {.Text = IIf(isoLang = 1, "New password:", "Neues Passwort:"), .Location = New Point(12, 12), .AutoSize = True})
        Controls.AddRange(New Control() {PasswordTextBox, OK, Cancel})
        AcceptButton = OK
        CancelButton = Cancel
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click
        Dim myS As New Settings
        ' The text is stored under CONFIDENT in section General, encrypted with
        ' mCrypt.QuickEncrypt, and it is saved whatever it contains, including an empty box.
        myS.SaveSetting("CONFIDENT", mCrypt.QuickEncrypt(PasswordTextBox.Text), "General")
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
