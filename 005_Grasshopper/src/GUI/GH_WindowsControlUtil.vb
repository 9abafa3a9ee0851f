' Offers empty shared FixTextRenderingDefault overloads for Eto control lists, single WinForms
' controls and control collections; each returns without doing anything, and the class cannot be
' instantiated.
Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Grasshopper.GUI

	Public NotInheritable Class GH_WindowsControlUtil
		Public Shared Sub FixTextRenderingDefault( C As IEnumerable(Of Eto.Forms.Control) )
		End Sub
		Private Sub New()

		End Sub

#Region "Winforms"

		Public Shared Sub FixTextRenderingDefault( control As System.Windows.Forms.Control )

		End Sub

		Public Shared Sub FixTextRenderingDefault( iControls As Control.ControlCollection )


		End Sub

#End Region

	End Class

End Namespace
