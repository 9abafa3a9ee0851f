' Type hint that turns incoming data into an OpenNURBS curve. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast, and a success hands out a duplicate of
' the converted curve.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnCurveHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnCurve"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{143AE4CE-F8EC-4328-BC48-4C732D8EAC0D}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim crv As IOnCurve = GH_Convert.ToOnCurve(data, GH_Conversion.Both)
        If crv Is Nothing Then Return False
        ' DuplicateCurve returns a copy of whatever concrete curve type was converted, so no
        ' single curve class has to be constructed here.
        target = crv.DuplicateCurve()
        Return True
    End Function
End Class
End Namespace
