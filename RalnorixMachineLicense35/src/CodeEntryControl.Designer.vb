Partial Class CodeEntryControl
	Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

	'CodeEntryControl overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		DisposeControls(disposing)

		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents FirstEntryBox As System.Windows.Forms.TextBox
    Friend WithEvents SecondEntryBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdEntryBox As System.Windows.Forms.TextBox
    Friend WithEvents FourthEntryBox As System.Windows.Forms.TextBox
    Friend WithEvents FifthEntryBox As System.Windows.Forms.TextBox
    Friend WithEvents EntryToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents SixthEntryBox As System.Windows.Forms.TextBox

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
        Me.FirstEntryBox = New System.Windows.Forms.TextBox()
        Me.SecondEntryBox = New System.Windows.Forms.TextBox()
        Me.ThirdEntryBox = New System.Windows.Forms.TextBox()
        Me.FourthEntryBox = New System.Windows.Forms.TextBox()
        Me.FifthEntryBox = New System.Windows.Forms.TextBox()
        Me.SixthEntryBox = New System.Windows.Forms.TextBox()
        Me.EntryToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'FirstEntryBox
        '
        Me.FirstEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.FirstEntryBox.Location = New System.Drawing.Point(0, 0)
        Me.FirstEntryBox.MaxLength = 5
        Me.FirstEntryBox.Name = "txtEntry1"
        Me.FirstEntryBox.Size = New System.Drawing.Size(48, 20)
        Me.FirstEntryBox.TabIndex = 0
        '
        'SecondEntryBox
        '
        Me.SecondEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.SecondEntryBox.Location = New System.Drawing.Point(56, 0)
        Me.SecondEntryBox.MaxLength = 5
        Me.SecondEntryBox.Name = "txtEntry2"
        Me.SecondEntryBox.Size = New System.Drawing.Size(40, 20)
        Me.SecondEntryBox.TabIndex = 1
        '
        'ThirdEntryBox
        '
        Me.ThirdEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.ThirdEntryBox.Location = New System.Drawing.Point(104, 0)
        Me.ThirdEntryBox.MaxLength = 5
        Me.ThirdEntryBox.Name = "txtEntry3"
        Me.ThirdEntryBox.Size = New System.Drawing.Size(40, 20)
        Me.ThirdEntryBox.TabIndex = 2
        '
        'FourthEntryBox
        '
        Me.FourthEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.FourthEntryBox.Location = New System.Drawing.Point(152, 0)
        Me.FourthEntryBox.MaxLength = 5
        Me.FourthEntryBox.Name = "txtEntry4"
        Me.FourthEntryBox.Size = New System.Drawing.Size(48, 20)
        Me.FourthEntryBox.TabIndex = 3
        '
        'FifthEntryBox
        '
        Me.FifthEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.FifthEntryBox.Location = New System.Drawing.Point(208, 0)
        Me.FifthEntryBox.MaxLength = 5
        Me.FifthEntryBox.Name = "txtEntry5"
        Me.FifthEntryBox.Size = New System.Drawing.Size(48, 20)
        Me.FifthEntryBox.TabIndex = 4
        '
        'SixthEntryBox
        '
        Me.SixthEntryBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.SixthEntryBox.Location = New System.Drawing.Point(264, 0)
        Me.SixthEntryBox.MaxLength = 5
        Me.SixthEntryBox.Name = "txtEntry6"
        Me.SixthEntryBox.Size = New System.Drawing.Size(48, 20)
        Me.SixthEntryBox.TabIndex = 5
        '
        'CodeEntryControl
        '
        Me.Controls.Add(Me.SixthEntryBox)
        Me.Controls.Add(Me.FifthEntryBox)
        Me.Controls.Add(Me.FourthEntryBox)
        Me.Controls.Add(Me.ThirdEntryBox)
        Me.Controls.Add(Me.SecondEntryBox)
        Me.Controls.Add(Me.FirstEntryBox)
        Me.Name = "CodeEntryControl"
        Me.Size = New System.Drawing.Size(320, 24)
        Me.ResumeLayout(False)
        Me.PerformLayout()

	End Sub
#End Region

End Class
