Imports System.Text

Public Class fURL

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        BuildUrl()
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Me.Close()

    End Sub

    Private Sub BuildUrl()

        'Bei Server melden
        Dim sbUrl As New StringBuilder

        ' A login in the URL goes over HTTPS, unless the server is given with its scheme.
        If Not _Server.Text.Contains("://") Then sbUrl.Append(If(fMain._UseWinAuth.Checked, "http://", "https://"))
        sbUrl.Append(_Server.Text)
        sbUrl.Append("/")
        sbUrl.Append("DWWebClient") 'DocuColor oder DWWebClient
        sbUrl.Append("/")
        If fMain._UseWinAuth.Checked = True Then
            sbUrl.Append("NTLM/")
        End If
        sbUrl.Append("Integration.aspx?")
        sbUrl.Append("i=" & _Integration.Text)
        sbUrl.Append("&p=V")
        sbUrl.Append("&rl=" & _RLID.Text)

        If fMain._UseWinAuth.Checked = False Then
            Dim sLogin As String = "User=" & fMain._User.Text & vbLf & "Pwd=" & fMain._Pass.Text
            sLogin = Uri.EscapeDataString(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sLogin)))
            sbUrl.Append("&lc=" & sLogin)
        End If

        fDetails._URL.Text = sbUrl.ToString

    End Sub

End Class
