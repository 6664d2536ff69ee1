Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Text
Imports Ralnorix.MachineLicense20

<Assembly: WebResource("Ralnorix.WebCodeEntry.webcodefunctions.js", "text/javascript")>

<ToolboxData("<{0}:WebCodeEntryControl runat=server></{0}:WebCodeEntryControl>")> _
Public Class WebCodeEntryControl
    Inherits CompositeControl
    Implements ICallbackEventHandler

    Public Event LicenseCodeEntered(sender As Object, e As CodeEntryEventArgs)

    Private Sub WebCodeEntryControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The key check stops a second instance from including the script twice. That script
        ' supplies the wce_ handlers attached to the boxes.
        If Not Page.ClientScript.IsClientScriptIncludeRegistered("wceTextHandlers") Then
            Page.ClientScript.RegisterClientScriptInclude("wceTextHandlers", Page.ClientScript.GetWebResourceUrl(GetType(WebCodeEntryControl), "Ralnorix.WebCodeEntry.webcodefunctions.js"))
        End If

        ' Registered once per page, so several instances share one wce_Validate function.
        If Not Page.ClientScript.IsClientScriptBlockRegistered("wce_Validate") Then
            Dim jsCodeValidationFunctionScript As String
            ' Here we do the AJAX bit. We define the function for JavaScript to call back. 
            '
            Dim functionArgument = Page.ClientScript.GetCallbackEventReference("context", "code", "CodeValidated", "context", Nothing, True)

            jsCodeValidationFunctionScript = ""
            jsCodeValidationFunctionScript &= "function wce_Validate(code, context)" &
                "{" & functionArgument & "; }"

            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "wce_Validate", jsCodeValidationFunctionScript, True)
        End If

        If Page.IsPostBack Then

            'Here we figure out if the code has been entered when the license control
            'changes from false to true and vice versa since that indicates the user has
            'something useful, meaning either the complete code was entered and we can check it.

            priorcode = ViewState("currentcode")
            currentcode = GetCode()
            ViewState("currentcode") = GetCode()

            ' ViewState keeps the last posted code, so the event fires only when the text
            ' changes. Reaching 26 characters verifies the code, and leaving 26 disables the
            ' button. Changes between two shorter lengths raise nothing. VB compares Nothing
            ' as equal to "", so a missing ViewState entry on the first postback counts as
            ' empty.
            If priorcode <> currentcode Then
                'We clicked on a button to enter the code
                If (currentcode.Length = 26) Then
                    ' Without a licence the code cannot be checked, so it is reported with
                    ' different arguments rather than as verified.
                    If (Not (m_License Is Nothing)) Then
                        'Raise the event if all twenty six characters have been enterned
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, m_License.VerifyInstallationCode(GetCodeDashed(currentcode))))
                    Else
                        'No client license to check against. So treat this differently.
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                    End If

                ElseIf (priorcode IsNot Nothing AndAlso priorcode.Length = 26) Then
                    'We a complete code but something has changed it.
                    'Raise event to disable it.
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If
            End If
        End If

        ' Rendered on the outer tag so the browser side knows which control to toggle. An
        ' empty value adds nothing.
        If EnableControl <> "" Then
            Attributes.Add("EnableControl", EnableControl)
        End If

    End Sub


    ' We could use LiteralControl but literal makes for better designer behavior
    Protected Overrides Sub CreateChildControls()
        Dim i As Integer

        For i = 0 To 5
            Dim tbctl As New TextBox
            ' last box is two fewer characters
            If i = 5 Then
                tbctl.Width = 25
            Else
                tbctl.Width = 55
            End If

            ' this is the bastard child of the conversation between MS and Netscape.
            ' Let's be weakly typed and really stupid about it.
            tbctl.Attributes.Add("onkeyup", "wce_onKeyUp(event);")
            tbctl.Attributes.Add("onkeydown", "wce_onKeyDown(event);")
            tbctl.Attributes.Add("oncontextmenu", "return wce_onContextMenu();")
            tbctl.Attributes.Add("onpaste", "wce_onContextPaste(event);")

            Controls.Add(tbctl)
            ' Dashes go between boxes only, so six boxes get five separators.
            If i < 5 Then
                Dim lit As New Literal
                lit.Text = "-"
                Controls.Add(lit)
            End If

            textcontrolarray.Add(tbctl)
        Next

        MyBase.CreateChildControls()

        For i = 0 To 5
            ' Fixed IDs tbctl1 to tbctl6 keep each posted value bound to the same box on every
            ' request.
            textcontrolarray.Item(i).ID = "tbctl" + CStr(i + 1)
        Next
    End Sub


    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property InstallCode() As String
        Get
            ' Callers get Nothing unless all 26 characters are present and verified.
            If (currentcode.Length <> 26) Then Return Nothing

            Dim fullcode As String
            fullcode = GetCodeDashed(currentcode)


            ' With no licence, any 26 characters are returned unchecked.
            If (Not (m_License Is Nothing)) Then
                If (Not m_License.VerifyInstallationCode(fullcode)) Then Return Nothing
            End If
            Return fullcode
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> Public Property ClientLicense() As ClientLicense
        Get
            Return m_License
        End Get
        Set(value As ClientLicense)
            m_License = value
        End Set
    End Property

    <Description("Control to enable/disable based on whether current code is valid"), Category("Licensing"), _
    TypeConverterAttribute(GetType(EnabledControlIDConverter))> Public Property EnableControl() As String
        Get
            Return m_LinkedControl
        End Get
        Set(value As String)
            m_LinkedControl = value
        End Set
    End Property

    Private Function GetCode() As String
        Dim code As New StringBuilder()
        Dim i As Integer
        For i = 0 To 5
            code.Append(textcontrolarray.Item(i).Text)
        Next

        Return code.ToString()
    End Function

    ''' <summary>
    ''' GetCodeDashed regroups the joined text by position, not by box. So 26 characters give
    ''' five groups of five plus one, e.g. "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z" (31 characters).
    ''' Any other length yields Nothing.
    ''' </summary>
    Private Function GetCodeDashed(ByVal code As String) As String
        If (code.Length <> 26) Then Return Nothing
        Dim i As Integer
        Dim fullcode As New StringBuilder()

        For i = 0 To 4
            fullcode.Append(code.Substring(i * 5, 5))
            fullcode.Append("-"c)
        Next
        fullcode.Append(code.Substring(25))
        Return fullcode.ToString
    End Function

    ' Retrieves the result of the server-side event handler successfully.
    Public Function GetCallbackResult() As String Implements ICallbackEventHandler.GetCallbackResult
        ' The dashed code goes back to the browser's CodeValidated only when it verifies
        ' against the licence, or when no licence is set at all.
        If ajaxcode <> "" AndAlso (Not (m_License Is Nothing)) AndAlso m_License.VerifyInstallationCode(ajaxcode) Then
            Return ajaxcode
        ElseIf (ajaxcode <> "" AndAlso (m_License Is Nothing)) Then
            Return ajaxcode
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The argument is the undashed text. Anything but 26 characters leaves ajaxcode Nothing,
    ''' so GetCallbackResult returns Nothing.
    ''' </summary>
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements ICallbackEventHandler.RaiseCallbackEvent
        ' eventArgument is in the format "inputvalue"
        ajaxcode = GetCodeDashed(eventArgument)
    End Sub

    Private priorcode As String
    Private currentcode As String = ""
    Private m_License As ClientLicense
    Private textcontrolarray As New List(Of TextBox)
    Private m_LinkedControl As String
    Private ajaxcode As String

End Class
