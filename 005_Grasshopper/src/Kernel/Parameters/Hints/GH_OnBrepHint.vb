' Type hint that turns incoming data into an OpenNURBS OnBrep. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast, and a success yields a new OnBrep
' built from the converted brep.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnBrepHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnBrep"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{25D42017-6531-48e3-B9DD-A469B7E2A0ED}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim brp As IOnBrep = GH_Convert.ToOnBrep(data, GH_Conversion.Both)
        If brp Is Nothing Then Return False
        ' Constructed anew, so the receiver can modify the brep without reaching the converter's
        ' instance.
        target = New OnBrep(brp)
        Return True
    End Function
End Class
End Namespace
