' Gives shared, cached Type references for primitives, the EH_ wrapper classes and OpenNURBS
' geometry, and a family of IEH_TypeHint implementations. Each hint pairs a TypeName string with a
' fixed Guid in HintID and turns arbitrary incoming data into one target type through Cast. Most
' Cast methods hand the data to an EH_Convert routine with EH_Conversion.Both and return False
' when that routine fails, leaving target unassigned. When conversion works, target receives a
' newly built or duplicated object. The hints keep no fields, so each Cast call depends only on
' its argument.
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports RMA
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Holds Type objects in Public Shared fields so callers can compare or look up types against one
  ''' reused reference instead of calling GetType each time.
  ''' </summary>
  Public NotInheritable Class EH_TypeLib

#Region "Value Types"
    ''' <summary>
    ''' Each field is set by a static initializer when the class is first used, so the values are
    ''' ready before any code reads them.
    ''' </summary>
    Public Shared t_boolean As Type = GetType(Boolean)
    Public Shared t_byte As Type = GetType(Byte)
    Public Shared t_int32 As Type = GetType(Integer)
    ''' <summary>
    ''' Integer is the Visual Basic name for Int32, so t_integer and t_int32 refer to the same Type
    ''' and a check against either matches the same values.
    ''' </summary>
    Public Shared t_integer As Type = GetType(Integer)
    Public Shared t_single As Type = GetType(Single)
    Public Shared t_double As Type = GetType(Double)
    Public Shared t_guid As Type = GetType(Guid)
    Public Shared t_string As Type = GetType(String)
    Public Shared t_time As Type = GetType(DateTime)
    Public Shared t_color As Type = GetType(Color)
    Public Shared t_object As Type = GetType(Object)
#End Region

#Region "Grasshopper"
    ''' <summary>
    ''' The wrapper types come from Grasshopper.Kernel.Types, which is imported above.
    ''' </summary>
    Public Shared t_eh_boolean As Type = GetType(EH_Boolean)
    Public Shared t_eh_integer As Type = GetType(EH_Integer)
    Public Shared t_eh_number As Type = GetType(EH_Number)
    Public Shared t_eh_guid As Type = GetType(EH_Guid)
    Public Shared t_eh_string As Type = GetType(EH_String)
    Public Shared t_eh_time As Type = GetType(EH_Time)
    Public Shared t_eh_colour As Type = GetType(EH_Colour)

    ''' <summary>
    ''' t_ieh_goo refers to an interface and t_eh_goo to a class, so the two fields stand for
    ''' different Type objects even though the names differ by one letter.
    ''' </summary>
    Public Shared t_ieh_goo As Type = GetType(IEH_Goo)
    Public Shared t_eh_goo As Type = GetType(EH_Goo)
    Public Shared t_eh_objectwrapper As Type = GetType(EH_ObjectWrapper)
    Public Shared t_eh_scriptvariable As Type = GetType(EH_ScriptVariable)

    Public Shared t_eh_point As Type = GetType(EH_Point)
    Public Shared t_eh_plane As Type = GetType(EH_Plane)
    Public Shared t_eh_vector As Type = GetType(EH_Vector)
    Public Shared t_eh_interval As Type = GetType(EH_Interval)
    Public Shared t_eh_interval2D As Type = GetType(EH_Interval2D)
    Public Shared t_eh_arc As Type = GetType(EH_Arc)
    Public Shared t_eh_line As Type = GetType(EH_Line)
    Public Shared t_eh_curve As Type = GetType(EH_Curve)
    Public Shared t_eh_circle As Type = GetType(EH_Circle)
    Public Shared t_eh_box As Type = GetType(EH_Box)
    Public Shared t_eh_brep As Type = GetType(EH_Brep)
    Public Shared t_eh_surface As Type = GetType(EH_Surface)

    Public Shared t_eh_mesh As Type = GetType(EH_Mesh)
    Public Shared t_eh_meshFace As Type = GetType(EH_MeshFace)
#End Region

#Region "OpenNURBS"
    ''' <summary>
    ''' The short form OpenNURBS.X resolves through the RMA import, so these fields and the fully
    ''' qualified RMA.OpenNURBS.X fields below point into the same namespace.
    ''' </summary>
    Public Shared t_on_point As Type = GetType(OpenNURBS.On3dPoint)
    Public Shared t_on_plane As Type = GetType(OpenNURBS.OnPlane)
    Public Shared t_on_vector As Type = GetType(OpenNURBS.On3dVector)
    Public Shared t_on_interval As Type = GetType(OpenNURBS.OnInterval)
    Public Shared t_on_xform As Type = GetType(OpenNURBS.OnXform)
    Public Shared t_on_color As Type = GetType(OpenNURBS.OnColor)
    Public Shared t_on_arc As Type = GetType(OpenNURBS.OnArc)
    Public Shared t_on_line As Type = GetType(OpenNURBS.OnLine)
    Public Shared t_on_curve As Type = GetType(OpenNURBS.OnCurve)
    Public Shared t_on_circle As Type = GetType(OpenNURBS.OnCircle)
    Public Shared t_on_brepedge As Type = GetType(RMA.OpenNURBS.OnBrepEdge)
    Public Shared t_on_boundingbox As Type = GetType(RMA.OpenNURBS.OnBoundingBox)
    Public Shared t_on_surface As Type = GetType(RMA.OpenNURBS.OnSurface)
    Public Shared t_on_brep As Type = GetType(RMA.OpenNURBS.OnBrep)
    Public Shared t_on_brepface As Type = GetType(RMA.OpenNURBS.OnBrepFace)

    Public Shared t_on_mesh As Type = GetType(RMA.OpenNURBS.OnMesh)
#End Region

    ''' <summary>
    ''' With a private constructor and only shared members, the class cannot be instantiated from
    ''' outside and is used purely through its fields.
    ''' </summary>
    Private Sub New()
    End Sub
  End Class
End Namespace
Namespace Grasshopper.Kernel.Parameters.Hints
  ''' <summary>
  ''' Hint whose TypeName is the lowercase "double"; its Cast yields a boxed Double.
  ''' </summary>
  Public Class EH_DoubleHint_CS
    Implements IEH_TypeHint

    ''' <summary>
    ''' Returns a fixed name, so two instances of this hint always report the same TypeName.
    ''' </summary>
    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "double"
      End Get
    End Property
    ''' <summary>
    ''' A new Guid is parsed from the same constant on each read, so the returned values compare
    ''' equal and the hint keeps a stable identity across instances.
    ''' </summary>
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{19FF81A2-DC4F-4035-8DE9-26224C561321}")
      End Get
    End Property

    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim x As Double
      If (EH_Convert.ToDouble(data, x, EH_Conversion.Both) = False) Then Return False
      target = x
      Return True
    End Function
  End Class
  ''' <summary>
  ''' String counterpart of the double hint, with TypeName "string".
  ''' </summary>
  Public Class EH_StringHint_CS
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "string"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{9E93878A-F9C5-4f0a-8A70-584BF09F24BB}")
      End Get
    End Property

    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' x starts as Nothing so the String is definitely assigned before it is passed by reference
      ' to the converter.
      Dim x As String = Nothing
      If (EH_Convert.ToString(data, x, EH_Conversion.Both) = False) Then Return False
      ' Whatever string the converter produced is stored, including one it may have set to Nothing
      ' while still returning True.
      target = x
      Return True
    End Function
  End Class
End Namespace
Namespace Grasshopper.Kernel.Parameters.Hints
  ''' <summary>
  ''' Hint for DateTime values, produced through EH_Convert.ToDate.
  ''' </summary>
  Public Class EH_DateTimeHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "DateTime"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{09BCF900-FE83-4efa-8D32-33D89F7A3E66}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim x As DateTime
      ' On success x holds the converted date; on failure the method returns before target is
      ' touched.
      If (EH_Convert.ToDate(data, x, EH_Conversion.Both) = False) Then Return False
      target = x
      Return True
    End Function
  End Class
  ''' <summary>
  ''' Hint for System.Drawing.Color, imported at the top of the file.
  ''' </summary>
  Public Class EH_ColorHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "Color"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{8DCF3D9A-8973-48fb-B2DF-F788CD11D336}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim x As Color
      ' Color is a structure, so the value stored in target is a boxed Color.
      If (EH_Convert.ToColor(data, x, EH_Conversion.Both) = False) Then Return False
      target = x
      Return True
    End Function
  End Class
End Namespace
Namespace Grasshopper.Kernel.Parameters.Hints
  ''' <summary>
  ''' Point hint; EH_Convert.ToOn3dPoint returns an interface reference, or Nothing when the data
  ''' cannot be read as a point.
  ''' </summary>
  Public Class EH_On3dPointHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "On3dPoint"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{39471161-4C52-4971-B4C2-01722A57FF52}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim S As OpenNURBS.IOn3dPoint = EH_Convert.ToOn3dPoint(data, EH_Conversion.Both)
      If (S Is Nothing) Then Return False
      ' target receives a newly constructed On3dPoint built from S, not S itself, so the object
      ' returned to the caller is not the one the converter handed back.
      target = New OpenNURBS.On3dPoint(S)
      Return True
    End Function
  End Class
  Public Class EH_On3dVectorHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "On3dVector"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{98AFCB7B-4CE7-4a96-82BA-BB48F607D09C}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' Same pattern as the point hint: Nothing from the converter means failure, otherwise a new
      ' On3dVector is built from the interface.
      Dim V As OpenNURBS.IOn3dVector = EH_Convert.ToOn3dVector(data, EH_Conversion.Both)
      If (V Is Nothing) Then Return False
      target = New OpenNURBS.On3dVector(V)
      Return True
    End Function
  End Class
  Public Class EH_OnPlaneHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnPlane"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{271B12AD-E843-4248-8C41-4AD688B07FF3}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' A new OnPlane is constructed from the converted interface before it is stored in target.
      Dim P As OpenNURBS.IOnPlane = EH_Convert.ToOnPlane(data, EH_Conversion.Both)
      If (P Is Nothing) Then Return False
      target = New OpenNURBS.OnPlane(P)
      Return True
    End Function
  End Class
  Public Class EH_OnIntervalHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnInterval"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{D651598D-BB74-4f1f-A748-4C23E5AF0641}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' A new OnInterval is built from the converted interface, or False is returned if conversion
      ' gave Nothing.
      Dim D As OpenNURBS.IOnInterval = EH_Convert.ToOnInterval(data, EH_Conversion.Both)
      If (D Is Nothing) Then Return False
      target = New OpenNURBS.OnInterval(D)
      Return True
    End Function
  End Class
  Public Class EH_OnXFormHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnXForm"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{DF2390F2-9B16-4ae2-8B7E-16D38EEC3716}")
      End Get
    End Property
    ''' <summary>
    ''' Unlike the other hints this one calls no EH_Convert routine; it accepts only data that
    ''' already implements IOnXform and rejects every other type.
    ''' </summary>
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' Nothing is rejected up front, before the type test runs.
      If (data Is Nothing) Then Return False
      If (TypeOf data Is OpenNURBS.IOnXform) Then
        ' The data is cast to IOnXform and used to construct a new OnXform, so target does not
        ' hold the caller's object.
        target = New OpenNURBS.OnXform(DirectCast(data, OpenNURBS.IOnXform))
        Return True
      End If
      Return False
    End Function
  End Class
End Namespace

Namespace Grasshopper.Kernel.Parameters.Hints
  Public Class EH_OnLineHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnLine"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{E6BFD14E-2096-43a2-BD40-78C493394544}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' A new OnLine is built from the converted interface, or False is returned when the
      ' converter gives Nothing.
      Dim L As OpenNURBS.IOnLine = EH_Convert.ToOnLine(data, EH_Conversion.Both)
      If (L Is Nothing) Then Return False
      target = New OpenNURBS.OnLine(L)
      Return True
    End Function
  End Class
  Public Class EH_OnCircleHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnCircle"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{7E623E5C-E348-4105-974F-F094E915F31B}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' A new OnCircle is built from the converted interface, or False is returned when the
      ' converter gives Nothing.
      Dim C As OpenNURBS.IOnCircle = EH_Convert.ToOnCircle(data, EH_Conversion.Both)
      If (C Is Nothing) Then Return False
      target = New OpenNURBS.OnCircle(C)
      Return True
    End Function
  End Class
  Public Class EH_OnArcHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnArc"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{170A1AF0-CE3D-4841-B539-3DA06712F64D}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' A new OnArc is built from the converted interface, or False is returned when the converter
      ' gives Nothing.
      Dim A As OpenNURBS.IOnArc = EH_Convert.ToOnArc(data, EH_Conversion.Both)
      If (A Is Nothing) Then Return False
      target = New OpenNURBS.OnArc(A)
      Return True
    End Function
  End Class
  Public Class EH_OnCurveHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnCurve"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{143AE4CE-F8EC-4328-BC48-4C732D8EAC0D}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim C As OpenNURBS.IOnCurve = EH_Convert.ToOnCurve(data, EH_Conversion.Both)
      If (C Is Nothing) Then Return False
      ' The curve is duplicated with its own DuplicateCurve method instead of a constructor, so
      ' target holds whatever object that method returns.
      target = C.DuplicateCurve()
      Return True
    End Function
  End Class
  Public Class EH_OnSurfaceHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnSurface"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{75B5E5FF-C790-4836-950B-141AA1E4ED13}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim S As OpenNURBS.IOnSurface = EH_Convert.ToOnSurface(data, EH_Conversion.Both)
      If (S Is Nothing) Then Return False
      ' As with curves, the surface is duplicated through DuplicateSurface on the interface and
      ' that result is stored.
      target = S.DuplicateSurface()
      Return True
    End Function
  End Class
  Public Class EH_OnBrepHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnBrep"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{25D42017-6531-48e3-B9DD-A469B7E2A0ED}")
      End Get
    End Property
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      Dim B As OpenNURBS.IOnBrep = EH_Convert.ToOnBrep(data, EH_Conversion.Both)
      If (B Is Nothing) Then Return False
      ' A new OnBrep is constructed from the converted interface.
      target = New OpenNURBS.OnBrep(B)
      Return True
    End Function
  End Class
  Public Class EH_OnMeshHint
    Implements IEH_TypeHint

    Public ReadOnly Property TypeName As String Implements IEH_TypeHint.TypeName
      Get
        Return "OnMesh"
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IEH_TypeHint.HintID
      Get
        Return New Guid("{A8D257BE-E688-44bb-A8E1-4567D845BFDA}")
      End Get
    End Property
    ''' <summary>
    ''' Mesh conversion takes no EH_Conversion argument and runs in two stages instead.
    ''' </summary>
    Public Function Cast(data As Object, <Out()> ByRef target As Object) As Boolean Implements IEH_TypeHint.Cast
      ' ToOnMesh_Primary is tried first, and its result wins whenever it is not Nothing.
      Dim M As OpenNURBS.IOnMesh = EH_Convert.ToOnMesh_Primary(data)
      ' ToOnMesh_Secondary runs only when the primary attempt returned Nothing; reversing the two
      ' lines would change which converter decides for data both could handle.
      If (M Is Nothing) Then M = EH_Convert.ToOnMesh_Secondary(data)
      If (M Is Nothing) Then Return False
      ' Only when both attempts return Nothing does Cast report False; otherwise a new OnMesh is
      ' built from whichever result was found.
      target = New OpenNURBS.OnMesh(M)
      Return True
    End Function
  End Class
End Namespace
