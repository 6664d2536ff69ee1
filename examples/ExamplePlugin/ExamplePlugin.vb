Imports System.Collections.Specialized
Imports System.IO

''' <summary>
''' An example license server plug-in, named in the server's config file under ProvideServerData
''' ("ExamplePlugin.dll,ExamplePlugin.LicensePlugin"). It blocks an installation whose custom data
''' holds block=yes, returns the customer as server data, puts Seats into the install code's
''' certificate metadata, answers the command "codeguid" and offers diagnostics. Every call is
''' written as one line to the file named by the environment variable EXAMPLEPLUGIN_LOG, if set.
''' </summary>
Public Class LicensePlugin
    Implements IPlugin

    Friend Shared Sub Record(ParamArray parts() As String)
        Dim logFile As String = Environment.GetEnvironmentVariable("EXAMPLEPLUGIN_LOG")
        If logFile = "" Then Return
        SyncLock GetType(LicensePlugin)
            File.AppendAllText(logFile, String.Join("|", parts) & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>Found by name: what it returns goes into the certificate as ServerData (Base64).</summary>
    Public Function ProvideServerData(appname As String, uniqueInstallGuid As String, installCode As String, customData As StringDictionary) As Byte()
        Record("ProvideServerData", appname, installCode)
        Return Text.Encoding.UTF8.GetBytes("customer=" & customData("customer"))
    End Function

    Public Function PreviewCertificate(support As IPluginSupport, management As IManagement) As SigningResults Implements IPlugin.PreviewCertificate
        Record("PreviewCertificate", support.ApplicationName, support.InstallationCode, support.InstallationType.ToString())
        If support.CustomData IsNot Nothing AndAlso support.CustomData("block") = "yes" Then Return SigningResults.InvalidCode
        Return SigningResults.Success
    End Function

    Public Sub ProvideServerData2(support As IPluginSupport, management As IManagement) Implements IPlugin.ProvideServerData2
        Record("ProvideServerData2", support.ApplicationName, support.InstallationCode)
        If support.InstallationCode IsNot Nothing Then support.InstallCodeServerMetadata("Seats") = "5"
    End Sub

    Public Function ExternalCommand(support As IPluginSupport, management As IManagement) As Object Implements IPlugin.ExternalCommand
        Record("ExternalCommand", support.ApplicationName, support.ExternalPluginCommandOrGUID, support.InstallationCode)
        If support.ExternalPluginCommandOrGUID = "codeguid" Then Return support.InstallCodeToCodeGUID(support.InstallationCode)
        Return Nothing
    End Function

    Public Sub InstallationCodesCreated(support As IPluginSupport, management As IManagement, codes() As String) Implements IPlugin.InstallationCodesCreated
        Record("InstallationCodesCreated", support.ApplicationName, String.Join(",", codes))
    End Sub

    Public ReadOnly Property DiagnosticInfoAvailable As Boolean Implements IPlugin.DiagnosticInfoAvailable
        Get
            Return True
        End Get
    End Property

    Public Function ProvideDiagnosticInfo(appname As String, management As IManagement) As String Implements IPlugin.ProvideDiagnosticInfo
        Return "ExamplePlugin serves " & appname
    End Function
End Class

''' <summary>
''' An example notify object, named in the server's config file under LicenseDataNotify
''' ("ExamplePlugin.dll,ExamplePlugin.LicenseNotify"): told of each registration.
''' </summary>
Public Class LicenseNotify
    Implements ILicenseDataEntry

    Public Sub LicenseDataEntered(code As String, entryType As DataEntryTypes) Implements ILicenseDataEntry.LicenseDataEntered
        LicensePlugin.Record("LicenseDataEntered", code, entryType.ToString())
    End Sub
End Class
