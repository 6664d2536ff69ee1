' Splits a 26-character license code across six WPF text boxes (five boxes of five characters,
' then one of one) and keeps the whole undashed code in the single string fulltext. The preview
' handlers catch keystrokes and apply each one to fulltext at the offset it maps to. SetText then
' spreads fulltext over the boxes again, and TextChanged and the paste paths reconcile the two
' through CheckText. Three flags coordinate this: settingtext makes CheckText return at once while
' SetText rewrites the boxes, settingcode stops CheckText treating its own edits as user edits,
' and pasting forces CheckText to raise the event. LicenseCodeEntered fires when the code becomes
' complete, or when a complete code loses a character.
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Text.RegularExpressions

Partial Public Class CodeEntryControlWPF
    Inherits UserControl

    ''' <summary>
    ''' Six boxes in on-screen order. ConnectEditContext fills them in New, so the properties and
    ''' ClearText can use them before the first Loaded.
    ''' </summary>
    Private textBoxes(5) As TextBox
    Private lines(4) As Line

    ''' <summary>
    ''' Undashed code, cut to at most 26 characters by SetText; after CheckText it equals the
    ''' concatenated box texts.
    ''' </summary>
    Private fulltext As String = ""

    Private licensing As ClientLicense
    Private enablepastevalue As Boolean = True
    ''' <summary>
    ''' While True, CheckText does not treat a difference between the boxes and fulltext as a user
    ''' edit, so it neither raises LicenseCodeEntered nor copies the boxes into fulltext.
    ''' </summary>
    Private settingcode As Boolean
    ''' <summary>
    ''' Makes CheckText raise LicenseCodeEntered even when the boxes already match fulltext, as they
    ''' do right after a paste has laid the code out.
    ''' </summary>
    Private pasting As Boolean
    ' This unusual event handling allows setting the text without triggering various events.
    Private settingtext As Boolean
    ''' <summary>
    ''' Five groups of five word characters and a final single one, dash-separated; joining the six
    ''' groups gives the 26-character undashed form kept in fulltext.
    ''' </summary>
    Private Const textregex As String = "(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w)"
    Public Event LicenseCodeEntered(ByVal Sender As Object, ByVal e As CodeEntryEventArgs)

    ' Pasting support
    Private DeliberateSetLicenseTime As Date = Now

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ConnectEditContext()
    End Sub

    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.Description("Licensing component to use for verification")> _
       Public Property License() As ClientLicense
        Get
            License = licensing
        End Get
        Set(ByVal value As ClientLicense)
            licensing = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
System.ComponentModel.DefaultValue(True), _
System.ComponentModel.Category("CodeEntry"), _
System.ComponentModel.Description("Enable pasting of license keys")> _
    Public Property EnablePaste() As Boolean
        Get
            EnablePaste = enablepastevalue
        End Get
        Set(ByVal value As Boolean)
            enablepastevalue = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
        System.ComponentModel.Description("Tooltip value"), _
        System.ComponentModel.Category("CodeEntry")> _
    Public Overloads Property ToolTip() As Object
        Get
            ToolTip = MyBase.ToolTip
        End Get
        Set(ByVal value As Object)
            ' Copies the tooltip to each of the six boxes so it appears over whichever box is
            ' hovered.
            Dim i As Integer = 0
            Do
                MyBase.ToolTip = value
                textBoxes(i).ToolTip = value
                i = i + 1
            Loop While i <= 5
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property InstallCode() As String
        Get
            ' Example: fulltext "ABCDEFGHIJKLMNOPQRSTUVWXYZ" yields
            ' "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z"; any other length yields Nothing.
            If fulltext.Length <> 26 Then Return Nothing
            Dim sb As New StringBuilder()
            For i As Integer = 0 To 4
                sb.Append(fulltext.Substring(i * 5, 5))
                sb.Append("-"c)
            Next
            sb.Append(fulltext.Substring(25))
            Dim result As String = sb.ToString()

            ' With a license object present, a complete but unverified code reads as Nothing;
            ' without one, any 26-character code is returned.
            If licensing IsNot Nothing AndAlso licensing.VerifyInstallationCode(result) = False Then
                Return Nothing
            End If

            Return result
        End Get
        Set(ByVal value As String)
            'This occurs if we were paste the last time and we're in the process of setting the value above.
            If Now.Subtract(DeliberateSetLicenseTime).TotalMilliseconds < 500 Then
                ' Any set within 500 ms of the last successful set is dropped, even a different
                ' value, and so is one in the first 500 ms after construction, because the
                ' timestamp starts at Now.
                Exit Property
            End If
            ' Pasting support
            Dim result As Text.RegularExpressions.MatchCollection
            ' Only the first match is used, so text around the code is ignored; \w also admits
            ' underscore and non-ASCII letters, which the keyboard path rejects.
            result = System.Text.RegularExpressions.Regex.Matches(value, textregex)

            If result.Count > 0 Then
                Dim groups As GroupCollection = result(0).Groups
                Dim groupvalue As String = groups(1).Value _
                    & groups(2).Value _
                    & groups(3).Value _
                    & groups(4).Value _
                    & groups(5).Value _
                    & groups(6).Value
                groups = Nothing

                ' settingcode, and settingtext inside SetText, keep the TextChanged-driven
                ' CheckText calls from raising an event here; the paste callers raise it
                ' afterwards through pasting.
                settingcode = True
                fulltext = groupvalue
                SetText()
                settingcode = False
                DeliberateSetLicenseTime = Now
            Else
                ' A value with no recognizable code empties the control.
                fulltext = ""
                SetText()
            End If


        End Set
    End Property

    <System.ComponentModel.Description("Clear text for this control"), System.ComponentModel.Browsable(False)> _
    Public Sub ClearText()
        Dim i As Integer

        ' settingcode keeps the CheckText calls from each Clear's TextChanged from raising an
        ' event or rewriting fulltext, so fulltext is reset explicitly below.
        settingcode = True
        For i = 0 To 5
            textBoxes(i).Clear()
        Next
        fulltext = ""
        settingcode = False

    End Sub

    Private Sub ConnectEditContext()
        Dim EditContextMenu As New ContextMenu()
        Dim menupaste As New MenuItem
        menupaste.Header = "Paste"

        EditContextMenu.Items.Add(menupaste)

        AddHandler menupaste.Click, AddressOf PasteMenuHandler

        ' New calls this, and Loaded again each time it fires (also on re-parenting). The mapping
        ' and menu are assigned only the first time.
        If textBoxes(0) Is Nothing Then
            textBoxes(0) = Entry1
            textBoxes(1) = Entry2
            textBoxes(2) = Entry3
            textBoxes(3) = Entry4
            textBoxes(4) = Entry5
            textBoxes(5) = Entry6
            lines(0) = Line1
            lines(1) = Line2
            lines(2) = Line3
            lines(3) = Line4
            lines(4) = Line5

            For i As Integer = 0 To 5
                textBoxes(i).ContextMenu = EditContextMenu
            Next
        End If
    End Sub

    Private Sub PasteMenuHandler(ByVal sender As Object, ByVal e As EventArgs)
        If EnablePaste = False Then Exit Sub
        Dim LicenseKey As String = GetClipboardText()
        If LicenseKey <> "" Then LicenseKey = LicenseKey.ToUpper
        ' Setting InstallCode lays the code out. CheckText with pasting set then reports it even
        ' though boxes and fulltext already agree: a complete code is verified, and anything else
        ' raises (False, False).
        InstallCode = LicenseKey
        pasting = True
        CheckText()
        pasting = False
    End Sub

    Private Sub CodeEntryControlWPF_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ConnectEditContext()
    End Sub

    Private Function GetClipboardText() As String
        If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
            Return Clipboard.GetText
        End If
        'WPF requires STA mode, but we might run from command line.
        'Hacky but gets the job done.
        Dim sts As New System.Threading.ParameterizedThreadStart(AddressOf GetTextThread)

        ' The StringBuilder is the only channel back from the worker; Join makes sure it is filled
        ' before it is read.
        Dim t As New Thread(sts)
        t.SetApartmentState(ApartmentState.STA)
        Dim sb As New StringBuilder()
        t.Start(sb)
        t.Join()

        Return sb.ToString()

    End Function

    Private Sub GetTextThread(ByVal sbobj As Object)
        Dim sb As StringBuilder = DirectCast(sbobj, StringBuilder)
        sb.Append(Clipboard.GetText)
    End Sub

    Private Sub EntryHolder_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles EntryHolder.PreviewTextInput
        Dim insertionPoint As Integer = 0
        Dim index As Integer
        ' Upper-casing first lets lowercase letters pass the A-Z check below.
        Dim c As Char = UCase(e.Text(0))
        Dim orglen As Integer = fulltext.Length
        Try
            settingcode = True
            ' Folds any pending box changes into fulltext first; settingcode stops them counting
            ' as user edits.
            CheckText()

            Dim textbox As TextBox = TryCast(e.OriginalSource, TextBox)
            If textbox Is Nothing Then
                Exit Sub
            End If
            If textbox.Name.ToLower.StartsWith("entry") = False Then
                Exit Sub
            End If

            ' Position in on-screen order; the offset below sums the lengths of the boxes before
            ' it.
            Dim boxidx As Integer = Array.IndexOf(textBoxes, textbox)

            Select Case c
                Case "0"c To "9"c
                Case "A"c To "Z"c
                Case Else
                    e.Handled = True
                    Exit Sub
            End Select

            ' Once all 26 characters are present, typing only replaces a selection.
            If fulltext.Length > 25 AndAlso textbox.SelectionLength = 0 Then
                e.Handled = True
                Exit Sub
            End If

            'Compute offset into fulltext.
            For index = 0 To boxidx - 1
                insertionPoint = insertionPoint + textBoxes(index).Text.Length
            Next

            ' Example: boxes "ABCDE" and "FG" with the caret at 1 in the second box give 5 + 1 =
            ' 6.
            insertionPoint = insertionPoint + textbox.SelectionStart

            'Insert character in fulltext.
            If textbox.SelectionLength > 0 Then
                'replace characters
                fulltext = fulltext.Substring(0, insertionPoint) & c & fulltext.Substring(insertionPoint + textbox.SelectionLength, fulltext.Length - insertionPoint - textbox.SelectionLength)
            Else
                ' A full box rejects the character rather than spilling it into the next box.
                If textBoxes(boxidx).Text.Length >= 5 Then
                    e.Handled = True
                    Exit Sub
                End If

                fulltext = fulltext.Substring(0, insertionPoint) & c & fulltext.Substring(insertionPoint + textbox.SelectionLength, fulltext.Length - insertionPoint)
            End If

            ' Re-splitting fulltext shifts later characters forward across boxes and puts focus at
            ' the end of the first box holding fewer than five characters.
            SetText()

            ' Reaching 26 raises (True, verification result) with a license object, or (False,
            ' True) without one; dropping below 26 from a full code raises (False, False).
            If fulltext.Length = 26 Then
                If Me.licensing IsNot Nothing Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, Me.licensing.VerifyInstallationCode(Me.InstallCode)))
                Else
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                End If

            Else
                If orglen = 26 Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If
            End If

            ' SetText has already placed the character, so the TextBox must not insert it again.
            e.Handled = True
            Exit Sub
        Catch
        Finally
            ' Exceptions are swallowed; settingcode is restored either way.
            settingcode = False
        End Try
    End Sub

    Private Sub EntryHolder_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles EntryHolder.PreviewKeyDown
        Dim insertionPoint As Integer = 0
        Dim index As Integer
        Dim orglen As Integer = fulltext.Length

        Try
            ' Ctrl+V replaces the whole code with the clipboard text; pasting then makes the
            ' CheckText call below report it.
            If EnablePaste AndAlso e.Key = Key.V Then
                If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) OrElse e.KeyboardDevice.IsKeyDown(Key.RightCtrl) Then
                    Dim lickey As String = GetClipboardText()
                    If lickey <> "" Then
                        lickey = lickey.ToUpper
                    End If
                    InstallCode = lickey
                    e.Handled = True
                    pasting = True
                End If
            End If

            settingcode = True
            ' Folds pending box edits into fulltext; with pasting still set after Ctrl+V, this is
            ' where the pasted code is reported.
            CheckText()
            Dim textbox As TextBox = TryCast(e.OriginalSource, TextBox)
            If textbox Is Nothing Then
                Exit Sub
            End If
            If textbox.Name.ToLower.StartsWith("entry") = False Then
                Exit Sub
            End If

            Dim boxidx As Integer = Array.IndexOf(textBoxes, textbox)

            If e.Key = Key.Back Then
                Dim updatedvalue As String
                If fulltext.Length > 0 Then
                    'Compute offset into fulltext.
                    For index = 0 To boxidx - 1
                        insertionPoint = insertionPoint + textBoxes(index).Text.Length
                    Next
                    insertionPoint = insertionPoint + textbox.SelectionStart

                    ' Backspace at the start of a box other than the first drops the final
                    ' character of the whole code; in the first box it does nothing.
                    If textbox.SelectionStart = 0 AndAlso textbox.SelectionLength = 0 Then
                        If boxidx > 0 Then
                            fulltext = fulltext.Substring(0, Len(fulltext) - 1)
                            SetText()
                            If orglen = 26 Then
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                            End If
                        End If
                        e.Handled = True
                        Exit Sub
                    End If
                    If textbox.SelectionLength > 0 Then
                        updatedvalue = fulltext.Substring(0, insertionPoint) & fulltext.Substring(insertionPoint + textbox.SelectionLength, fulltext.Length - insertionPoint - textbox.SelectionLength)
                    Else
                        ' Example: insertionPoint 6 removes index 5, the first character of the
                        ' second box.
                        updatedvalue = fulltext.Substring(0, insertionPoint - 1) & fulltext.Substring(insertionPoint, fulltext.Length - insertionPoint)
                    End If
                    fulltext = updatedvalue
                End If

                SetText()
                If orglen = 26 Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If

                e.Handled = True
                Exit Sub
            End If

            ' Other keys (Delete, arrows) go to the TextBox. Any text change then reaches
            ' CheckText through TextChanged. A paste done above stays handled, so the TextBox
            ' does not paste the clipboard text as well.
            e.Handled = pasting
            Exit Sub
        Catch
        Finally
            settingcode = False
            pasting = False
        End Try
    End Sub

    Private Function CheckText() As String
        ' Static is kept per instance and guards against re-entry, since SetText below changes box
        ' texts whose TextChanged calls back here.
        Static editingbox As Boolean

        If editingbox Then Return fulltext
        If settingtext Then Return fulltext

        editingbox = True

        Dim result As String
        Dim sb As New StringBuilder

        For i As Integer = 0 To 5
            sb.Append(textBoxes(i).Text)
        Next
        result = sb.ToString()

        ' A forced paste check, or a box edit not made by this class, is treated as a new user
        ' value.
        If (pasting = True) OrElse (result <> fulltext AndAlso settingcode = False) Then

            If result.Length = 26 Then
                If Me.licensing IsNot Nothing Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, Me.licensing.VerifyInstallationCode(Me.InstallCode)))
                Else
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                End If

            ElseIf (pasting = True AndAlso (result.Length <> 26)) OrElse fulltext.Length = 26 Then
                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
            End If

            fulltext = result
            SetText()
        End If

        editingbox = False

        Return fulltext
    End Function


    ''' <summary>
    ''' Example: a 12-character fulltext fills boxes with "ABCDE", "FGHIJ", "KL", leaves the rest
    ''' empty, and puts the caret after "KL".
    ''' </summary>
    Private Sub SetText()
        settingtext = True
        Try
            Dim loc As Integer
            Dim length As Integer = fulltext.Length

            ' Cuts any longer value to 26, which also trims fulltext itself.
            If length > 26 Then
                fulltext = fulltext.Substring(0, 26)
                length = 26
            End If

            'Clear entire control
            For loc = 0 To 5
                textBoxes(loc).Text = ""
            Next

            For loc = 0 To 5
                Dim val As String = fulltext.Substring(loc * 5)
                If val.Length > 5 Then
                    val = val.Substring(0, 5)
                End If
                textBoxes(loc).Text = val

                ' The first short box is the last one filled; the exit here also keeps Substring
                ' from reading past the end of fulltext.
                If val.Length < 5 Then
                    textBoxes(loc).Focus()
                    textBoxes(loc).Select(val.Length, 0)
                    Exit Sub
                End If

            Next loc
        Catch ex As System.Exception
        Finally
            settingtext = False
        End Try
    End Sub

    Private Sub CheckTextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles Entry1.TextChanged, Entry2.TextChanged, Entry3.TextChanged, Entry4.TextChanged, Entry5.TextChanged, Entry6.TextChanged
        CheckText()
    End Sub

    Private Sub CodeEntryControlWPF_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        ' Focus moving between the boxes is left alone; focus arriving from anywhere else is sent
        ' to the first box.
        For Each txb As TextBox In textBoxes
            If e.OldFocus Is txb Then Exit Sub
            If e.NewFocus Is txb Then Exit Sub
        Next
        Entry1.Focus()
    End Sub


End Class
