' Type hint that turns incoming data into an OpenNURBS OnArc. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new OnArc built
' from the converted arc.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnArcHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnArc"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{170A1AF0-CE3D-4841-B539-3DA06712F64D}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim crv As IOnArc = GH_Convert.ToOnArc(data, GH_Conversion.Both)
        ' On failure, target keeps whatever the caller passed in.
        If crv Is Nothing Then Return False
        target = New OnArc(crv)
        Return True
    End Function
End Class
End Namespace
