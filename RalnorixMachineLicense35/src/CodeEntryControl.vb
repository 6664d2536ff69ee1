Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' User control designed to make it easy to enter or paste 5x6 character
''' license installation keys.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(System.Drawing.Bitmap), "CodeEntryControl.bmp")> _
Public Class CodeEntryControl

	''' <summary>
	''' Raised when the code reaches 26 characters and again when a complete code loses a character.
	''' </summary>
	Public Delegate Sub LicenseCodeEnteredEventHandler(ByVal Sender As Object, ByVal e As CodeEntryEventArgs)

	Public Event LicenseCodeEntered As LicenseCodeEnteredEventHandler

	''' <summary>
	''' Indexes 0 to 5 map to the six boxes in order. The array stays empty until PrepareForPaste
	''' runs from OnLayout or OnLoad, and every loop over it relies on that having happened.
	''' </summary>
	Dim TextBoxes(5) As System.Windows.Forms.TextBox

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Holds up to 26 letters and digits without dashes; ShowCode cuts anything longer to 26 and
	''' spreads it across the boxes.
	''' </summary>
	Private InstallationCode As String = "" 'Note that this variable holds text without the dashes
    Dim licensing As ClientLicense
    ''' <summary>
    ''' Starts True to match the DefaultValue attribute, so the designer only writes the property
    ''' when it is False.
    ''' </summary>
    Dim pasteEnabled As Boolean = True
    Private Const LicenseKeyRegEx As String = "(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w)"

    ''' <summary>
    ''' Licensing component to use for verification
    ''' </summary>
    ''' <remarks>If you don't pass in the licensing class, we don't verify the key 
    ''' and just pass it back to you.</remarks>
    <System.ComponentModel.Description("Licensing component to use for verification"), System.ComponentModel.Browsable(False)> _
Public Property License() As ClientLicense
        Get
            Return licensing
        End Get
        Set(ByVal Value As ClientLicense)
            licensing = Value
        End Set
    End Property

    <System.ComponentModel.Category("CodeEntry"), System.ComponentModel.Browsable(True), _
        System.ComponentModel.DefaultValue(True), System.ComponentModel.Description("Enable pasting of license keys")> _
    Public Property EnablePaste() As Boolean
        Get
            Return pasteEnabled
        End Get

        Set(ByVal Value As Boolean)
            pasteEnabled = Value
        End Set
    End Property

    <System.ComponentModel.Category("CodeEntry"), System.ComponentModel.Browsable(True), _
   System.ComponentModel.Description("Tooltip value")> Public Property ToolTip() As String
        Get
            ' The ToolTip component keeps text per control, so Tag holds the last value set
            ' through this property. It returns Nothing until one is set.
            Return CStr(EntryToolTip.Tag)
        End Get
        Set(ByVal Value As String)
            EntryToolTip.SetToolTip(Me, Value)
            ' The six boxes get the same text so the tip shows over any part of the control. This
            ' needs TextBoxes already filled.
            For i As Integer = 0 To 5
                EntryToolTip.SetToolTip(TextBoxes(i), Value)
            Next
            EntryToolTip.Tag = Value

        End Set
    End Property


    <System.ComponentModel.Description("Tooltip control"), System.ComponentModel.Browsable(False)> _
Public ReadOnly Property ToolTipControl() As ToolTip
        Get
            Return EntryToolTip
        End Get
    End Property
   
    ''' <summary>
    ''' Setting this value will fill in the fields. No validation is performed by the
    ''' activation box. Getting this value returns either the 26 character code or
    ''' a null if any character is missing
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
        System.ComponentModel.Browsable(False)> Public Property InstallCode() As String
        Get
            ' Only a full 26-character code is returned. For example, ABCDEFGHIJKLMNOPQRSTUVWXYZ
            ' becomes ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z.
            If InstallationCode.Length <> 26 Then Return Nothing
            Dim sb As New StringBuilder()
            For i As Integer = 0 To 4
                sb.Append(InstallationCode.Substring(i * 5, 5))
                sb.Append("-"c)
            Next
            sb.Append(InstallationCode.Substring(25))
            Dim result As String = sb.ToString
            ' When a license object is set, a code that fails verification is returned as Nothing.
            ' Without one, any 26 characters are returned.
            If Not (licensing Is Nothing OrElse licensing.VerifyInstallationCode(result)) Then
                Return Nothing
            End If
            Return result
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                InstallationCode = ""
                ShowCode()
                Return
            End If
            ' A non-null value that arrives within 500 ms of the last successful parse is dropped.
            ' This also applies within 500 ms of construction.
            If Now.Subtract(lastSetTime).TotalMilliseconds < 500 Then
                Return
            End If
            ' Only the first match is used, so surrounding text is ignored. The dashes are
            ' required, and the value is not uppercased here.
            Dim keys As MatchCollection = Regex.Matches(Value, LicenseKeyRegEx)
            If keys.Count > 0 Then
                Dim g As GroupCollection = keys(0).Groups
                Dim code As String = g(1).Value & g(2).Value & g(3).Value & g(4).Value & g(5).Value & g(6).Value
                g = Nothing
                ' ignoreEvents is set while the boxes are rewritten, so this setter raises no
                ' event itself. doPaste raises one afterwards.
                ignoreEvents = True
                InstallationCode = code
                ShowCode()
                ignoreEvents = False
                lastSetTime = Now
            Else
                ' Text without a recognizable key clears the whole code.
                InstallationCode = ""
                ShowCode()
            End If

        End Set
    End Property

    Dim lastSetTime As Date = Now

    <System.ComponentModel.Browsable(False), System.ComponentModel.Description("Clear text for this control")> _
    Public Sub ClearText()
        Dim i As Integer
        ignoreEvents = True
        For i = 0 To 5
            TextBoxes(i).Clear()
        Next
        InstallationCode = ""
        ignoreEvents = False

    End Sub

    ''' <summary>
    ''' The line runs behind the boxes, so it shows only in the 10-pixel gaps between them, like the
    ''' dashes of the key.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim width As Integer
        Dim left As Integer

        Dim ypos As Integer = Me.FirstEntryBox.Top + Me.FirstEntryBox.Height \ 2
        left = FirstEntryBox.Left + 2
        width = SixthEntryBox.Left - FirstEntryBox.Left
        e.Graphics.DrawLine(Pens.Black, left, ypos, left + width, ypos)
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        ' Layout can run before OnLoad, so the array must be filled before the loops below.
        PrepareForPaste()
        Dim gr As Graphics = Me.CreateGraphics()
        ' Five wide M glyphs plus padding give each box room for a full group in the current font.
        Dim s As SizeF = gr.MeasureString("MMMMM", Me.Font)
        Dim width As Integer = CInt(s.Width + 6)
        Dim height As Integer = CInt(s.Height + 2)
        Dim minormargin As Integer = CInt(gr.MeasureString("M", Me.Font).Width + 4)
        gr.Dispose()
        Dim i As Integer
        For i = 0 To 5
            TextBoxes(i).Top = 0
            TextBoxes(i).Height = height
        Next
        For i = 0 To 4
            TextBoxes(i).Width = width
        Next
        ' The sixth group holds a single character, so its box is one M wide.
        SixthEntryBox.Width = minormargin
        FirstEntryBox.Left = 0
        For i = 1 To 5
            TextBoxes(i).Left = TextBoxes(i - 1).Left + width + 10
        Next
        Me.Width = SixthEntryBox.Left + SixthEntryBox.Width + 1
        Me.Height = FirstEntryBox.Height
        MyBase.OnLayout(levent)
    End Sub

    ''' <summary>
    ''' Initialize array and set up menu items
    ''' </summary>
    Private Sub PrepareForPaste()

        Dim contextmenu As New ContextMenu
        Dim pasteitem As New MenuItem("Paste")
        contextmenu.MenuItems.Add(pasteitem)
        AddHandler pasteitem.Click, AddressOf doPaste

        ' Wiring happens only once. Later calls find the array filled, so KeyPress is never
        ' subscribed twice.
        If Me.TextBoxes(0) Is Nothing Then
            Me.TextBoxes(0) = FirstEntryBox
            Me.TextBoxes(1) = SecondEntryBox
            Me.TextBoxes(2) = ThirdEntryBox
            Me.TextBoxes(3) = FourthEntryBox
            Me.TextBoxes(4) = FifthEntryBox
            Me.TextBoxes(5) = SixthEntryBox
            Dim i As Integer
            For i = 0 To 5
                AddHandler TextBoxes(i).KeyPress, AddressOf KeyPressHandler
                TextBoxes(i).ContextMenu = contextmenu
            Next
        End If

    End Sub

    Private Sub doPaste(ByVal sender As Object, ByVal ea As EventArgs)
        If Not pasteEnabled Then Return

        Dim cbString As String = ClipboardContents()
        If cbString <> "" Then
            ' Uppercased to match the form the key handler stores.
            cbString = cbString.ToUpper()
        End If

        'now parse it. If we are not using a licensing class, we pass back 
        ' the pasted text so long as its valid.
        Me.InstallCode = cbString
        ' pasted forces CheckText to report complete or incomplete even when the text did
        ' not change.
        pasted = True
        CheckText()
        pasted = False
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        PrepareForPaste()
    End Sub

    Private Function ClipboardContents() As String
        ' The Clipboard can only be read on an STA thread. Otherwise a temporary STA thread reads
        ' it, and Join waits for the StringBuilder to be filled.
        If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
            Return Clipboard.GetText()
        Else
            Dim clipboardThread As New Thread(AddressOf SharedClipboard)
            clipboardThread.SetApartmentState(ApartmentState.STA)
            Dim s As New StringBuilder
            clipboardThread.Start(s)
            clipboardThread.Join()
            Return s.ToString()
        End If
    End Function

    Private Sub SharedClipboard(ByVal sb As Object)
        Dim so As StringBuilder = CType(sb, StringBuilder)
        so.Append(Clipboard.GetText())
    End Sub

    ''' <summary>
    ''' Handles keypresses. When a key is pressed, we modify the underlying
    ''' data structure to reflect a keypress in a specific location in a 
    ''' specific textbox
    ''' </summary>
    ''' <param name="sender">Textbox (one of the six)</param>
    ''' <param name="e">Keypress event argument describing.</param>
    ''' <remarks>Must take into account both selections and selection replacements
    ''' when the buffer is full.</remarks>
    Private Sub KeyPressHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try
            Dim last As Integer = 0
            Dim letter As Char = UCase(e.KeyChar)
            Dim oldlength As Integer = Me.InstallationCode.Length
            ' ChrW(22) is Ctrl+V. After the paste the code falls through, and CheckText
            ' raises the event because pasted is set.
            If e.KeyChar = ChrW(22) AndAlso pasteEnabled Then
                Dim cbString As String = ClipboardContents()
                If cbString <> "" Then
                    cbString = cbString.ToUpper()
                End If

                'now parse it. If we are not using a licensing class, we pass back 
                ' the pasted text so long as its valid.
                Me.InstallCode = cbString
                e.Handled = True
                pasted = True

            End If

            ignoreEvents = True
            CheckText()
            Dim box As TextBox = CType(sender, TextBox)
            Dim boxIndex As Integer = Array.IndexOf(TextBoxes, box)
            ' Only ASCII digits and A to Z are kept. Every other key except backspace is swallowed
            ' at the end.
            If letter >= "0"c AndAlso letter <= "9"c OrElse letter >= "A"c AndAlso letter <= "Z"c Then
                ' A full code accepts a new character only when it replaces a selection.
                If InstallationCode.Length > 25 AndAlso box.SelectionLength = 0 Then
                    e.Handled = True
                    Return
                End If
                ' This converts the caret in one box to an offset in InstallationCode. With two
                ' full boxes and the caret at 2 in the third box, last is 12.
                For index As Integer = 0 To boxIndex - 1
                    last += Me.TextBoxes(index).TextLength
                Next
                last += box.SelectionStart

                If box.SelectionLength > 0 Then
                    Me.InstallationCode = InstallationCode.Substring(0, last) & letter & InstallationCode.Substring(last + box.SelectionLength, InstallationCode.Length - last - box.SelectionLength)
                Else
                    ' A key typed into a full box is refused rather than pushing text into the
                    ' next box.
                    If TextBoxes(boxIndex).TextLength >= 5 Then
                        e.Handled = True
                        Return
                    End If
                    Me.InstallationCode = InstallationCode.Substring(0, last) & letter & InstallationCode.Substring(last + box.SelectionLength, InstallationCode.Length - last)
                End If
                ' ShowCode moves the caret to the end of the entered code, not to just after the
                ' inserted letter.
                ShowCode()
                ' With a license object the event carries (True, verification result). Without one
                ' it carries (False, True). Dropping from 26 characters sends (False, False).
                If InstallationCode.Length = 26 Then
                    If Not licensing Is Nothing Then
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, licensing.VerifyInstallationCode(Me.InstallCode)))
                    Else
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                    End If
                ElseIf oldlength = 26 Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If
                e.Handled = True
                Return
            End If

            ' ChrW(8) is backspace.
            If letter = ChrW(8) Then
                If InstallationCode.Length > 0 Then
                    Dim s As String
                    For index As Integer = 0 To boxIndex - 1
                        last += Me.TextBoxes(index).TextLength
                    Next
                    last += box.SelectionStart
                    ' With the caret at the start of a box after the first, the last character of
                    ' the whole code is removed. In the first box nothing is removed.
                    If box.SelectionStart = 0 AndAlso box.SelectionLength = 0 Then
                        If boxIndex > 0 Then 'last character in edit box or beginning of pane
                            Me.InstallationCode = InstallationCode.Substring(0, Len(InstallationCode) - 1)
                            ShowCode()
                            If oldlength = 26 Then
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                            End If
                        End If
                        e.Handled = True
                        Return
                    End If
                    If box.SelectionLength > 0 Then
                        s = InstallationCode.Substring(0, last) & InstallationCode.Substring(last + box.SelectionLength, InstallationCode.Length - last - box.SelectionLength)
                    Else
                        ' With no selection, the character just before the caret is deleted.
                        s = InstallationCode.Substring(0, last - 1) & InstallationCode.Substring(last, InstallationCode.Length - last)
                    End If
                    Me.InstallationCode = s
                End If
                ShowCode()
                If oldlength = 26 Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If

                e.Handled = True
                Return
            End If
            e.Handled = True
        Catch
        Finally
            ' The flags are reset on every exit, including the early Returns and any swallowed
            ' exception.
            ignoreEvents = False
            pasted = False
        End Try
    End Sub

    Private settingCode As Boolean
    Private ignoreEvents As Boolean
    Private pasted As Boolean
    Private settingText As Boolean

    ''' <summary>
    ''' Returns the concatenated code
    ''' </summary>
    ''' <remarks>Handles setting focus based on code length.</remarks>
    Private Function CheckText() As String
        ' TextChanged fires while ShowCode rewrites the boxes and while this method runs. These
        ' flags stop that from re-entering.
        If settingCode OrElse settingText Then
            Return InstallationCode
        End If

        settingCode = True
        Dim s As New StringBuilder()

        'Concatenate the various controls into one master code
        For i As Integer = 0 To 5
            s.Append(TextBoxes(i).Text)
        Next

        Dim newset As String = s.ToString
        ' The key handler sets ignoreEvents because it raises its own events. Other edits, and
        ' pastes, are reported from here.
        If pasted OrElse (newset <> InstallationCode AndAlso Not ignoreEvents) Then
            If newset.Length = 26 Then
                If Not licensing Is Nothing Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, licensing.VerifyInstallationCode(Me.InstallCode)))
                Else
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                End If
            ElseIf pasted AndAlso newset.Length <> 26 OrElse _
            InstallationCode.Length = 26 Then
                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
            End If
            Me.InstallationCode = newset
            ShowCode()
        End If

        settingCode = False
        Return InstallationCode
    End Function

    ''' <summary>
    ''' Spreads the Installation code among the six code entry boxes
    ''' and sets focus properly
    ''' </summary>
    ''' <remarks>Sets the focus in this control - of which there is only
    ''' one. However, doesn't repeat the focus since it will always be
    ''' unchanged. this also sets the internal 26 character code to
    ''' InstallationCode</remarks>
    Private Sub ShowCode()
        settingText = True
        Try
            Dim i As Integer
            Dim datacount As Integer = InstallationCode.Length

            ' Longer text is cut to 26 characters before it is spread across the boxes.
            If datacount > 26 Then
                InstallationCode = InstallationCode.Substring(0, 26)
                datacount = 26
            End If

            'Clear out all the text boxes
            For i = 0 To 5
                TextBoxes(i).Text = ""
            Next

            'parcel text out to the six text boxes.
            For i = 0 To 5
                ' Boxes fill in order up to the first one holding fewer than 5 characters, which
                ' gets focus and the caret. For example, 12 characters give 5, 5 and 2, and boxes
                ' four to six stay empty.
                Dim s As String = InstallationCode.Substring(i * 5)
                If s.Length > 5 Then
                    s = s.Substring(0, 5)

                End If
                TextBoxes(i).Text = s
                If s.Length < 5 Then
                    TextBoxes(i).Focus()
                    TextBoxes(i).Select(s.Length, 0)
                    Return
                End If
            Next
            Return

        Catch ex As Exception

        Finally
            settingText = False
        End Try
    End Sub

    Private Sub DisposeControls(ByVal disposing As Boolean)
        If Not disposing Then
            Return
        End If

        Dim i As Integer
        For i = 0 To 5
            RemoveHandler TextBoxes(i).KeyPress, AddressOf KeyPressHandler
        Next
    End Sub


    ''' <summary>
    ''' Every box's changes go through CheckText so the stored code follows edits made outside
    ''' KeyPressHandler.
    ''' </summary>
    Private Sub OnTextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FifthEntryBox.TextChanged, SecondEntryBox.TextChanged, FourthEntryBox.TextChanged, SixthEntryBox.TextChanged, ThirdEntryBox.TextChanged, FirstEntryBox.TextChanged
        CheckText()

    End Sub
End Class
