Imports System.Configuration
Imports System.Web.Services

''' <summary>
''' The SOAP contract the client's ActivationCaller calls at activator.asmx. Each operation is
''' forwarded to a ServiceSupport made from the site's appSettings: ConnectionString,
''' ConnectionType ("sql", "oledb" or "odbc") and LocalIps. In its own namespace, so that the
''' name Activator (binding ActivatorSoap) leaves System.Activator to the rest of the server.
''' </summary>
Namespace Web

    <WebService(Namespace:="http://licenseserver.ralnorix.com/")>
    Public Class Activator
        Inherits WebService

        Private Shared Function Support() As ServiceSupport
            Dim settings = ConfigurationManager.AppSettings
            Return New ServiceSupport(settings("ConnectionString"), settings("ConnectionType"), settings("LocalIps"))
        End Function

        <WebMethod()>
        Public Function Activate(ByVal AppName As String, ByVal datastream() As Byte, ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults) As Byte()
            Return Support().RegisterLicense(AppName, datastream, symmetrickey, ActivationResult, 0)
        End Function

        <WebMethod()>
        Public Function Activate2(ByVal AppName As String, ByVal datastream() As Byte, ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As Byte()
            Return Support().RegisterLicense(AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData)
        End Function

        <WebMethod()>
        Public Function Update(ByVal AppName As String, ByVal datastream() As Byte, ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As Byte()
            Return Support().UpdateLicense(AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData)
        End Function

        <WebMethod()>
        Public Function ClientPluginCall(ByVal objectname As String, ByVal AppName As String, ByVal datastream As String) As Byte()
            Return Support().ClientPluginCall(objectname, AppName, datastream)
        End Function

        <WebMethod()>
        Public Function GetServerDate() As DateTime
            Return DateTime.Now
        End Function

        <WebMethod()>
        Public Function LatestUpdate(ByVal UniqueInstallGUID As String) As DateTime
            Return Support().LatestUpdate(UniqueInstallGUID)
        End Function
    End Class

End Namespace
