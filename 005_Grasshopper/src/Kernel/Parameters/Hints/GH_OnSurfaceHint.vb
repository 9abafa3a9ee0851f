' Type hint that turns incoming data into an OpenNURBS surface. GH_Convert tries the conversion in
' GH_Conversion.Both mode; a Nothing result fails the cast, and a success hands out a duplicate of
' the converted surface.
Imports RMA.OpenNURBS
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_OnSurfaceHint
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            Return "OnSurface"
        End Get
    End Property
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{75B5E5FF-C790-4836-950B-141AA1E4ED13}")
        End Get
    End Property

    Public Function Cast(ByVal data As Object, <System.Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        Dim srf As IOnSurface = GH_Convert.ToOnSurface(data, GH_Conversion.Both)
        If srf Is Nothing Then Return False
        ' DuplicateSurface copies whatever concrete surface type was converted, so target is
        ' independent of the converted object.
        target = srf.DuplicateSurface()
        Return True
    End Function
End Class
End Namespace
