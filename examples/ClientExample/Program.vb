Imports System.Configuration
Imports System.Net.NetworkInformation
Imports Ralnorix.Dls

''' <summary>The network adapters' MAC addresses, as this caller's own system identifier.</summary>
Public Class MacAddressIdentifier
    Implements ISystemIdentifier
    ''' <summary>
    ''' Reported as this identifier's name alongside its values.
    ''' </summary>
    Public ReadOnly Property Name As String Implements ISystemIdentifier.Name
        Get
            Return "NICMAC"
        End Get
    End Property
    Public ReadOnly Property Values As String() Implements ISystemIdentifier.Values
        Get
            ' Gives one hex string per adapter address. An address made only of zeros, such as
            ' "000000000000", trims to an empty string and is dropped. Duplicates are removed, so
            ' two adapters sharing one address report it once.
            Return NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.GetPhysicalAddress().ToString()).Where(Function(s) s.Trim("0"c) <> "").Distinct().ToArray()
        End Get
    End Property
End Class

''' <summary>A window with a code-entry control bound to a ClientLicense made from App.config.</summary>
Public Module Program
    Public Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        ' An App.config key that is absent comes back as Nothing and is passed on unchanged.
        Dim license As New ClientLicense(settings("ApplicationName"), settings("Password"), settings("PublicKey"))
        license.LicenseServers = {settings("LicenseServer")}
        ' With the defaults excluded, the MAC identifier below is the only thing that ties the
        ' license to this machine.
        license.ExcludeDefaultSystemIdentifiers = True
        license.AdditionalSystemIdentifiers = {New MacAddressIdentifier()}
        license.TimerServerSettings = TimeServerOptions.Disable

        Dim form As New Form With {.Text = "License for " & license.ApplicationName, .Width = 520, .Height = 170}
        Dim entry As New CodeEntryControl With {.License = license, .Left = 10, .Top = 10, .Width = 480, .Height = 26}
        ' Starts with the result of verifying whatever license is already there, before any code
        ' is typed.
        Dim status As New Label With {.Left = 10, .Top = 50, .Width = 480, .Text = license.GetResultDescription(license.VerifyLicense(False))}
        ' Disabled until the entry control reports a valid code, so Install can only act on a code
        ' that passed the control's check.
        Dim install As New Button With {.Left = 10, .Top = 80, .Width = 120, .Text = "Install", .Enabled = False}
        AddHandler entry.LicenseCodeEntered, Sub(s, e)
                                                 install.Enabled = e.IsValid
                                                 status.Text = If(e.IsValid, "The code is valid.", "The code is not valid.")
                                             End Sub
        ' Installs the code currently in the entry control and shows the server's answer as text.
        AddHandler install.Click, Sub(s, e) status.Text = license.GetResultDescription(license.InstallLicense(entry.InstallCode, InstallationModes.SyncActivationRequired))
        form.Controls.AddRange({entry, status, install})
        ' Blocks until the window is closed.
        Application.Run(form)
    End Sub
End Module
