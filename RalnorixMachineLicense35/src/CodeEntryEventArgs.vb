<DoNotObfuscate()> _
Public Class CodeEntryEventArgs
	Inherits System.EventArgs

	''' <summary>
	''' Whether the IsValid value is checked.
	''' </summary>
	''' <remarks>If false, we haven't verified the value and aren't at threat for false data</remarks>
	Public ValidationChecked As Boolean
	''' <summary>
	''' Is the entered string a valid code
	''' </summary>
	''' <remarks>If no ComponentLicensing class is specified, this simply
	''' contains true if the code if formated OK. If a ComponentLicensing
	''' class is specified, this contains true if it is both formatted OK
	''' and successfully passes the Validation check.</remarks>
	Public IsValid As Boolean

	''' <summary>
	''' checked fills ValidationChecked and valid fills IsValid. The pair (False, False) signals
	''' that a complete code became incomplete.
	''' </summary>
	Public Sub New(ByVal [checked] As Boolean, ByVal valid As Boolean)
		ValidationChecked = [checked]
		IsValid = valid

	End Sub
End Class
