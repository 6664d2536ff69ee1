''' <summary>
''' A SOAP client proxy for a licensing web service. Each public method packs its arguments, in
''' signature order, into an object array and passes them to the inherited Invoke with the operation
''' name. Invoke sends them as a wrapped, literal document message and returns the reply as an
''' object array. Element 0 holds the return value, and later elements hold the ByRef parameters in
''' declaration order, which the method copies back to the caller. The endpoint comes from the
''' inherited Url property.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="ActivatorSoap", [Namespace]:="http://licenseserver.ralnorix.com/")> _
Public Class ActivationCaller
	Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

	''' <summary>
	''' The action and namespaces must match the server's contract exactly. Byte arrays marked
	''' base64Binary travel as base64 text elements.
	''' </summary>
	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/Activate", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function Activate(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
		' ActivationResult is ByRef, so its current value is sent with the request as well as read
		' back from the reply.
		Dim results() As Object = Me.Invoke("Activate", New Object() {AppName, datastream, symmetrickey, ActivationResult})
		' results(1) is the reply's value for ActivationResult, written back into the caller's
		' variable.
		ActivationResult = CType(results(1), SigningResults)
		Return CType(results(0), Byte())
	End Function

	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/Update", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function Update(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
		' Invoke maps values by position, so this array must follow the parameter order of the
		' signature.
		Dim results() As Object = Me.Invoke("Update", New Object() {AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData})
		ActivationResult = CType(results(1), SigningResults)
		' ExtraInstallData is ByVal and so does not appear in the reply. That leaves return,
		' ActivationResult and PluginResult at indexes 0, 1 and 2.
		PluginResult = CType(results(2), Integer)
		Return CType(results(0), Byte())
	End Function

	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/Activate2", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function Activate2(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
		' Same shape as Update, but it calls the Activate2 operation.
		Dim results() As Object = Me.Invoke("Activate2", New Object() {AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData})
		ActivationResult = CType(results(1), SigningResults)
		PluginResult = CType(results(2), Integer)
		Return CType(results(0), Byte())
	End Function

	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/ClientPluginCall", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function ClientPluginCall(ByVal objectname As String, ByVal AppName As String, ByVal datastream As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
		' datastream is a String here, so it is sent as plain text rather than base64.
		Dim results() As Object = Me.Invoke("ClientPluginCall", New Object() {objectname, AppName, datastream})
		Return CType(results(0), Byte())
	End Function

	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/GetServerDate", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function GetServerDate(ByRef valid As Boolean) As System.DateTime
		Try
			' New Object(-1) {} is an empty array, since this operation takes no parameters.
			Dim results() As Object = Me.Invoke("GetServerDate", New Object(-1) {})
			' valid becomes True only after the call returns. If the cast below still throws, the
			' Catch block resets it to False.
			valid = True

			Return CType(results(0), System.DateTime)
		Catch ex As Exception
			' Any failure, whether network, SOAP fault or cast, is swallowed here. Callers must
			' test valid rather than the returned date.
			valid = False
			Return System.DateTime.MinValue
		End Try
	End Function

	<System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.ralnorix.com/LatestUpdate", RequestNamespace:="http://licenseserver.ralnorix.com/", ResponseNamespace:="http://licenseserver.ralnorix.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
	Public Function LatestUpdate(ByVal UniqueInstallGUID As String) As System.DateTime
		' Unlike GetServerDate, this method lets exceptions from Invoke or the cast reach the
		' caller.
		Dim results() As Object = Me.Invoke("LatestUpdate", New Object() {UniqueInstallGUID})
		Return CType(results(0), System.DateTime)
	End Function


End Class
