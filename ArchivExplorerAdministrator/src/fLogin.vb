''' <summary>
''' Login dialog that compares the typed password with the stored one and closes on a match, while
''' Cancel or a third wrong entry ends the whole application.
''' </summary>
Public Class fLogin

    ''' <summary>
    ''' A value of 1 selects English message texts; any other value selects German.
    ''' </summary>
    Dim isoLang As Byte = fMain.isoLang
    Friend sPassword As String
    Dim failedAttempts As Integer = 0

    Friend Sub New(ByVal sPass As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        BringToFront()

        sPassword = sPass

    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click

        ' The password is held encrypted in sPassword and decrypted on every click.
        If PasswordTextBox.Text <> mCrypt.QuickDecrypt(sPassword) Then

            MessageBox.Show(IIf(isoLang = 1, "The password is incorrect", "Das eingegebene Passwort ist falsch"), "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            failedAttempts += 1

            ' The count lives in this instance, so three wrong entries end the program.
            If failedAttempts = 3 Then
                MessageBox.Show(IIf(isoLang = 1, "You have entered the wrong password 3 times. Please try again later.", "Sie haben das Passwort 3 mal falsch eingegeben. Bitte versuchen Sie es später erneut"), "ArchivExplorer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End
            End If

        Else

            Close()

        End If

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click

        End

    End Sub

End Class
