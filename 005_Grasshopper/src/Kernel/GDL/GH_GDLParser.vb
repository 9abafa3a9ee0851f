' Private nested types of a non-instantiable class: an object wrapper that rejects blank full
' names and finds the first "[" in them, a line wrapper, and combinable line-kind flags.
Namespace Grasshopper.Kernel.GDL
	Public NotInheritable Class GH_GDLParser
		Private Sub New()
		End Sub

		Private Class GdlObject
			Private ReadOnly _fullname As String
			Private ReadOnly _typename As String
			Private ReadOnly _decorator As String
			Private _object As IGH_DocumentObject

			Public Sub New(ByVal fullName As String)
				If String.IsNullOrWhiteSpace(fullName) Then Throw New ArgumentNullException("fullName must actually be something")
				_fullname = fullName

				Dim idx As Integer = _fullname.IndexOf("[")

			End Sub

			Private Sub ParseName(ByVal name As String)

			End Sub
		End Class

		Private Class GdlLine
			Public Sub New(ByVal line As String)

			End Sub
		End Class

		<Flags()> _
		Private Enum GdlLineType
			''' <summary>
			''' -1 sets every bit, so any flag combination also contains None.
			''' </summary>
			None = -1
			Remark = 1
			Declaration = 2
			Association = 4
			Assignment = 8
		End Enum
	End Class
End Namespace
