' Type hint for untyped System.Object script inputs. Cast strips the Grasshopper goo wrapper and
' hands back the plain value inside. The known goo types are tested in turn and the first match
' returns. Curve, mesh, surface and brep contents are duplicated so the receiver does not hold the
' wrapper's own geometry instance. Any other goo is passed on as a duplicate of the wrapper
' itself. Every path returns True, so this hint never rejects its input.
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Parameters.Hints
Public Class GH_DefaultHint
    Implements IGH_TypeHint

    Public Function Cast(ByVal data As Object, <Runtime.InteropServices.Out()> ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
        ' Nothing succeeds with target left as the caller passed it; non-goo data is passed on as is.
        If data Is Nothing Then
            Return True
        End If
        ' Data that is not goo has no wrapper to strip, so it goes out unchanged.
        If Not (TypeOf data Is IGH_Goo) Then
            target = data
            Return True
        End If
        Dim goo As IGH_Goo = CType(data, IGH_Goo)
        If (TypeOf goo Is GH_Boolean) Then
            target = CType(goo, GH_Boolean).Value
            Return True
        End If
        If (TypeOf goo Is GH_Integer) Then
            target = CType(goo, GH_Integer).Value
            Return True
        End If
        If (TypeOf goo Is GH_Number) Then
            target = CType(goo, GH_Number).Value
            Return True
        End If
        If (TypeOf goo Is GH_String) Then
            target = CType(goo, GH_String).Value
            Return True
        End If
        If (TypeOf goo Is GH_Time) Then
            target = CType(goo, GH_Time).Value
            Return True
        End If
        If (TypeOf goo Is GH_Colour) Then
            target = CType(goo, GH_Colour).Value
            Return True
        End If
        If (TypeOf goo Is GH_Interval) Then
            ' Interval, vector, plane, line, circle and arc are value types, so each is a copy.
            target = CType(goo, GH_Interval).Value
            Return True
        End If
        If (TypeOf goo Is GH_Guid) Then
            target = CType(goo, GH_Guid).Value
            Return True
        End If
        If (TypeOf goo Is GH_Point) Then
            ' The curve, mesh, surface and brep cases below leave target unset for an empty
            ' geometry wrapper, but still report success.
            target = CType(goo, GH_Point).Value
            Return True
        End If
        If (TypeOf goo Is GH_Vector) Then
            target = CType(goo, GH_Vector).Value
            Return True
        End If
        If (TypeOf goo Is GH_Plane) Then
            target = CType(goo, GH_Plane).Value
            Return True
        End If
        If (TypeOf goo Is GH_Line) Then
            target = CType(goo, GH_Line).Value
            Return True
        End If
        If (TypeOf goo Is GH_Circle) Then
            target = CType(goo, GH_Circle).Value
            Return True
        End If
        If (TypeOf goo Is GH_Arc) Then
            target = CType(goo, GH_Arc).Value
            Return True
        End If
        If (TypeOf goo Is GH_Curve) Then
            Dim crv As Rhino.Geometry.Curve = CType(goo, GH_Curve).Value
            If (crv Is Nothing) Then
                Return True
            End If
            ' The duplicate goes out rather than the wrapped curve, so edits made by the receiver
            ' leave the parameter's data untouched.
            target = crv.DuplicateCurve()
            Return True
        End If
        If (TypeOf goo Is GH_Mesh) Then
            Dim mesh As Rhino.Geometry.Mesh = CType(goo, GH_Mesh).Value
            If (mesh Is Nothing) Then
                Return True
            End If
            target = mesh.Duplicate()
            Return True
        End If
        If (TypeOf goo Is GH_Surface) Then
            ' GH_Surface holds its surface as a Brep, so it is copied with Brep.Duplicate, the
            ' same way as the case below.
            Dim srf As Rhino.Geometry.Brep = CType(goo, GH_Surface).Value
            If (srf Is Nothing) Then
                Return True
            End If
            target = srf.Duplicate()
            Return True
        End If
        If (TypeOf goo Is GH_Brep) Then
            Dim brp As Rhino.Geometry.Brep = CType(goo, GH_Brep).Value
            If (brp Is Nothing) Then
                Return True
            End If
            target = brp.Duplicate()
            Return True
        End If

        ' Fallback for goo types not matched above: the result is still wrapped, but as a
        ' duplicate.
        target = goo.Duplicate()
        Return True
    End Function
    Public ReadOnly Property HintID As System.Guid Implements IGH_TypeHint.HintID
        Get
            Return New Guid("{96C66611-C249-4591-A9D4-187C69C17DE5}")
        End Get
    End Property
    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
        Get
            ' The name reported for this hint: it stands for plain System.Object.
            Return "System.Object"
        End Get
    End Property
End Class
End Namespace
