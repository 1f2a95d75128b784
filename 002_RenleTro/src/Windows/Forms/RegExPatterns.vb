Namespace Windows.Forms

	''' <summary>
	''' Regular expression patterns used by FormValidator.
	''' </summary>
	Public NotInheritable Class RegExPatterns
		''' <summary>Digits only: zero or a positive whole number.</summary>
		Public Const NotNegativeNumber As String = "^\d+$"
		''' <summary>A dotted IPv4 address, each part 0 to 255.</summary>
		Public Const ValidateIPAddressPattern As String = "(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)(\.(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)){3}"
		''' <summary>Characters left out before an address is checked (white space and mask prompts).</summary>
		Public Const ValidateIPAddressIgnorePattern As String = "[\s_]"

		Private Sub New()
		End Sub
	End Class

End Namespace
