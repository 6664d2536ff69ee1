Imports System.Reflection
Imports System.Windows.Forms

Public Class CodeEntryControlTests
    ''' <summary>Types a key into the box where the next character of the code goes.</summary>
    Private Shared Sub Type(ctl As CodeEntryControl, key As Char)
        ' Reads the control's non-public TextBoxes field by reflection.
        Dim boxes = DirectCast(GetType(CodeEntryControl).GetField("TextBoxes", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ctl), TextBox())
        ' Each box holds five characters, so the first box with fewer is where the next character
        ' belongs; after 25 characters the sixth box takes the last one.
        Dim box = boxes.First(Function(b) b.TextLength < 5)
        box.Select(box.TextLength, 0)
        ' Invokes Control.OnKeyPress on the box directly, so the control's key handling runs
        ' without a message loop or real keyboard input.
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New KeyPressEventArgs(key)})
    End Sub

    <Fact> Public Sub CodeIsTypedShownAndVerified()
        Using form As New Form(), ctl As New CodeEntryControl()
            ctl.License = Create("EntryApp")
            form.Controls.Add(ctl)
            form.Show()
            Dim code As String = New InstallationCode2().Item("secret1")
            Threading.Thread.Sleep(600) ' the control drops a code set within 500 ms of its creation
            ctl.InstallCode = code
            Assert.Equal(code, ctl.InstallCode)
            ctl.ClearText()
            Assert.Null(ctl.InstallCode)

            Dim events As New List(Of CodeEntryEventArgs)
            AddHandler ctl.LicenseCodeEntered, Sub(s, e) events.Add(e)
            ' Types the first 25 characters without hyphens and in lower case, each followed by an
            ' asterisk; no event may fire before the code is complete.
            For Each c As Char In code.Replace("-", "").Substring(0, 25).ToLower()
                Type(ctl, c)
                Type(ctl, "*"c)
            Next
            Assert.Empty(events)
            ' The 26th character completes the code. It reads back as issued despite the lower
            ' case, and exactly one event reports it as checked and valid.
            Type(ctl, code.Last())
            Assert.Equal(code, ctl.InstallCode)
            Assert.True(events.Single().ValidationChecked AndAlso events.Single().IsValid)
        End Using
    End Sub
End Class
