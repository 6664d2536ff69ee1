' Code-behind of Default.aspx: gives the code-entry control a ClientLicense made from the
' appSettings in web.config; the control's result switches the Install button.
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected WithEvents CodeEntry As WebCodeEntryControl
    Protected WithEvents InstallButton As Button
    Protected Result As Label

    Private Sub DefaultPage_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim s = ConfigurationManager.AppSettings
        CodeEntry.ClientLicense = New ClientLicense(s("AppName"), s("AppPassword"), s("PublicKey"))
    End Sub

    Private Sub CodeEntry_LicenseCodeEntered(sender As Object, e As CodeEntryEventArgs) Handles CodeEntry.LicenseCodeEntered
        InstallButton.Enabled = e.IsValid
    End Sub

    Private Sub InstallButton_Click(sender As Object, e As EventArgs) Handles InstallButton.Click
        Result.Text = "Installation code: " & CodeEntry.InstallCode
    End Sub
End Class
