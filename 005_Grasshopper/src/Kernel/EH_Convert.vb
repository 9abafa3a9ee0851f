' Converts loosely typed values between .NET primitives, openNURBS geometry, document object ids
' and the EH_ wrapper types through layers of shared functions. Conversions come in three layers:
' Primary routines that accept only an exact type or its wrapper, Secondary routines that coerce
' by parsing text, measuring geometry or reinterpreting shapes, and dispatchers that take an
' EH_Conversion level and run Primary, Secondary, or Primary then Secondary. ToGoo and ToGeometry
' sit on top and call those dispatchers in a fixed order, so the first reading that succeeds
' decides which wrapper comes back. Secondary routines call one another heavily, for example
' numbers through expression parsing and curves through Guid lookup, and all text goes through
' ParseExpression. The shared fields here are two public tolerances and culture-dependent weekday
' and month names, which are fixed when the class first initialises.
Imports System.Globalization
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Grasshopper.Kernel

  Partial Public NotInheritable Class EH_Convert
    ''' <summary>
    ''' Absolute tolerance passed to IsPlanar, IsLinear and IsArc in the Secondary geometry
    ''' coercions. It is a public, writable Shared field, so changing it changes, for every later
    ''' call, how readily a curve is accepted as a line, arc, circle, plane or planar outline.
    ''' </summary>
    Public Shared comp_tolerance As Double = 0.000001
    ''' <summary>
    ''' Square root of the smallest positive subnormal Double, about 2.2e-162. ToBoolean_Secondary
    ''' uses it as the magnitude at or below which a Double counts as False: 1e-200 gives False and
    ''' 1e-100 gives True.
    ''' </summary>
    Public Shared Epsilon_SQRT As Double = Math.Sqrt(Double.Epsilon)

    ''' <summary>
    ''' The private constructor keeps code outside the class from creating instances; the
    ''' conversions are called through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rounds each edge on its own with Convert.ToInt32, which rounds halves to the even neighbour,
    ''' and rebuilds the rectangle from those edges. The integer width therefore comes from rounded
    ''' edges, not from a rounded width: left 0.5 with width 1 gives edges 0 and 2, so the width
    ''' becomes 2. A NaN or out-of-range coordinate makes Convert.ToInt32 throw OverflowException,
    ''' and this method does not catch it.
    ''' </summary>
    Public Shared Function ToRectangle(ByVal [in] As System.Drawing.RectangleF) As System.Drawing.Rectangle
      Return System.Drawing.Rectangle.FromLTRB(Convert.ToInt32([in].Left), Convert.ToInt32([in].Top), Convert.ToInt32([in].Right), Convert.ToInt32([in].Bottom))
    End Function

    ''' <summary>
    ''' Width and height are rounded separately with half-to-even rounding, so 2.5 becomes 2 and 3.5
    ''' becomes 4. NaN or values outside the Int32 range throw OverflowException.
    ''' </summary>
    Public Shared Function ToSize(ByVal [in] As System.Drawing.SizeF) As System.Drawing.Size
      Dim s As New System.Drawing.Size(Convert.ToInt32([in].Width), Convert.ToInt32([in].Height))
      Return s
    End Function

    ''' <summary>
    ''' Uses the same half-to-even rounding as ToSize, applied to X and Y on their own.
    ''' </summary>
    Public Shared Function ToPoint(ByVal [in] As System.Drawing.PointF) As System.Drawing.Point
      Dim p As New System.Drawing.Point(Convert.ToInt32([in].X), Convert.ToInt32([in].Y))
      Return p
    End Function

#Region "IEH_Goo Conversions"

    ''' <summary>
    ''' Wraps any value as IEH_Goo by trying readings from most specific to most general and
    ''' returning the first match. Nothing stays Nothing, and existing goo is returned as the same
    ''' instance. Plain .NET values are matched by exact type first, so a Single becomes EH_Number
    ''' and a Byte becomes EH_Integer. Next come Primary interval, vector and mesh-face checks, then
    ''' ToGeometry, and only after that the Secondary interval, 2D interval and vector coercions.
    ''' Anything left over is boxed in EH_ObjectWrapper, so non-null input never yields Nothing.
    ''' </summary>
    Public Shared Function ToGoo(ByVal Data As Object) As IEH_Goo

      If Data Is Nothing Then Return Nothing
      If TypeOf Data Is IEH_Goo Then Return DirectCast(Data, IEH_Goo)

      If TypeOf Data Is Boolean Then Return New EH_Boolean(DirectCast(Data, Boolean))
      If TypeOf Data Is Integer Then Return New EH_Integer(DirectCast(Data, Integer))
      If TypeOf Data Is Double Then Return New EH_Number(DirectCast(Data, Double))
      If TypeOf Data Is String Then Return New EH_String(DirectCast(Data, String))
      If TypeOf Data Is Drawing.Color Then Return New EH_Colour(DirectCast(Data, System.Drawing.Color))
      If TypeOf Data Is Single Then Return New EH_Number(DirectCast(Data, Single))
      If TypeOf Data Is Byte Then Return New EH_Integer(DirectCast(Data, Byte))
      ' A raw Guid becomes EH_Guid here, before ToGeometry runs, so ToGoo never sends a raw Guid
      ' to the document-object lookup at the start of ToGeometry.
      If TypeOf Data Is Guid Then Return New EH_Guid(DirectCast(Data, Guid))

      ' The Primary tier takes only values that already are the matching openNURBS or EH_ type.
      ' These checks run before ToGeometry because its Secondary point step reads any IOn3dVector
      ' through ToCoordinates and would otherwise turn a vector into a point.
      Dim EH_Interval As EH_Interval
      EH_Interval = Nothing
      If EH_Convert.ToEHInterval(Data, EH_Conversion.Primary, EH_Interval) Then Return EH_Interval
      Dim EH_Interval2D As EH_Interval2D
      EH_Interval2D = Nothing
      If EH_Convert.ToEHInterval2D(Data, EH_Conversion.Primary, EH_Interval2D) Then Return EH_Interval2D
      Dim EH_Vector As EH_Vector
      EH_Vector = Nothing
      If EH_Convert.ToEHVector(Data, EH_Conversion.Primary, EH_Vector) Then Return EH_Vector

      ' Mesh faces have only this exact-type check; ToGoo makes no Secondary attempt for them
      ' further down.
      Dim EH_MeshFace As EH_MeshFace
      EH_MeshFace = Nothing
      If EH_Convert.ToEHMeshFace_Primary(Data, EH_MeshFace) Then Return EH_MeshFace

      ' ToGeometry returns Nothing when it finds no geometric reading, and that lets control fall
      ' through to the coercing interval and vector attempts below.
      Dim Geometry As IEH_GeometricGoo = ToGeometry(Data)
      If Geometry IsNot Nothing Then Return Geometry

      ' The Secondary attempts come last because they coerce broadly. ToEHInterval_Secondary turns
      ' a curve into its domain and any number-like value n into [0, n]. ToEHVector_Secondary
      ' reads coordinates from colours, planes and parsed text. Running them after ToGeometry
      ' keeps a value as geometry whenever a geometric reading exists.
      If EH_Convert.ToEHInterval(Data, EH_Conversion.Secondary, EH_Interval) Then Return EH_Interval
      If EH_Convert.ToEHInterval2D(Data, EH_Conversion.Secondary, EH_Interval2D) Then Return EH_Interval2D
      If EH_Convert.ToEHVector(Data, EH_Conversion.Secondary, EH_Vector) Then Return EH_Vector

      ' Fallback for values that none of the converters recognised; the original object is kept
      ' inside the wrapper rather than dropped.
      Return New EH_ObjectWrapper(Data)

    End Function

    ''' <summary>
    ''' Turns a value into geometric goo, or returns Nothing. Existing geometric goo passes through
    ''' unchanged. A Guid, raw or EH_Guid, is taken as a document object id and resolved through
    ''' ObjRefToGeometry. Otherwise each type gets an exact-match Primary attempt in the order
    ''' point, plane, line, circle, arc, curve, box, surface, brep, mesh. A Secondary round then
    ''' coerces curves, surfaces, breps and meshes before points and planes.
    ''' </summary>
    Public Shared Function ToGeometry(ByVal Data As Object) As IEH_GeometricGoo

      If Data Is Nothing Then Return Nothing
      If TypeOf Data Is IEH_GeometricGoo Then Return DirectCast(Data, IEH_GeometricGoo)

      Dim EH_Arc As EH_Arc
      Dim EH_Box As EH_Box
      Dim EH_Brep As EH_Brep
      Dim EH_Circle As EH_Circle
      Dim EH_Curve As EH_Curve
      Dim EH_Line As EH_Line
      Dim EH_Mesh As EH_Mesh
      Dim EH_Plane As EH_Plane
      Dim EH_Point As EH_Point
      Dim EH_Surface As EH_Surface
      Dim refID As Guid

      ' The return sits inside this branch, so a Guid that names no supported object ends the
      ' search with Nothing; it is never tried as a point, curve or any other reading.
      If EH_Convert.ToGUID_Primary(Data, refID) Then
        Dim ObjRef As New MRhinoObjRef(refID)
        Return EH_Convert.ObjRefToGeometry(ObjRef)
      End If

      EH_Point = Nothing
      If EH_Convert.ToEHPoint(Data, EH_Conversion.Primary, EH_Point) Then Return EH_Point
      EH_Plane = Nothing
      If EH_Convert.ToEHPlane(Data, EH_Conversion.Primary, EH_Plane) Then Return EH_Plane
      ' The specific analytic shapes are tested before the general curve, so whichever of line,
      ' circle or arc matches first decides the wrapper type.
      EH_Line = Nothing
      If EH_Convert.ToEHLine(Data, EH_Conversion.Primary, EH_Line) Then Return EH_Line
      EH_Circle = Nothing
      If EH_Convert.ToEHCircle(Data, EH_Conversion.Primary, EH_Circle) Then Return EH_Circle
      EH_Arc = Nothing
      If EH_Convert.ToEHArc(Data, EH_Conversion.Primary, EH_Arc) Then Return EH_Arc
      EH_Curve = Nothing
      If EH_Convert.ToEHCurve(Data, EH_Conversion.Primary, EH_Curve) Then Return EH_Curve
      EH_Box = Nothing
      If EH_Convert.ToEHBox(Data, EH_Conversion.Primary, EH_Box) Then Return EH_Box
      EH_Surface = Nothing
      If EH_Convert.ToEHSurface(Data, EH_Conversion.Primary, EH_Surface) Then Return EH_Surface
      EH_Brep = Nothing
      If EH_Convert.ToEHBrep(Data, EH_Conversion.Primary, EH_Brep) Then Return EH_Brep
      EH_Mesh = Nothing
      If EH_Convert.ToEHMesh(Data, EH_Conversion.Primary, EH_Mesh) Then Return EH_Mesh

      ' The Secondary round covers only curve, surface, brep, mesh, point and plane; box, line,
      ' circle and arc get no coercing attempt here. Points and planes come last because their
      ' Secondary routines accept colours, circles, parsed text and other positioned values, and
      ' would reduce a value that has a richer reading to a bare location or frame.
      If EH_Convert.ToEHCurve(Data, EH_Conversion.Secondary, EH_Curve) Then Return EH_Curve
      If EH_Convert.ToEHSurface(Data, EH_Conversion.Secondary, EH_Surface) Then Return EH_Surface
      If EH_Convert.ToEHBrep(Data, EH_Conversion.Secondary, EH_Brep) Then Return EH_Brep
      If EH_Convert.ToEHMesh(Data, EH_Conversion.Secondary, EH_Mesh) Then Return EH_Mesh

      If EH_Convert.ToEHPoint(Data, EH_Conversion.Secondary, EH_Point) Then Return EH_Point
      If EH_Convert.ToEHPlane(Data, EH_Conversion.Secondary, EH_Plane) Then Return EH_Plane

      ' Nothing here tells ToGoo to carry on with its own fallbacks instead of returning.
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds a goo that refers to the document object, created from the object's attribute id, for
    ''' point, mesh, curve, surface and brep objects. Any other geometry type returns Nothing.
    ''' Points go through CreateFromPointObject; the other four use the wrapper constructor that
    ''' takes the id.
    ''' </summary>
    Public Shared Function ObjRefToGeometry(ByVal [in] As MRhinoObjRef) As IEH_GeometricGoo
      ' Checked first, so the type switch and attribute reads below never run on a reference
      ' without geometry.
      If ([in].Geometry Is Nothing) Then Return Nothing

      Dim objrefGeometryType As IRhinoObject.GEOMETRY_TYPE = [in].GeometryType

      If (objrefGeometryType = IRhinoObject.GEOMETRY_TYPE.point_object) Then
        Dim epoint As New Grasshopper.Kernel.Types.EH_Point()
        epoint.CreateFromPointObject(CType([in].Object.Attributes, IOn3dmObjectAttributes).m_uuid)
        Return epoint
      ElseIf (objrefGeometryType = IRhinoObject.GEOMETRY_TYPE.mesh_object) Then
        Return New Grasshopper.Kernel.Types.EH_Mesh(CType([in].Object.Attributes, IOn3dmObjectAttributes).m_uuid)
      ElseIf (objrefGeometryType = IRhinoObject.GEOMETRY_TYPE.curve_object) Then
        Return New Grasshopper.Kernel.Types.EH_Curve(CType([in].Object.Attributes, IOn3dmObjectAttributes).m_uuid)
      ElseIf (objrefGeometryType = IRhinoObject.GEOMETRY_TYPE.surface_object) Then
        Return New Grasshopper.Kernel.Types.EH_Surface(CType([in].Object.Attributes, IOn3dmObjectAttributes).m_uuid)
      ElseIf (objrefGeometryType = IRhinoObject.GEOMETRY_TYPE.brep_object) Then
        Return New Grasshopper.Kernel.Types.EH_Brep(CType([in].Object.Attributes, IOn3dmObjectAttributes).m_uuid)
      End If
      Return Nothing
    End Function

#End Region

#Region "Type to E# type Conversion"

    ''' <summary>
    ''' Exact-type conversion with two ownership modes. When target is Nothing and data already is
    ''' an EH_Boolean, target becomes that same instance (DirectCast copies no data), so later
    ''' changes through either reference are shared. When target exists, its Value is overwritten
    ''' and the caller keeps its own object. A raw Boolean is wrapped in a new EH_Boolean. Any other
    ''' type returns False and leaves target untouched, which is what lets the Both dispatcher hand
    ''' Secondary the caller's original target.
    ''' </summary>
    Public Shared Function ToEHBoolean_Primary(ByVal data As Object, ByRef target As EH_Boolean) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Boolean Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Boolean)
          Return True
        Else
          target.Value = DirectCast(data, EH_Boolean).Value
          Return True
        End If
      End If

      If TypeOf data Is Boolean Then
        If target Is Nothing Then
          target = New EH_Boolean(DirectCast(data, Boolean))
          Return True
        Else
          target.Value = DirectCast(data, Boolean)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Same contract as ToEHBoolean_Primary. Only Integer and EH_Integer are accepted, so Long,
    ''' Short, Byte and Double return False here and are left for ToEHInteger_Secondary.
    ''' </summary>
    Public Shared Function ToEHInteger_Primary(ByVal data As Object, ByRef target As EH_Integer) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Integer Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Integer)
          Return True
        Else
          target.Value = DirectCast(data, EH_Integer).Value
          Return True
        End If
      End If

      If TypeOf data Is Integer Then
        If target Is Nothing Then
          target = New EH_Integer(DirectCast(data, Integer))
          Return True
        Else
          target.Value = DirectCast(data, Integer)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Only Double and EH_Number match. Integer and Single return False here, even though ToGoo
    ''' wraps a Single as EH_Number, and are handled by ToEHNumber_Secondary.
    ''' </summary>
    Public Shared Function ToEHNumber_Primary(ByVal data As Object, ByRef target As EH_Number) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Number Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Number)
          Return True
        Else
          target.Value = DirectCast(data, EH_Number).Value
          Return True
        End If
      End If

      If TypeOf data Is Double Then
        If target Is Nothing Then
          target = New EH_Number(DirectCast(data, Double))
          Return True
        Else
          target.Value = DirectCast(data, Double)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts only Date and EH_Time, with the same pass-through and overwrite rules as
    ''' ToEHBoolean_Primary; text is left for the Secondary tier.
    ''' </summary>
    Public Shared Function ToEHTime_Primary(ByVal data As Object, ByRef target As EH_Time) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Time Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Time)
          Return True
        Else
          target.Value = DirectCast(data, EH_Time).Value
          Return True
        End If
      End If

      If TypeOf data Is Date Then
        If target Is Nothing Then
          target = New EH_Time(DirectCast(data, Date))
          Return True
        Else
          target.Value = DirectCast(data, Date)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts only String and EH_String. Unlike ToEHString_Secondary, it never calls ToString on
    ''' an arbitrary object, so a number returns False here.
    ''' </summary>
    Public Shared Function ToEHString_Primary(ByVal data As Object, ByRef target As EH_String) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_String Then
        If target Is Nothing Then
          target = DirectCast(data, EH_String)
          Return True
        Else
          target.Value = DirectCast(data, EH_String).Value
          Return True
        End If
      End If

      If TypeOf data Is String Then
        If target Is Nothing Then
          target = New EH_String(DirectCast(data, String))
          Return True
        Else
          target.Value = DirectCast(data, String)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Besides EH_Colour, any value ToColor_Primary recognises becomes a colour, namely a
    ''' Drawing.Color or an IOnColor with its alpha carried over. The EH_Colour check runs first, so
    ''' a wrapper is passed through as the same instance instead of being rebuilt.
    ''' </summary>
    Public Shared Function ToEHColour_Primary(ByVal data As Object, ByRef target As EH_Colour) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Colour Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Colour)
          Return True
        Else
          target.Value = DirectCast(data, EH_Colour).Value
          Return True
        End If
      End If

      ' Colour is read only after ToColor_Primary returns True, so its default value never reaches
      ' target.
      Dim Colour As Drawing.Color
      If EH_Convert.ToColor_Primary(data, Colour) Then
        If target Is Nothing Then
          target = New EH_Colour(Colour)
          Return True
        Else
          target.Value = Colour
          Return True
        End If
      End If

      Return False

    End Function

    Public Shared Function ToEHGuid_Primary(ByVal data As Object, ByRef target As EH_Guid) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Guid Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Guid)
          Return True
        Else
          target.Value = DirectCast(data, EH_Guid).Value
          Return True
        End If
      End If

      If TypeOf data Is Guid Then
        If target Is Nothing Then
          target = New EH_Guid(DirectCast(data, Guid))
          Return True
        Else
          target.Value = DirectCast(data, Guid)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Geometric wrappers are updated in place through Set rather than a Value property. An
    ''' IOnInterval is wrapped in a new EH_Interval only when there is no target; an existing target
    ''' takes the interval's values.
    ''' </summary>
    Public Shared Function ToEHInterval_Primary(ByVal data As Object, ByRef target As EH_Interval) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Interval Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Interval)
          Return True
        Else
          target.Set(DirectCast(data, EH_Interval))
          Return True
        End If
      End If

      If TypeOf data Is IOnInterval Then
        If target Is Nothing Then
          target = New EH_Interval(DirectCast(data, IOnInterval))
          Return True
        Else
          target.Set(DirectCast(data, IOnInterval))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Only an existing EH_Interval2D matches, because there is no raw openNURBS counterpart to
    ''' accept. Surfaces and plain intervals reach EH_Interval2D only through
    ''' ToEHInterval2D_Secondary.
    ''' </summary>
    Public Shared Function ToEHInterval2D_Primary(ByVal data As Object, ByRef target As EH_Interval2D) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Interval2D Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Interval2D)
          Return True
        Else
          target.Set(DirectCast(data, EH_Interval2D))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts an EH_Vector, which is shared or copied by the usual rules, or a raw IOn3dVector. A
    ''' point is not accepted here; ToEHVector_Secondary is what turns points into position vectors.
    ''' </summary>
    Public Shared Function ToEHVector_Primary(ByVal data As Object, ByRef target As EH_Vector) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Vector Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Vector)
          Return True
        Else
          target.Set(DirectCast(data, EH_Vector))
          Return True
        End If
      End If

      If TypeOf data Is IOn3dVector Then
        If target Is Nothing Then
          target = New EH_Vector(DirectCast(data, IOn3dVector))
          Return True
        Else
          target.Set(DirectCast(data, IOn3dVector))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts an EH_Point or a raw IOn3dPoint. A Guid naming a point object is handled only by
    ''' ToEHPoint_Secondary.
    ''' </summary>
    Public Shared Function ToEHPoint_Primary(ByVal data As Object, ByRef target As EH_Point) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Point Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Point)
          Return True
        Else
          target.Set(DirectCast(data, EH_Point))
          Return True
        End If
      End If

      If TypeOf data Is IOn3dPoint Then
        If target Is Nothing Then
          target = New EH_Point(DirectCast(data, IOn3dPoint))
          Return True
        Else
          target.Set(DirectCast(data, IOn3dPoint))
          Return True
        End If
      End If

      Return False

    End Function

    Public Shared Function ToEHPlane_Primary(ByVal data As Object, ByRef target As EH_Plane) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Plane Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Plane)
          Return True
        Else
          target.Set(DirectCast(data, EH_Plane))
          Return True
        End If
      End If

      If TypeOf data Is IOnPlane Then
        If target Is Nothing Then
          target = New EH_Plane(DirectCast(data, IOnPlane))
          Return True
        Else
          target.Set(DirectCast(data, IOnPlane))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' An IOnBoundingBox is accepted directly, so an axis-aligned bounding box becomes an EH_Box
    ''' without measuring any geometry.
    ''' </summary>
    Public Shared Function ToEHBox_Primary(ByVal data As Object, ByRef target As EH_Box) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Box Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Box)
          Return True
        Else
          target.Set(DirectCast(data, EH_Box))
          Return True
        End If
      End If

      If TypeOf data Is IOnBoundingBox Then
        If target Is Nothing Then
          target = New EH_Box(DirectCast(data, IOnBoundingBox))
          Return True
        Else
          target.Set(DirectCast(data, IOnBoundingBox))
          Return True
        End If
      End If

      Return False

    End Function

    Public Shared Function ToEHCircle_Primary(ByVal data As Object, ByRef target As EH_Circle) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Circle Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Circle)
          Return True
        Else
          target.Set(DirectCast(data, EH_Circle))
          Return True
        End If
      End If

      If TypeOf data Is IOnCircle Then
        ' An object that is both IOnCircle and IOnArc is refused here, so it is not widened to a
        ' full circle; ToEHArc_Primary takes it instead.
        If TypeOf data Is IOnArc Then Return False
        If target Is Nothing Then
          target = New EH_Circle(DirectCast(data, IOnCircle))
          Return True
        Else
          target.Set(DirectCast(data, IOnCircle))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' IOnArc values are read as arcs with their own span. Because ToEHCircle_Primary refuses them,
    ''' the two Primary routines never both claim the same object.
    ''' </summary>
    Public Shared Function ToEHArc_Primary(ByVal data As Object, ByRef target As EH_Arc) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Arc Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Arc)
          Return True
        Else
          target.Set(DirectCast(data, EH_Arc))
          Return True
        End If
      End If

      If TypeOf data Is IOnArc Then
        If target Is Nothing Then
          target = New EH_Arc(DirectCast(data, IOnArc))
          Return True
        Else
          target.Set(DirectCast(data, IOnArc))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts an EH_Line or a raw IOnLine. A linear curve counts as a line only through
    ''' ToEHLine_Secondary.
    ''' </summary>
    Public Shared Function ToEHLine_Primary(ByVal data As Object, ByRef target As EH_Line) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Line Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Line)
          Return True
        Else
          target.Set(DirectCast(data, EH_Line))
          Return True
        End If
      End If

      If TypeOf data Is IOnLine Then
        If target Is Nothing Then
          target = New EH_Line(DirectCast(data, IOnLine))
          Return True
        Else
          target.Set(DirectCast(data, IOnLine))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Any IOnCurve is accepted through ToOnCurve_Primary and wrapped. That helper's EH_Curve
    ''' branch is never reached from here, because EH_Curve has already been handled above.
    ''' </summary>
    Public Shared Function ToEHCurve_Primary(ByVal data As Object, ByRef target As EH_Curve) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Curve Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Curve)
          Return True
        Else
          target.Set(DirectCast(data, EH_Curve))
          Return True
        End If
      End If

      Dim OnCurve As IOnCurve = ToOnCurve_Primary(data)
      If OnCurve IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Curve(OnCurve)
          Return True
        Else
          target.Set(OnCurve)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Three sources are accepted: an EH_Surface, a raw IOnSurface, and a brep with exactly one
    ''' face. The brep can be a raw IOnBrep or the inner BRep of a valid EH_Brep taken out by
    ''' ToOnBrep_Primary. A brep with two or more faces returns False, so multi-face breps are left
    ''' for ToEHBRep_Primary.
    ''' </summary>
    Public Shared Function ToEHSurface_Primary(ByVal data As Object, ByRef target As EH_Surface) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Surface Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Surface)
          Return True
        Else
          target.Set(DirectCast(data, EH_Surface))
          Return True
        End If
      End If

      If TypeOf data Is IOnSurface Then
        Dim OnSurface As IOnSurface = DirectCast(data, IOnSurface)
        If target Is Nothing Then
          target = New EH_Surface(OnSurface)
          Return True
        Else
          target.Set(OnSurface)
          Return True
        End If
      End If

      Dim Brep As IOnBrep = ToOnBrep_Primary(data)
      ' AndAlso keeps m_F.Count from being read when Brep is Nothing. A face count of one is the
      ' rule that separates a surface from a general brep.
      If Brep IsNot Nothing AndAlso Brep.m_F.Count = 1 Then
        If target Is Nothing Then
          target = New EH_Surface(Brep)
          Return True
        Else
          target.Set(Brep)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts any brep that ToOnBrep_Primary yields: a raw IOnBrep, or the inner BRep of a valid
    ''' EH_Brep or EH_Surface, so a surface wrapper can be widened to a brep. A wrapper that reports
    ''' IsValid False gives False.
    ''' </summary>
    Public Shared Function ToEHBRep_Primary(ByVal data As Object, ByRef target As EH_Brep) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Brep Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Brep)
          Return True
        Else
          target.Set(DirectCast(data, EH_Brep))
          Return True
        End If
      End If

      Dim Brep As IOnBrep = ToOnBrep_Primary(data)
      If Brep IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Brep(Brep)
          Return True
        Else
          target.Set(Brep)
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts an EH_Mesh or a raw IOnMesh. Boxes, planes and Guids become meshes only in
    ''' ToEHMesh_Secondary.
    ''' </summary>
    Public Shared Function ToEHMesh_Primary(ByVal data As Object, ByRef target As EH_Mesh) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_Mesh Then
        If target Is Nothing Then
          target = DirectCast(data, EH_Mesh)
          Return True
        Else
          target.Set(DirectCast(data, EH_Mesh))
          Return True
        End If
      End If

      If TypeOf data Is IOnMesh Then
        If target Is Nothing Then
          target = New EH_Mesh(DirectCast(data, IOnMesh))
          Return True
        Else
          target.Set(DirectCast(data, IOnMesh))
          Return True
        End If
      End If

      Return False

    End Function

    ''' <summary>
    ''' Accepts an EH_MeshFace or a raw IOnMeshFace. ToGoo calls this routine directly, because mesh
    ''' faces have no level dispatcher.
    ''' </summary>
    Public Shared Function ToEHMeshFace_Primary(ByVal data As Object, ByRef target As EH_MeshFace) As Boolean

      If data Is Nothing Then Return False

      If TypeOf data Is EH_MeshFace Then
        If target Is Nothing Then
          target = DirectCast(data, EH_MeshFace)
          Return True
        Else
          target.Set(DirectCast(data, EH_MeshFace))
          Return True
        End If
      End If

      If TypeOf data Is IOnMeshFace Then
        If target Is Nothing Then
          target = New EH_MeshFace(DirectCast(data, IOnMeshFace))
          Return True
        Else
          target.Set(DirectCast(data, IOnMeshFace))
          Return True
        End If
      End If

      Return False

    End Function
#End Region

#Region "E# type conversions"

    ''' <summary>
    ''' The Secondary routines share one shape: a coercing helper produces a plain value, and on
    ''' success either a new wrapper is made or the existing target's Value is replaced. Here
    ''' ToBoolean_Secondary does the coercion, so numbers, expression text and convertible objects
    ''' can become booleans. On failure target is left as it was.
    ''' </summary>
    Public Shared Function ToEHBoolean_Secondary(ByVal data As Object, ByRef target As EH_Boolean) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Boolean
      If EH_Convert.ToBoolean_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Boolean(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' ToInt32_Secondary does the coercion. It rounds doubles half-to-even, maps True and False to
    ''' 1 and 0, turns colours into their packed ARGB value and evaluates expression text.
    ''' </summary>
    Public Shared Function ToEHInteger_Secondary(ByVal data As Object, ByRef target As EH_Integer) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Integer
      If EH_Convert.ToInt32_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Integer(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    Public Shared Function ToEHNumber_Secondary(ByVal data As Object, ByRef target As EH_Number) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Double
      If EH_Convert.ToDouble_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Number(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Delegates to ToDate_Secondary; target is changed only when that call succeeds.
    ''' </summary>
    Public Shared Function ToEHTime_Secondary(ByVal data As Object, ByRef target As EH_Time) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Date
      If EH_Convert.ToDate_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Time(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Always succeeds for non-null data, because ToString_Secondary falls back to the object's own
    ''' ToString. Through the Both dispatcher, that makes any non-null value convertible to
    ''' EH_String.
    ''' </summary>
    Public Shared Function ToEHString_Secondary(ByVal data As Object, ByRef target As EH_String) As Boolean

      If data Is Nothing Then Return False

      Dim Value As String = Nothing
      If EH_Convert.ToString_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_String(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' ToColor_Secondary reads packed ARGB integers, colour text, and vectors whose components in
    ''' [-1, 1] map to channels in [0, 255].
    ''' </summary>
    Public Shared Function ToEHColour_Secondary(ByVal data As Object, ByRef target As EH_Colour) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Drawing.Color
      If EH_Convert.ToColor_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Colour(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Delegates to ToGUID_Secondary, with the usual create-or-overwrite handling of target on
    ''' success.
    ''' </summary>
    Public Shared Function ToEHGuid_Secondary(ByVal data As Object, ByRef target As EH_Guid) As Boolean

      If data Is Nothing Then Return False

      Dim Value As Guid
      If EH_Convert.ToGUID_Secondary(data, Value) Then
        If target Is Nothing Then
          target = New EH_Guid(Value)
          Return True
        Else
          target.Value = Value
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Uses ToOnInterval_Secondary, so a curve gives its domain, a line [0, 1], a full circle [0,
    ''' 2π], text is parsed as an interval, and a plain number n becomes [0, n].
    ''' </summary>
    Public Shared Function ToEHInterval_Secondary(ByVal data As Object, ByRef target As EH_Interval) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnInterval = ToOnInterval_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Interval(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' A surface found at either level gives its U and V domains. Otherwise any interval reading
    ''' becomes the first domain, paired with the zero-width [0, 0] as the second. For example the
    ''' number 4 reads as the interval [0, 4], so the result is U [0, 4] and V [0, 0].
    ''' </summary>
    Public Shared Function ToEHInterval2D_Secondary(ByVal data As Object, ByRef target As EH_Interval2D) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnSurface = ToOnSurface(data, EH_Conversion.Both)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Interval2D(Value.Domain(0), Value.Domain(1))
          Return True
        Else
          target.Set(Value.Domain(0), Value.Domain(1))
          Return True
        End If
      End If

      Dim I As IOnInterval = ToOnInterval(data, EH_Conversion.Both)
      If I IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Interval2D(I, New OnInterval(0, 0))
          Return True
        Else
          target.Set(I, New OnInterval(0, 0))
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' ToOn3dVector_Secondary sets the order. A point becomes its position vector, a line the
    ''' vector from its start to its end, a plane its z axis, and other positioned values their
    ''' coordinates.
    ''' </summary>
    Public Shared Function ToEHVector_Secondary(ByVal data As Object, ByRef target As EH_Vector) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOn3dVector = ToOn3dVector_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Vector(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' A Guid is taken as the id of a document point object. The target, created first if it was
    ''' Nothing, is loaded with CreateFromPointObject, and the result is its IsValid. A Guid naming
    ''' a non-point object therefore returns False even though target may already hold a new
    ''' EH_Point. Any other value is read through ToOn3dPoint_Secondary, which means through
    ''' ToCoordinates.
    ''' </summary>
    Public Shared Function ToEHPoint_Secondary(ByVal data As Object, ByRef target As EH_Point) As Boolean

      If data Is Nothing Then Return False

      Dim ID As Guid
      If ToGUID(data, ID, EH_Conversion.Both) Then
        If target Is Nothing Then
          target = New EH_Point
        End If
        target.CreateFromPointObject(ID)
        Return target.IsValid
      End If

      Dim Value As IOn3dPoint = ToOn3dPoint_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Point(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' ToOnPlane_Secondary supplies the plane. Points and coordinates give XY-aligned frames,
    ''' circles, arcs and boxes give their own planes, lines give a plane normal to them, and planar
    ''' curves or surfaces give a fitted plane.
    ''' </summary>
    Public Shared Function ToEHPlane_Secondary(ByVal data As Object, ByRef target As EH_Plane) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnPlane = ToOnPlane_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Plane(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Any value ToGeometry can read becomes the box of its bounding box, so a curve, mesh or point
    ''' gives the axis-aligned box around it. The whole ToGeometry cascade runs, including Guid
    ''' lookup.
    ''' </summary>
    Public Shared Function ToEHBox_Secondary(ByVal data As Object, ByRef target As EH_Box) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IEH_GeometricGoo = ToGeometry(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Box(Value.Boundingbox)
          Return True
        Else
          target.Set(Value.Boundingbox)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' A circle is recovered from an arc, as that arc's full circle, or from a curve that is planar
    ''' and arc-shaped within comp_tolerance.
    ''' </summary>
    Public Shared Function ToEHCircle_Secondary(ByVal data As Object, ByRef target As EH_Circle) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnCircle = ToOnCircle_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Circle(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' A full circle becomes a 0 to 2π arc. A planar curve that passes IsArc gives the arc that was
    ''' found, with its real span.
    ''' </summary>
    Public Shared Function ToEHArc_Secondary(ByVal data As Object, ByRef target As EH_Arc) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnArc = ToOnArc_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Arc(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Succeeds only for curves that are linear within comp_tolerance, reduced to the segment
    ''' between their end points.
    ''' </summary>
    Public Shared Function ToEHLine_Secondary(ByVal data As Object, ByRef target As EH_Line) As Boolean

      If data Is Nothing Then Return False

      Dim Value As IOnLine = ToOnLine_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Line(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' For a Guid, the wrapper is pointed at the document object through ReferenceID and the result
    ''' is whatever IsValid reports. An existing target has its reference replaced even when the
    ''' result is False. Any other value is coerced to an openNURBS curve and wrapped, either new or
    ''' through Set.
    ''' </summary>
    Public Shared Function ToEHCurve_Secondary(ByVal data As Object, ByRef target As EH_Curve) As Boolean

      If data Is Nothing Then Return False

      Dim ID As Guid
      If ToGUID(data, ID, EH_Conversion.Both) Then
        If target Is Nothing Then
          target = New EH_Curve(ID)
        Else
          target.ReferenceID = ID
        End If
        Return target.IsValid
      End If

      Dim Value As IOnCurve = ToOnCurve_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Curve(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Guid handling is the same as in ToEHCurve_Secondary. Other data must coerce to a brep with
    ''' exactly one face, so a plane, sphere, cone, torus, Bezier patch or closed planar curve can
    ''' qualify, while any multi-face brep is refused.
    ''' </summary>
    Public Shared Function ToEHSurface_Secondary(ByVal data As Object, ByRef target As EH_Surface) As Boolean

      If data Is Nothing Then Return False

      Dim ID As Guid
      If ToGUID(data, ID, EH_Conversion.Both) Then
        If target Is Nothing Then
          target = New EH_Surface(ID)
        Else
          target.ReferenceID = ID
        End If
        Return target.IsValid
      End If

      Dim Value As IOnBrep = ToOnBrep_Secondary(data)
      If Value IsNot Nothing AndAlso Value.m_F.Count = 1 Then
        If target Is Nothing Then
          target = New EH_Surface(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Guid handling is the same as in ToEHCurve_Secondary. Other data becomes whatever brep
    ''' ToOnBrep_Secondary can build, such as a box, a planar surface, a surface of revolution or a
    ''' filled closed planar curve.
    ''' </summary>
    Public Shared Function ToEHBRep_Secondary(ByVal data As Object, ByRef target As EH_Brep) As Boolean

      If data Is Nothing Then Return False

      Dim ID As Guid
      If ToGUID(data, ID, EH_Conversion.Both) Then
        If target Is Nothing Then
          target = New EH_Brep(ID)
        Else
          target.ReferenceID = ID
        End If
        Return target.IsValid
      End If

      Dim Value As IOnBrep = ToOnBrep_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Brep(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Guid handling is the same as in ToEHCurve_Secondary. Other data goes through
    ''' ToOnMesh_Secondary, so boxes and planes can be meshed.
    ''' </summary>
    Public Shared Function ToEHMesh_Secondary(ByVal data As Object, ByRef target As EH_Mesh) As Boolean

      If data Is Nothing Then Return False

      Dim ID As Guid
      If ToGUID(data, ID, EH_Conversion.Both) Then
        If target Is Nothing Then
          target = New EH_Mesh(ID)
        Else
          target.ReferenceID = ID
        End If
        Return target.IsValid
      End If

      Dim Value As IOnMesh = ToOnMesh_Secondary(data)
      If Value IsNot Nothing Then
        If target Is Nothing Then
          target = New EH_Mesh(Value)
          Return True
        Else
          target.Set(Value)
          Return True
        End If
      End If

      Return False
    End Function

#End Region

#Region "Returns true if conversion succeeds"

    ''' <summary>
    ''' Level dispatcher, and every ToEH* dispatcher below has the same shape. Primary and Secondary
    ''' run on their own, while Both runs Primary and falls back to Secondary. Primary leaves target
    ''' untouched when it fails, so Secondary sees the caller's original target. A level outside
    ''' these three cases matches no Case, and the function ends without a Return, which yields the
    ''' default False.
    ''' </summary>
    Public Shared Function ToEHBoolean(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Boolean) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHBoolean_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHBoolean_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHBoolean_Primary(data, target) Then Return True
          Return ToEHBoolean_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHInteger(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Integer) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHInteger_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHInteger_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHInteger_Primary(data, target) Then Return True
          Return ToEHInteger_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHNumber(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Number) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHNumber_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHNumber_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHNumber_Primary(data, target) Then Return True
          Return ToEHNumber_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHTime(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Time) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHTime_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHTime_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHTime_Primary(data, target) Then Return True
          Return ToEHTime_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHString(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_String) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHString_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHString_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHString_Primary(data, target) Then Return True
          Return ToEHString_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHGuid(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Guid) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHGuid_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHGuid_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHGuid_Primary(data, target) Then Return True
          Return ToEHGuid_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHColour(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Colour) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHColour_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHColour_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHColour_Primary(data, target) Then Return True
          Return ToEHColour_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHInterval(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Interval) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHInterval_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHInterval_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHInterval_Primary(data, target) Then Return True
          Return ToEHInterval_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHInterval2D(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Interval2D) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHInterval2D_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHInterval2D_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHInterval2D_Primary(data, target) Then Return True
          Return ToEHInterval2D_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHPoint(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Point) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHPoint_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHPoint_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHPoint_Primary(data, target) Then Return True
          Return ToEHPoint_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHVector(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Vector) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHVector_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHVector_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHVector_Primary(data, target) Then Return True
          Return ToEHVector_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHPlane(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Plane) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHPlane_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHPlane_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHPlane_Primary(data, target) Then Return True
          Return ToEHPlane_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHBox(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Box) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHBox_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHBox_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHBox_Primary(data, target) Then Return True
          Return ToEHBox_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHLine(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Line) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHLine_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHLine_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHLine_Primary(data, target) Then Return True
          Return ToEHLine_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHCircle(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Circle) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHCircle_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHCircle_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHCircle_Primary(data, target) Then Return True
          Return ToEHCircle_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHArc(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Arc) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHArc_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHArc_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHArc_Primary(data, target) Then Return True
          Return ToEHArc_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHCurve(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Curve) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHCurve_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHCurve_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHCurve_Primary(data, target) Then Return True
          Return ToEHCurve_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHSurface(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Surface) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHSurface_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHSurface_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHSurface_Primary(data, target) Then Return True
          Return ToEHSurface_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHBrep(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Brep) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHBRep_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHBRep_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHBRep_Primary(data, target) Then Return True
          Return ToEHBRep_Secondary(data, target)
      End Select
    End Function

    Public Shared Function ToEHMesh(ByVal data As Object, ByVal conversion_level As EH_Conversion, ByRef target As EH_Mesh) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          Return ToEHMesh_Primary(data, target)
        Case EH_Conversion.Secondary
          Return ToEHMesh_Secondary(data, target)
        Case EH_Conversion.Both
          If ToEHMesh_Primary(data, target) Then Return True
          Return ToEHMesh_Secondary(data, target)
      End Select
    End Function

#End Region

#Region "ON Conversions"
#Region "Primary"
    ''' <summary>
    ''' The openNURBS Primary helpers only reinterpret: they return the same object cast to the
    ''' requested interface, or Nothing. Nothing new is built, so the result may be the caller's own
    ''' instance.
    ''' </summary>
    Public Shared Function ToOnInterval_Primary(ByVal data As Object) As IOnInterval
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnInterval Then Return DirectCast(data, IOnInterval)
      Return Nothing
    End Function

    ''' <summary>
    ''' Besides a raw IOn3dPoint, an EH_Point is unwrapped to its Point, so callers can read a
    ''' position from either form.
    ''' </summary>
    Public Shared Function ToOn3dPoint_Primary(ByVal data As Object) As IOn3dPoint
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOn3dPoint Then Return DirectCast(data, IOn3dPoint)

      If TypeOf data Is EH_Point Then Return DirectCast(data, EH_Point).Point

      Return Nothing
    End Function

    Public Shared Function ToOn3dVector_Primary(ByVal data As Object) As IOn3dVector
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOn3dVector Then Return DirectCast(data, IOn3dVector)

      Return Nothing
    End Function

    Public Shared Function ToOnPlane_Primary(ByVal data As Object) As IOnPlane
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnPlane Then Return DirectCast(data, IOnPlane)

      Return Nothing
    End Function

    Public Shared Function ToOnBoundingBox_Primary(ByVal data As Object) As IOnBoundingBox
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnBoundingBox Then Return DirectCast(data, IOnBoundingBox)

      Return Nothing
    End Function

    Public Shared Function ToOnLine_Primary(ByVal data As Object) As IOnLine
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnLine Then Return DirectCast(data, IOnLine)

      Return Nothing
    End Function

    Public Shared Function ToOnCircle_Primary(ByVal data As Object) As IOnCircle
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnCircle Then Return DirectCast(data, IOnCircle)

      Return Nothing
    End Function

    Public Shared Function ToOnArc_Primary(ByVal data As Object) As IOnArc
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnArc Then Return DirectCast(data, IOnArc)

      Return Nothing
    End Function

    Public Shared Function ToOnCurve_Primary(ByVal data As Object) As IOnCurve
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnCurve Then Return DirectCast(data, IOnCurve)
      If TypeOf data Is EH_Curve Then Return DirectCast(data, EH_Curve).Curve

      Return Nothing
    End Function

    ''' <summary>
    ''' EH_Brep and EH_Surface are unwrapped only when IsValid, so an invalid wrapper reads as no
    ''' brep at all and its BRep property is never returned.
    ''' </summary>
    Public Shared Function ToOnBrep_Primary(ByVal data As Object) As IOnBrep
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnBrep Then Return DirectCast(data, IOnBrep)

      If TypeOf data Is EH_Brep Then
        Dim Brep As EH_Brep = DirectCast(data, EH_Brep)
        If Not Brep.IsValid Then Return Nothing
        Return Brep.BRep
      End If

      If TypeOf data Is EH_Surface Then
        Dim Surface As EH_Surface = DirectCast(data, EH_Surface)
        If Not Surface.IsValid Then Return Nothing
        Return Surface.BRep
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' An EH_Mesh is unwrapped only when IsValid; an invalid wrapper gives Nothing, just like an
    ''' unrelated type.
    ''' </summary>
    Public Shared Function ToOnMesh_Primary(ByVal data As Object) As IOnMesh
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnMesh Then Return DirectCast(data, IOnMesh)

      If TypeOf data Is EH_Mesh Then
        Dim Mesh As EH_Mesh = DirectCast(data, EH_Mesh)
        If Not Mesh.IsValid Then Return Nothing
        Return Mesh.Mesh
      End If

      Return Nothing
    End Function
#End Region
#Region "Secondary"
    Public Shared Function ToOnInterval_Secondary(ByVal data As Object) As IOnInterval
      If data Is Nothing Then Return Nothing

      Dim curve As IOnCurve = EH_Convert.ToOnCurve_Primary(data)
      If curve IsNot Nothing Then
        Return DirectCast(curve, IOnCurve).Domain()
      End If

      Dim Length As Double
      Dim line As IOnLine = EH_Convert.ToOnLine_Primary(data)
      If line IsNot Nothing Then
        ' The line's length is not used: every line maps to the unit interval.
        Return New OnInterval(0, 1)
      End If

      Dim circle As IOnCircle = EH_Convert.ToOnCircle_Primary(data)
      ' Arcs are excluded, so an object that is both IOnCircle and IOnArc gets its real angular
      ' range from DomainRadians below instead of a full turn.
      If circle IsNot Nothing AndAlso Not TypeOf data Is IOnArc Then
        Return New OnInterval(0, 2 * Math.PI)
      End If

      Dim arc As IOnArc = EH_Convert.ToOnArc_Primary(data)
      If arc IsNot Nothing Then
        Return arc.DomainRadians()
      End If

      Dim Text As String = Nothing
      If EH_Convert.ToString_Primary(data, Text) Then
        Dim EH_Interval As EH_Interval = Nothing
        If EH_Interval.TryParseString(Text, EH_Interval) Then
          Return EH_Interval
        End If
      End If

      ' A Double or EH_Number n gives [0, n]; a negative n gives a decreasing interval such as [0,
      ' -3].
      If EH_Convert.ToDouble_Primary(data, Length) Then
        Return New OnInterval(0, Length)
      End If

      If EH_Convert.ToDouble_Secondary(data, Length) Then
        Return New OnInterval(0, Length)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Relies entirely on ToCoordinates, so the accepted inputs and their order are that method's.
    ''' The fourth coordinate w is read but dropped, and Nothing data simply makes ToCoordinates
    ''' return False.
    ''' </summary>
    Public Shared Function ToOn3dPoint_Secondary(ByVal data As Object) As IOn3dPoint
      Dim X, Y, Z, W As Double
      W = 0
      If EH_Convert.ToCoordinates(data, X, Y, Z, W) Then Return New On3dPoint(X, Y, Z)
      Return Nothing
    End Function

    ''' <summary>
    ''' Readings are tried in order: a point (raw or EH_Point) as its position vector, a line at
    ''' either level, a plane's normal, and finally any coordinates ToCoordinates can extract, such
    ''' as colour channels or parsed text.
    ''' </summary>
    Public Shared Function ToOn3dVector_Secondary(ByVal data As Object) As IOn3dVector
      If data Is Nothing Then Return Nothing

      Dim Point As IOn3dPoint = EH_Convert.ToOn3dPoint_Primary(data)
      If Point IsNot Nothing Then Return New On3dVector(Point.x, Point.y, Point.z)

      Dim Line As IOnLine = ToOnLine(data, EH_Conversion.Both)
      ' Tangent is a unit vector, so multiplying by Length gives the vector from start to end: a
      ' line from (1, 0, 0) to (1, 3, 0) gives (0, 3, 0).
      If Line IsNot Nothing Then Return Line.Tangent * Line.Length

      ' Only the plane's normal is kept; its origin and in-plane axes are discarded.
      Dim Plane As IOnPlane = EH_Convert.ToOnPlane(data, EH_Conversion.Both)
      If Plane IsNot Nothing Then Return Plane.zaxis

      Dim X, Y, Z, W As Double
      W = 0
      If EH_Convert.ToCoordinates(data, X, Y, Z, W) Then Return New On3dVector(X, Y, Z)

      Return Nothing
    End Function

    ''' <summary>
    ''' Builds a plane from the first reading that applies. A point gives a world-XY-aligned plane
    ''' through it, a box its own plane, a circle or arc the plane it lies in, and a line a plane
    ''' through its start. A planar curve or surface gives its fitted plane, and any coordinates
    ''' give an XY-aligned plane at that spot. A curve or surface that is not planar within
    ''' comp_tolerance ends the search with Nothing and never reaches the coordinate route.
    ''' </summary>
    Public Shared Function ToOnPlane_Secondary(ByVal data As Object) As IOnPlane
      If data Is Nothing Then Return Nothing

      Dim EH_Point As IOn3dPoint = ToOn3dPoint_Primary(data)
      If EH_Point IsNot Nothing Then Return New OnPlane(EH_Point, New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))

      If TypeOf data Is EH_Box Then Return DirectCast(data, EH_Box).Plane

      Dim circle As IOnCircle = EH_Convert.ToOnCircle_Primary(data)
      If circle IsNot Nothing Then Return circle.plane

      Dim arc As IOnArc = EH_Convert.ToOnArc_Primary(data)
      If arc IsNot Nothing Then Return DirectCast(arc, IOnCircle).plane

      Dim line As IOnLine = ToOnLine(data, EH_Conversion.Both)
      ' The two-argument OnPlane constructor takes an origin and a normal, so the line stands
      ' perpendicular to the resulting plane rather than lying in it.
      If line IsNot Nothing Then Return New OnPlane(line.from, CType(line.Tangent, IOn3dVector))

      Dim curve As IOnCurve = ToOnCurve(data, EH_Conversion.Both)
      If curve IsNot Nothing Then
        Dim plane As New OnPlane
        If curve.IsPlanar(plane, EH_Convert.comp_tolerance) Then Return plane
        Return Nothing
      End If

      Dim surface As IOnSurface = EH_Convert.ToOnSurface_Secondary(data)
      If surface IsNot Nothing Then
        Dim plane As New OnPlane
        If surface.IsPlanar(plane, EH_Convert.comp_tolerance) Then Return plane
        Return Nothing
      End If


      Dim X, Y, Z, W As Double
      W = 0
      If EH_Convert.ToCoordinates(data, X, Y, Z, W) Then Return New OnPlane(New On3dPoint(X, Y, Z), New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))

      Return Nothing
    End Function

    ''' <summary>
    ''' Any curve that is linear within comp_tolerance collapses to the straight segment between its
    ''' end points, so its parameterisation is lost; a non-linear curve gives Nothing.
    ''' </summary>
    Public Shared Function ToOnLine_Secondary(ByVal data As Object) As OnLine
      If data Is Nothing Then Return Nothing

      Dim curve As IOnCurve = ToOnCurve(data, EH_Conversion.Both)
      If curve IsNot Nothing Then
        If Not curve.IsLinear(EH_Convert.comp_tolerance) Then Return Nothing
        Return New OnLine(curve.PointAtStart, curve.PointAtEnd)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' An arc is widened to its full circle. A general curve must first yield a plane from IsPlanar
    ''' and then pass IsArc in that plane, so an open arc-shaped curve also qualifies and is widened
    ''' to the full circle of that arc.
    ''' </summary>
    Public Shared Function ToOnCircle_Secondary(ByVal data As Object) As OnCircle
      If data Is Nothing Then Return Nothing

      Dim arc As IOnArc = EH_Convert.ToOnArc_Primary(data)
      If arc IsNot Nothing Then Return New OnCircle(arc)

      Dim curve As IOnCurve = ToOnCurve(data, EH_Conversion.Both)
      If curve IsNot Nothing Then
        Dim plane As New OnPlane
        If curve.IsPlanar(plane, EH_Convert.comp_tolerance) Then
          Dim foundArc As New OnArc
          If curve.IsArc(plane, foundArc, EH_Convert.comp_tolerance) Then
            Return New OnCircle(foundArc)
          End If
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A full circle that is not itself an arc becomes an arc from 0 to 2π. A curve must be planar
    ''' and pass IsArc within comp_tolerance, and then the arc found is returned with its actual
    ''' span.
    ''' </summary>
    Public Shared Function ToOnArc_Secondary(ByVal data As Object) As OnArc
      If data Is Nothing Then Return Nothing

      Dim circle As IOnCircle = EH_Convert.ToOnCircle_Primary(data)
      If circle IsNot Nothing AndAlso Not TypeOf data Is IOnArc Then Return New OnArc(circle, New OnInterval(0, 2 * Math.PI))

      Dim curve As IOnCurve = ToOnCurve(data, EH_Conversion.Both)
      If curve IsNot Nothing Then
        Dim plane As New OnPlane
        If curve.IsPlanar(plane, EH_Convert.comp_tolerance) Then
          Dim Arc As New OnArc
          If curve.IsArc(plane, Arc, EH_Convert.comp_tolerance) Then
            Return Arc
          End If
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Wraps analytic shapes in openNURBS curve objects: lines as line curves, polylines as
    ''' polyline curves, arcs and circles as arc curves, and ellipses in their NURBS form. Arcs are
    ''' tested before circles, so an object that is both keeps its span. A Guid resolves to a
    ''' duplicate of the referenced document curve rather than the document's own curve. A Guid
    ''' naming no object, or an object without a curve, gives Nothing.
    ''' </summary>
    Public Shared Function ToOnCurve_Secondary(ByVal data As Object) As IOnCurve
      If data Is Nothing Then Return Nothing

      Dim Line As IOnLine = ToOnLine_Primary(data)
      If Line IsNot Nothing Then Return New OnLineCurve(Line)

      If TypeOf data Is IOnPolyline Then
        Dim nurbs As IOnPolyline = DirectCast(data, IOnPolyline)
        Return New OnPolylineCurve(nurbs)
      End If

      Dim arc As IOnArc = EH_Convert.ToOnArc_Primary(data)
      If arc IsNot Nothing Then Return New OnArcCurve(arc)

      Dim circle As IOnCircle = EH_Convert.ToOnCircle_Primary(data)
      If circle IsNot Nothing Then Return New OnArcCurve(circle)

      If TypeOf data Is IOnEllipse Then
        Dim Ellipse As IOnEllipse = DirectCast(data, IOnEllipse)
        Dim nurbs As New OnNurbsCurve
        Ellipse.GetNurbForm(nurbs)
        Return nurbs
      End If

      Dim refID As Guid
      If ToGUID(data, refID, EH_Conversion.Both) Then
        Dim ObjRef As New MRhinoObjRef(refID)
        If ObjRef.Object Is Nothing Then Return Nothing
        If ObjRef.Curve Is Nothing Then Return Nothing
        Return ObjRef.Curve.DuplicateCurve()
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A single-face brep gives a duplicate of its surface at index 0, and a brep with any other
    ''' face count gives Nothing. Planes become plane surfaces, and spheres, cones and tori their
    ''' surface-of-revolution form. A Bezier patch is converted to NURBS only when GetNurbForm
    ''' succeeds, and otherwise falls through to the Guid check. A Guid is resolved to the document
    ''' object's brep and run back through this method.
    ''' </summary>
    Public Shared Function ToOnSurface_Secondary(ByVal data As Object) As IOnSurface
      If data Is Nothing Then Return Nothing

      Dim Brep As IOnBrep = ToOnBrep_Primary(data)
      If Brep IsNot Nothing Then
        If Brep.m_F.Count <> 1 Then Return Nothing
        Return Brep.m_S(0).DuplicateSurface()
      End If

      Dim plane As IOnPlane = EH_Convert.ToOnPlane_Primary(data)
      If plane IsNot Nothing Then Return New OnPlaneSurface(plane)

      If TypeOf data Is IOnSphere Then
        Dim sphere As IOnSphere = DirectCast(data, IOnSphere)
        Dim ON_RevSurface As IOnRevSurface = sphere.RevSurfaceForm()
        Return ON_RevSurface
      End If

      If TypeOf data Is IOnCone Then
        Dim cone As IOnCone = DirectCast(data, IOnCone)
        Dim ON_RevSurface As IOnRevSurface = cone.RevSurfaceForm()
        Return ON_RevSurface
      End If

      If TypeOf data Is IOnTorus Then
        Dim torus As IOnTorus = DirectCast(data, IOnTorus)
        Dim ON_RevSurface As IOnRevSurface = torus.RevSurfaceForm()
        Return ON_RevSurface
      End If

      If TypeOf data Is IOnBezierSurface Then
        Dim Bezier As IOnBezierSurface = DirectCast(data, IOnBezierSurface)
        Dim nurbs As New OnNurbsSurface
        If Bezier.GetNurbForm(nurbs) Then Return nurbs
      End If

      Dim refID As Guid
      If ToGUID(data, refID, EH_Conversion.Both) Then
        Dim ObjRef As New MRhinoObjRef(refID)
        If ObjRef.Object Is Nothing Then Return Nothing
        If ObjRef.Brep Is Nothing Then Return Nothing
        ' The recursion ends after one step: the argument is an IOnBrep, which the first check
        ' handles before any Guid lookup.
        Return ToOnSurface_Secondary(ObjRef.Brep)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Builds a brep from boxes, planes, spheres, cones, tori, bounding boxes, Bezier patches,
    ''' document ids and closed planar curves, in that order. The first shape that matches returns,
    ''' even if its own conversion yields Nothing.
    ''' </summary>
    Public Shared Function ToOnBrep_Secondary(ByVal data As Object) As IOnBrep
      If data Is Nothing Then Return Nothing

      If TypeOf data Is EH_Box Then Return DirectCast(data, EH_Box).BRep()

      Dim plane As IOnPlane = EH_Convert.ToOnPlane_Primary(data)
      If plane IsNot Nothing Then Return (New OnPlaneSurface(plane)).BrepForm()

      If TypeOf data Is IOnSphere Then
        Dim sphere As IOnSphere = DirectCast(data, IOnSphere)
        Dim ON_RevSurface As IOnRevSurface = sphere.RevSurfaceForm()
        Return ON_RevSurface.BrepForm()
      End If

      If TypeOf data Is IOnCone Then
        Dim cone As IOnCone = DirectCast(data, IOnCone)
        Dim ON_RevSurface As IOnRevSurface = cone.RevSurfaceForm()
        Return ON_RevSurface.BrepForm()
      End If

      If TypeOf data Is IOnTorus Then
        Dim torus As IOnTorus = DirectCast(data, IOnTorus)
        Dim ON_RevSurface As IOnRevSurface = torus.RevSurfaceForm()
        Return ON_RevSurface.BrepForm()
      End If

      ' The eight corners from GetCorners are copied, in the order produced, into a plain
      ' On3dPoint array with indices 0 to 7, which ON_BrepBox takes as its corner list.
      If TypeOf data Is IOnBoundingBox Then
        Dim bbox As IOnBoundingBox = DirectCast(data, IOnBoundingBox)
        Dim Corners As New On3dPointArray
        bbox.GetCorners(Corners)
        Dim corners_ As On3dPoint() = New On3dPoint(7) {}
        Dim i As Integer = 0
        While i <= 7
          corners_(i) = Corners.Item(i)
          i += 1

        End While
        Return OnUtil.ON_BrepBox(CType(corners_, IOn3dPoint()))
      End If

      If TypeOf data Is IOnBezierSurface Then
        Dim Bezier As IOnBezierSurface = DirectCast(data, IOnBezierSurface)
        Dim nurbs As New OnNurbsSurface
        If Bezier.GetNurbForm(nurbs) Then Return nurbs.BrepForm
      End If

      Dim refID As Guid
      ' A Guid is resolved only as a brep. When the referenced object has no brep, the method
      ' returns Nothing here and never tries the curve route below. On success the result is a new
      ' OnBrep built from the document brep.
      If ToGUID(data, refID, EH_Conversion.Both) Then
        Dim ObjRef As New MRhinoObjRef(refID)
        If ObjRef.Object Is Nothing Then Return Nothing
        If ObjRef.Brep Is Nothing Then Return Nothing
        Return (New OnBrep(ObjRef.Brep))
      End If

      ' A closed curve that is planar within comp_tolerance is filled into a planar brep.
      ' RhinoMakePlanarBreps may produce several breps, and only a single result is accepted.
      Dim curve As IOnCurve = ToOnCurve(data, EH_Conversion.Both)
      If curve IsNot Nothing Then
        If curve.IsClosed Then
          Dim curvePlane As New OnPlane
          If curve.IsPlanar(curvePlane, EH_Convert.comp_tolerance) Then
            Dim Outs As OnBrep() = Nothing
            Dim curves As IOnCurve() = New IOnCurve(0) {}
            curves(0) = curve
            If RhUtil.RhinoMakePlanarBreps(curves, Outs) Then
              If Outs.Length = 1 Then
                Return Outs(0)
              End If
            End If
          End If
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A raw bounding box is first wrapped as EH_Box, so both box forms share the EH_Box.Mesh
    ''' route. A plane becomes a 2 by 2 mesh over the square from -1 to 1 in both plane directions,
    ''' whatever the input. A Guid gives a new OnMesh built from the referenced document mesh, or
    ''' Nothing when no object or no mesh is found.
    ''' </summary>
    Public Shared Function ToOnMesh_Secondary(ByVal data As Object) As OnMesh
      If data Is Nothing Then Return Nothing

      If TypeOf data Is IOnBoundingBox Then data = New EH_Box(DirectCast(data, IOnBoundingBox))

      If TypeOf data Is EH_Box Then Return DirectCast(data, EH_Box).Mesh

      Dim plane As IOnPlane = EH_Convert.ToOnPlane_Primary(data)
      If plane IsNot Nothing Then
        Dim mesh As OnMesh = RhUtil.RhinoMeshPlane(plane, New OnInterval(-1, 1), New OnInterval(-1, 1), 2, 2)
        Return mesh
      End If

      Dim refID As Guid
      If ToGUID(data, refID, EH_Conversion.Both) Then
        Dim ObjRef As New MRhinoObjRef(refID)
        If ObjRef.Object Is Nothing Then Return Nothing
        If ObjRef.Mesh Is Nothing Then Return Nothing
        Return (New OnMesh(ObjRef.Mesh))
      End If

      Return Nothing
    End Function
#End Region
#End Region

#Region "Circumventing function"
#Region "Primary"
    ''' <summary>
    ''' Level dispatchers for the openNURBS conversions, and each ToOn* dispatcher below has the
    ''' same shape. Both keeps a non-Nothing Primary result and runs Secondary only when Primary
    ''' found nothing. A level outside the three cases leaves Out at Nothing.
    ''' </summary>
    Public Shared Function ToOnInterval(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnInterval
      Dim Out As IOnInterval = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnInterval_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnInterval_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnInterval_Primary(data)
          If Out Is Nothing Then Out = ToOnInterval_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOn3dPoint(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOn3dPoint
      Dim Out As IOn3dPoint = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOn3dPoint_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOn3dPoint_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOn3dPoint_Primary(data)
          If Out Is Nothing Then Out = ToOn3dPoint_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOn3dVector(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOn3dVector
      Dim Out As IOn3dVector = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOn3dVector_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOn3dVector_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOn3dVector_Primary(data)
          If Out Is Nothing Then Out = ToOn3dVector_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnPlane(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnPlane
      Dim Out As IOnPlane = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnPlane_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnPlane_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnPlane_Primary(data)
          If Out Is Nothing Then Out = ToOnPlane_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnLine(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnLine
      Dim Out As IOnLine = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnLine_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnLine_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnLine_Primary(data)
          If Out Is Nothing Then Out = ToOnLine_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnCircle(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnCircle
      Dim Out As IOnCircle = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnCircle_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnCircle_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnCircle_Primary(data)
          If Out Is Nothing Then Out = ToOnCircle_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnArc(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnArc
      Dim Out As IOnArc = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnArc_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnArc_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnArc_Primary(data)
          If Out Is Nothing Then Out = ToOnArc_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnCurve(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnCurve
      Dim Out As IOnCurve = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnCurve_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnCurve_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnCurve_Primary(data)
          If Out Is Nothing Then Out = ToOnCurve_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnSurface(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnSurface
      Dim Out As IOnSurface = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnSurface_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnSurface_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnSurface_Primary(data)
          If Out Is Nothing Then Out = ToOnSurface_Secondary(data)
      End Select
      Return Out
    End Function

    Public Shared Function ToOnBrep(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnBrep
      Dim Out As IOnBrep = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnBrep_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnBrep_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnBrep_Primary(data)
          If Out Is Nothing Then Out = ToOnBrep_Secondary(data)
      End Select
      Return Out
    End Function

    ''' <summary>
    ''' Overload that takes a level. The one-argument ToOnMesh_Secondary call inside resolves to the
    ''' conversion defined above, not back to this method, because overload resolution matches on
    ''' argument count.
    ''' </summary>
    Public Shared Function ToOnMesh_Secondary(ByVal data As Object, ByVal conversion_level As EH_Conversion) As IOnMesh
      Dim Out As IOnMesh = Nothing
      Select Case conversion_level
        Case EH_Conversion.Primary
          Out = ToOnMesh_Primary(data)
        Case EH_Conversion.Secondary
          Out = ToOnMesh_Secondary(data)
        Case EH_Conversion.Both
          Out = ToOnMesh_Primary(data)
          If Out Is Nothing Then Out = ToOnMesh_Secondary(data)
      End Select
      Return Out
    End Function
#End Region
#Region "Seconday"
    ''' <summary>
    ''' The plain-value Primary helpers accept a raw value or its EH_ wrapper and write destination
    ''' only on success. On failure destination keeps whatever the caller passed in.
    ''' </summary>
    Public Shared Function ToBoolean_Primary(ByVal data As Object, ByRef destination As Boolean) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Boolean Then
        destination = DirectCast(data, Boolean)
        Return True
      End If

      If TypeOf data Is EH_Boolean Then
        destination = DirectCast(data, EH_Boolean).Value
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToInt32_Primary(ByVal data As Object, ByRef destination As Integer) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Integer Then
        destination = DirectCast(data, Integer)
        Return True
      End If

      If TypeOf data Is EH_Integer Then
        destination = DirectCast(data, EH_Integer).Value
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToDouble_Primary(ByVal data As Object, ByRef destination As Double) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Double Then
        destination = DirectCast(data, Double)
        Return True
      End If

      If TypeOf data Is EH_Number Then
        destination = DirectCast(data, EH_Number).Value
        Return True
      End If

      Return False
    End Function
    Public Shared Function ToDate_Primary(ByVal data As Object, ByRef destination As Date) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Date Then
        destination = DirectCast(data, Date)
        Return True
      End If

      If TypeOf data Is EH_Time Then
        destination = DirectCast(data, EH_Time).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Accepts only a raw Guid or an EH_Guid. ToGeometry and ToGoo rely on this narrow check to
    ''' decide whether data is a document object id.
    ''' </summary>
    Public Shared Function ToGUID_Primary(ByVal data As Object, ByRef destination As Guid) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Guid Then
        destination = DirectCast(data, Guid)
        Return True
      End If

      If TypeOf data Is EH_Guid Then
        destination = DirectCast(data, EH_Guid).Value
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' An IOnColor's red, green, blue and alpha channels are copied one for one into a
    ''' Drawing.Color, alpha included.
    ''' </summary>
    Public Shared Function ToColor_Primary(ByVal data As Object, ByRef destination As Drawing.Color) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is Drawing.Color Then
        destination = DirectCast(data, Drawing.Color)
        Return True
      End If

      If TypeOf data Is EH_Colour Then
        destination = DirectCast(data, EH_Colour).Value
        Return True
      End If

      If TypeOf data Is IOnColor Then
        Dim Col As IOnColor = DirectCast(data, IOnColor)
        Dim R As Integer = Col.Red
        Dim G As Integer = Col.Green
        Dim B As Integer = Col.Blue
        Dim A As Integer = Col.Alpha

        destination = Drawing.Color.FromArgb(A, R, G, B)
        Return True
      End If

      Return False
    End Function

    Public Shared Function ToString_Primary(ByVal data As Object, ByRef destination As String) As Boolean
      If data Is Nothing Then Return False

      If TypeOf data Is String Then
        destination = DirectCast(data, String)
        Return True
      End If

      If TypeOf data Is EH_String Then
        destination = DirectCast(data, EH_String).Value
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Calls to IIf inside this class bind to this generic version instead of the Object-typed IIf
    ''' of the Visual Basic runtime, so results keep their static type. As with any method call,
    ''' both A and B are evaluated before the choice is made.
    ''' </summary>
    Private Shared Function IIf(Of T)(ByVal exp As Boolean, ByVal A As T, ByVal B As T) As T
      If exp Then Return A
      Return B
    End Function

    ''' <summary>
    ''' Readings are tried in order: an integer is True when non-zero, a double when its magnitude
    ''' exceeds Epsilon_SQRT, and text when it evaluates to a Boolean. Then come any value
    ''' ToInt32_Secondary can read, and finally the framework's Convert.ToBoolean, whose exceptions
    ''' turn into False.
    ''' </summary>
    Public Shared Function ToBoolean_Secondary(ByVal data As Object, ByRef destination As Boolean) As Boolean
      If data Is Nothing Then Return False

      Dim tmp0 As Integer
      If ToInt32_Primary(data, tmp0) Then
        destination = tmp0 <> 0
        Return True
      End If

      Dim tmpd0 As Double
      If ToDouble_Primary(data, tmpd0) Then
        ' Magnitudes at or below Epsilon_SQRT count as False. A NaN fails the comparison too, so
        ' NaN converts to False.
        destination = Math.Abs(tmpd0) > Epsilon_SQRT
        Return True
      End If

      Dim Text As String = Nothing
      If ToString_Primary(data, Text) Then
        ' Only a Boolean expression result is accepted here. Numeric text such as "2" fails this
        ' check and is picked up by ToInt32_Secondary below, becoming True.
        Dim Var As IEH_ParserVariant = EH_Convert.ParseExpression(Text, True)
        If Var IsNot Nothing AndAlso Var.VariantType = Expressions.EH_VariantType.Boolean Then
          destination = DirectCast(Var, VAR_Boolean).Value
          Return True
        End If
      End If

      Dim tmp1 As Integer
      If ToInt32_Secondary(data, tmp1) Then
        destination = tmp1 <> 0
        Return True
      End If

      Try
        destination = Convert.ToBoolean(data)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Shared Function ToInt32_Secondary(ByVal data As Object, ByRef destination As Integer) As Boolean
      If data Is Nothing Then Return False

      Dim d1 As Double
      If ToDouble_Primary(data, d1) Then
        ' Convert.ToInt32 throws OverflowException for NaN or values outside the Int32 range, and
        ' that case gives False.
        Try
          ' Rounding is half-to-even: 2.5 becomes 2, 3.5 becomes 4 and -2.5 becomes -2.
          destination = Convert.ToInt32(d1)
          Return True
        Catch ex As OverflowException
          Return False
        End Try
      End If

      Dim tmp0 As Boolean
      If ToBoolean_Primary(data, tmp0) Then
        destination = IIf(tmp0, 1, 0)
        Return True
      End If

      Dim tmp2 As Color
      If ToColor_Primary(data, tmp2) Then
        ' A colour becomes its packed 32-bit ARGB value with alpha in the top byte, so opaque
        ' colours are negative: opaque red gives -65536. ToColor_Secondary reverses this with
        ' Color.FromArgb.
        destination = tmp2.ToArgb
        Return True
      End If

      Dim Text As String = Nothing
      If ToString_Primary(data, Text) Then
        ' An Integer expression result is taken as it is. Any other result goes through
        ' VariantToDouble and the same half-to-even rounding.
        Dim Var As IEH_ParserVariant = EH_Convert.ParseExpression(Text, True)
        If Var IsNot Nothing Then
          If Var.VariantType = EH_VariantType.Integer Then
            destination = DirectCast(Var, VAR_Integer).Value
            Return True
          Else
            destination = Convert.ToInt32(Var.VariantToDouble)
            Return True
          End If
        End If
      End If

      Dim tmp1 As Double
      If EH_Convert.ToDouble_Secondary(data, tmp1) Then
        Try
          destination = Convert.ToInt32(tmp1)
          Return True
        Catch ex As OverflowException
          Return False
        End Try
      End If

      ' Final fallback through the framework's IConvertible route. Any exception, including
      ' overflow and unsupported types, means no conversion.
      Try
        destination = Convert.ToInt32(data)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function


    Public Shared Function ToDouble_Secondary(ByVal data As Object, ByRef destination As Double) As Boolean
      If data Is Nothing Then Return False

      Dim tmp0 As Integer
      If ToInt32_Primary(data, tmp0) Then
        destination = tmp0
        Return True
      End If

      Dim tmp1 As Boolean
      If ToBoolean_Primary(data, tmp1) Then
        ' The class's typed IIf makes True give 1.0 and False give 0.0 as Double.
        destination = IIf(tmp1, 1.0, 0.0)
        Return True
      End If

      Dim Text As String = Nothing
      If ToString_Primary(data, Text) Then
        Dim Var As IEH_ParserVariant = EH_Convert.ParseExpression(Text, True)
        ' Only numeric expression results are accepted; text that evaluates to anything else goes
        ' on to the geometric readings below.
        If Var IsNot Nothing AndAlso Var.IsNumeric Then
          destination = Var.VariantToDouble
          Return True
        End If
      End If

      Dim tmp2 As IOnInterval
      tmp2 = EH_Convert.ToOnInterval_Primary(data)
      If tmp2 IsNot Nothing Then
        ' An interval reads as its Length, which openNURBS computes as end minus start, so a
        ' decreasing interval gives a negative number.
        destination = tmp2.Length
        Return True
      End If

      Dim tmp4 As EH_Interval2D = Nothing
      If EH_Convert.ToEHInterval2D_Primary(data, tmp4) Then
        ' A 2D interval reads as its Area.
        destination = tmp4.Area
        Return True
      End If

      Dim tmp5 As IOnCurve
      tmp5 = EH_Convert.ToOnCurve(data, EH_Conversion.Both)
      If tmp5 IsNot Nothing Then
        Dim length As Double
        If tmp5.GetLength(length) Then
          destination = length
          Return True
        Else
          ' A curve whose length cannot be computed still counts as converted, with NaN as the
          ' value. The caller sees True, and the vector and brep readings below are not tried.
          destination = [Double].NaN
          Return True
        End If
      End If

      Dim tmp6 As IOn3dVector
      tmp6 = EH_Convert.ToOn3dVector(data, EH_Conversion.Both)
      If tmp6 IsNot Nothing Then
        ' Points reach this step too, because ToOn3dVector's Secondary path turns a point into its
        ' position vector: (3, 4, 0) gives 5.
        destination = tmp6.Length
        Return True
      End If

      Dim tmp7 As IOnBrep
      tmp7 = EH_Convert.ToOnBrep(data, EH_Conversion.Both)
      If tmp7 IsNot Nothing Then
        Dim prop As New OnMassProperties
        If tmp7.AreaMassProperties(prop, True) Then
          destination = prop.Area
          Return True
        End If
      End If

      Try
        destination = Convert.ToDouble(data)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Readings are tried in order: a packed ARGB integer, colour text, then a vector, either a
    ''' real vector or any point, line, plane or coordinate source that ToOn3dVector_Secondary
    ''' accepts.
    ''' </summary>
    Public Shared Function ToColor_Secondary(ByVal data As Object, ByRef destination As System.Drawing.Color) As Boolean
      If data Is Nothing Then Return False

      Dim tmp0 As Integer
      If ToInt32_Primary(data, tmp0) Then
        ' An integer is read as packed ARGB, the inverse of ToInt32_Secondary's colour branch. 255
        ' therefore gives fully transparent blue, because its alpha byte is zero.
        destination = Color.FromArgb(tmp0)
        Return True
      End If

      Dim Text As String = Nothing
      If ToString_Primary(data, Text) Then
        ' Text that is not a colour does not end the method; it may still be read as a vector
        ' through parsed coordinates below.
        If String_To_Color(Text, destination) Then Return True
      End If

      Dim V As IOn3dVector
      V = ToOn3dVector_Primary(data)
      If V Is Nothing Then V = EH_Convert.ToOn3dVector_Secondary(data)
      If V IsNot Nothing Then
        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        ' Each component is clamped to [-1, 1] and mapped linearly onto [0, 255]. For example
        ' (0.5, -1, 2) clamps to (0.5, -1, 1) and gives red 191 (from 191.25), green 0 and blue
        ' 255. This is the inverse of ToCoordinates' colour mapping: (1, -1, 1/255) gives back
        ' channels 255, 0 and 128.
        Dim x As Double = Math.Max(Math.Min(V.x, 1), -1)
        Dim y As Double = Math.Max(Math.Min(V.y, 1), -1)
        Dim z As Double = Math.Max(Math.Min(V.z, 1), -1)

        r = Convert.ToInt32((x + 1) * 0.5 * 255)
        g = Convert.ToInt32((y + 1) * 0.5 * 255)
        b = Convert.ToInt32((z + 1) * 0.5 * 255)

        destination = Color.FromArgb(r, g, b)
        Return True
      End If

      Return False

    End Function

    ''' <summary>
    ''' Reads either a list of integers separated by commas, semicolons, colons, dots or opening
    ''' parentheses (closing parentheses are dropped), or a known colour name. "(255; 128; 0)"
    ''' normalises to ",255, 128, 0" and splits into three entries; the spaces are accepted by
    ''' Int32.TryParse. Each entry is clamped to [0, 255], so "300,0,0" gives pure red. Any entry
    ''' that is not an integer rejects the whole string, and "1.5" splits into two entries because
    ''' dots count as separators.
    ''' </summary>
    Private Shared Function String_To_Color(ByVal S As String, ByRef col As Drawing.Color) As Boolean
      If String.IsNullOrEmpty(S) Then Return False

      Dim code As String = S
      code = code.Replace(";", ",")
      code = code.Replace(":", ",")
      code = code.Replace(".", ",")
      code = code.Replace(")", [String].Empty)
      code = code.Replace("(", ",")

      If code.Contains(",") Then
        Dim codes As String() = code.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim values As New List(Of Integer)(4)

        For i As Integer = 0 To codes.Length - 1
          Dim compo As Integer
          If Int32.TryParse(codes(i), compo) Then
            compo = Math.Max(compo, 0)
            compo = Math.Min(compo, 255)
            values.Add(compo)
          Else
            Return False
          End If
        Next
        ' Three entries are red, green and blue with full alpha. Four entries put alpha last, so
        ' "255,0,0,128" is half-transparent red. Any other count is rejected.
        If values.Count = 3 Then
          col = Drawing.Color.FromArgb(values(0), values(1), values(2))
          Return True
        ElseIf values.Count = 4 Then
          col = Drawing.Color.FromArgb(values(3), values(0), values(1), values(2))
          Return True
        Else
          Return False
        End If
      Else
        ' The name lookup uses the original string S, not the normalised code, and accepts only
        ' names that resolve to a known colour.
        Dim Named As System.Drawing.Color = Color.FromName(S)
        If Named.IsKnownColor Then
          col = Named
          Return True
        End If
      End If
      Return False
    End Function


    ''' <summary>
    ''' Never fails for non-null input: every object yields its own ToString text, which for a type
    ''' without an override is its type name.
    ''' </summary>
    Public Shared Function ToString_Secondary(ByVal data As Object, ByRef destination As String) As Boolean
      If data Is Nothing Then Return False

      destination = data.ToString
      Return True
    End Function
#End Region

    ''' <summary>
    ''' Plain-value dispatcher, and the six below have the same shape. Destination comes before the
    ''' level here, the reverse of the ToEH* dispatchers. A level outside the three cases falls
    ''' through to False.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal data As Object, ByRef destination As Boolean, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToBoolean_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToBoolean_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToBoolean_Primary(data, destination) Then Return True
          If ToBoolean_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    Public Shared Function ToInt32(ByVal data As Object, ByRef destination As Integer, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToInt32_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToInt32_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToInt32_Primary(data, destination) Then Return True
          If ToInt32_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    Public Shared Function ToDouble(ByVal data As Object, ByRef destination As Double, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToDouble_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToDouble_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToDouble_Primary(data, destination) Then Return True
          If ToDouble_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    Public Shared Function ToDate(ByVal data As Object, ByRef destination As Date, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToDate_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToDate_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToDate_Primary(data, destination) Then Return True
          If ToDate_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    Public Shared Function ToGUID(ByVal data As Object, ByRef destination As Guid, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToGUID_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToGUID_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToGUID_Primary(data, destination) Then Return True
          If ToGUID_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    Public Shared Function ToColor(ByVal data As Object, ByRef destination As Drawing.Color, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToColor_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToColor_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToColor_Primary(data, destination) Then Return True
          If ToColor_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function

    ''' <summary>
    ''' With Secondary or Both, any non-null value succeeds, because ToString_Secondary accepts
    ''' every object.
    ''' </summary>
    Public Shared Function ToString(ByVal data As Object, ByRef destination As String, ByVal conversion_level As EH_Conversion) As Boolean
      Select Case conversion_level
        Case EH_Conversion.Primary
          If ToString_Primary(data, destination) Then Return True
        Case EH_Conversion.Secondary
          If ToString_Secondary(data, destination) Then Return True
        Case EH_Conversion.Both
          If ToString_Primary(data, destination) Then Return True
          If ToString_Secondary(data, destination) Then Return True
      End Select
      Return False
    End Function


    ''' <summary>
    ''' Evaluates text as an expression. The method's own exits give VAR_Null rather than Nothing
    ''' for empty text, for any exception and for a Nothing evaluation. With bRecursive, a String
    ''' result is fed back through the parser, so text that evaluates to more expression text is
    ''' evaluated in turn, and the string itself comes back only when that inner pass yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function ParseExpression(ByVal exp As String, ByVal bRecursive As Boolean) As IEH_ParserVariant
      If String.IsNullOrEmpty(exp) Then Return New VAR_Null

      Try
        ' The text is rewritten into the evaluator's syntax before parsing. Any exception from the
        ' rewrite or the evaluation ends in VAR_Null.
        exp = EH_ExpressionSyntaxWriter.RewriteForEvaluator(exp)
        Dim parser As New EH_ExpressionParser
        Dim Var As IEH_ParserVariant = parser.Evaluate(exp)

        If bRecursive Then
          If Var.VariantType = EH_VariantType.String Then
            Dim Result As IEH_ParserVariant
            Result = ParseExpression(Var.ToString, True)
            If Result Is Nothing Then
              Return Var
            Else
              Return Result
            End If
          Else
            If Var Is Nothing Then Var = New VAR_Null
            Return Var
          End If

        Else
          If Var Is Nothing Then Var = New VAR_Null
          Return Var
        End If

      Catch ex As Exception
        Return New VAR_Null
      End Try
    End Function


    ''' <summary>
    ''' Tries three parsers in a fixed order and stops at the first success. Empty or Nothing text
    ''' returns False without calling any of them.
    ''' </summary>
    Public Shared Function ParseDate(ByVal str As String, ByRef destination As Date) As Boolean
      If String.IsNullOrEmpty(str) Then Return False

      If ParseGrasshopperDateConstants(str, destination) Then Return True
      If ParseGrasshopperDateFormat(str, destination) Then Return True
      If ParseDotNETDateFormat(str, destination) Then Return True
      Return False
    End Function
    ''' <summary>
    ''' The plain TryParse uses the current culture with default styles. The retry allows whitespace
    ''' anywhere and assumes local time, then repeats under en-US and en-GB. Because en-US comes
    ''' before en-GB, a day-first string whose first number exceeds 12 fails under en-US and is then
    ''' read day-first by en-GB.
    ''' </summary>
    Private Shared Function ParseDotNETDateFormat(ByVal str As String, ByRef destination As Date) As Boolean
      If DateTime.TryParse(str, destination) Then Return True

      Dim Styles As System.Globalization.DateTimeStyles
      Styles = Globalization.DateTimeStyles.AllowLeadingWhite Or _
               Globalization.DateTimeStyles.AllowTrailingWhite Or _
               Globalization.DateTimeStyles.AllowInnerWhite Or _
               Globalization.DateTimeStyles.AssumeLocal

      If DateTime.TryParse(str, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, Styles, destination) Then Return True
      If DateTime.TryParse(str, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"), Styles, destination) Then Return True
      If DateTime.TryParse(str, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB"), Styles, destination) Then Return True

      Return False
    End Function
    Private Shared Function ParseDateString(ByVal str As String, ByRef time As Date) As Boolean

      Try
        str = str.Replace(";", ":")
        str = str.Replace(".", ":")
        str = str.Replace("/", ":")
        str = str.Replace("\", ":")
        str = str.Replace(",", ":")
        Return False

      Catch ex As Exception

        Return False
      End Try

    End Function

#Region "Day name parsing"

    ''' <summary>
    ''' Matches without regard to case after invariant lower-casing. It accepts English full names
    ''' and three-letter forms, plus the full and abbreviated names captured in the m_ fields.
    ''' Select Case takes the first Case that matches, so a localised name that equals an English
    ''' one does no harm. Empty, Nothing or unknown text gives EH_Day.invalid.
    ''' </summary>
    Private Shared Function NameToDay(ByVal name As String) As EH_Day
      If String.IsNullOrEmpty(name) Then Return EH_Day.invalid
      name = name.ToLowerInvariant
      Select Case name
        Case "monday", "mon", m_mon_full, m_mon_ab
          Return EH_Day.monday
        Case "tuesday", "tue", m_tue_full, m_tue_ab
          Return EH_Day.tuesday
        Case "wednesday", "wed", m_wed_full, m_wed_ab
          Return EH_Day.wednesday
        Case "thursday", "thu", m_thu_full, m_thu_ab
          Return EH_Day.thursday
        Case "friday", "fri", m_fri_full, m_fri_ab
          Return EH_Day.friday
        Case "saturday", "sat", m_sat_full, m_sat_ab
          Return EH_Day.saturday
        Case "sunday", "sun", m_sun_full, m_sun_ab
          Return EH_Day.sunday
      End Select
      Return EH_Day.invalid
    End Function

    ''' <summary>
    ''' Each weekday field formats a fixed reference day that falls on that weekday, with "dddd" for
    ''' the full name or "ddd" for the abbreviation. The formatting uses the culture current when
    ''' the class initialises, and the result is lower-cased invariantly. Later changes of culture
    ''' are not picked up.
    ''' </summary>
    Private Shared ReadOnly m_mon_full As String = New DateTime(2009, 1, 5).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_mon_ab As String = New DateTime(2009, 1, 5).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_tue_full As String = New DateTime(2009, 1, 6).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_tue_ab As String = New DateTime(2009, 1, 6).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_wed_full As String = New DateTime(2009, 1, 7).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_wed_ab As String = New DateTime(2009, 1, 7).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_thu_full As String = New DateTime(2009, 1, 8).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_thu_ab As String = New DateTime(2009, 1, 8).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_fri_full As String = New DateTime(2009, 1, 9).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_fri_ab As String = New DateTime(2009, 1, 9).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_sat_full As String = New DateTime(2009, 1, 3).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_sat_ab As String = New DateTime(2009, 1, 3).ToString("ddd").ToLowerInvariant
    Private Shared ReadOnly m_sun_full As String = New DateTime(2009, 1, 4).ToString("dddd").ToLowerInvariant
    Private Shared ReadOnly m_sun_ab As String = New DateTime(2009, 1, 4).ToString("ddd").ToLowerInvariant

    ''' <summary>
    ''' Numbered from Monday = 1 to Sunday = 7, with 0 for failure. .NET DayOfWeek has Sunday = 0
    ''' and Saturday = 6, so the two cannot be cast into each other directly.
    ''' </summary>
    Public Enum EH_Day
      invalid = 0
      monday = 1
      tuesday = 2
      wednesday = 3
      thursday = 4
      friday = 5
      saturday = 6
      sunday = 7
    End Enum

#End Region

#Region "Month parsing"

    ''' <summary>
    ''' Uses the same matching scheme as NameToDay. May has no separate English abbreviation because
    ''' its full name already has three letters; in cultures where the captured names equal the
    ''' English ones, the duplicate Case values are simply never reached.
    ''' </summary>
    Private Function NameToMonth(ByVal name As String) As EH_Month
      If String.IsNullOrEmpty(name) Then Return EH_Month.invalid
      name = name.ToLowerInvariant
      Select Case name
        Case "january", "jan", m_jan_full, m_jan_ab
          Return EH_Month.january
        Case "february", "feb", m_feb_full, m_feb_ab
          Return EH_Month.february
        Case "march", "mar", m_mar_full, m_mar_ab
          Return EH_Month.march
        Case "april", "apr", m_apr_full, m_apr_ab
          Return EH_Month.april
        Case "may", m_may_full, m_may_ab
          Return EH_Month.may
        Case "june", "jun", m_jun_full, m_jun_ab
          Return EH_Month.june
        Case "july", "jul", m_jul_full, m_jul_ab
          Return EH_Month.july
        Case "august", "aug", m_aug_full, m_aug_ab
          Return EH_Month.august
        Case "september", "sep", m_sep_full, m_sep_ab
          Return EH_Month.september
        Case "october", "oct", m_oct_full, m_oct_ab
          Return EH_Month.october
        Case "november", "nov", m_nov_full, m_nov_ab
          Return EH_Month.november
        Case "december", "dec", m_dec_full, m_dec_ab
          Return EH_Month.december
      End Select
      Return EH_Month.invalid
    End Function

    ''' <summary>
    ''' Each month field formats the first day of that month with "MMMM" for the full name or "MMM"
    ''' for the abbreviation, under the culture current when the class initialises, and lower-cases
    ''' the result invariantly.
    ''' </summary>
    Private Shared ReadOnly m_jan_full As String = New DateTime(2009, 1, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_jan_ab As String = New DateTime(2009, 1, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_feb_full As String = New DateTime(2009, 2, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_feb_ab As String = New DateTime(2009, 2, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_mar_full As String = New DateTime(2009, 3, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_mar_ab As String = New DateTime(2009, 3, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_apr_full As String = New DateTime(2009, 4, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_apr_ab As String = New DateTime(2009, 4, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_may_full As String = New DateTime(2009, 5, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_may_ab As String = New DateTime(2009, 5, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_jun_full As String = New DateTime(2009, 6, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_jun_ab As String = New DateTime(2009, 6, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_jul_full As String = New DateTime(2009, 7, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_jul_ab As String = New DateTime(2009, 7, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_aug_full As String = New DateTime(2009, 8, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_aug_ab As String = New DateTime(2009, 8, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_sep_full As String = New DateTime(2009, 9, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_sep_ab As String = New DateTime(2009, 9, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_oct_full As String = New DateTime(2009, 10, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_oct_ab As String = New DateTime(2009, 10, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_nov_full As String = New DateTime(2009, 11, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_nov_ab As String = New DateTime(2009, 11, 1).ToString("MMM").ToLowerInvariant
    Private Shared ReadOnly m_dec_full As String = New DateTime(2009, 12, 1).ToString("MMMM").ToLowerInvariant
    Private Shared ReadOnly m_dec_ab As String = New DateTime(2009, 12, 1).ToString("MMM").ToLowerInvariant

    ''' <summary>
    ''' Values 1 to 12 match DateTime.Month, so a valid result can be passed straight to a DateTime
    ''' constructor; 0 marks failure.
    ''' </summary>
    Public Enum EH_Month
      invalid = 0
      january = 1
      february = 2
      march = 3
      april = 4
      may = 5
      june = 6
      july = 7
      august = 8
      september = 9
      october = 10
      november = 11
      december = 12
    End Enum

#End Region

#End Region

#Region "AM/PM parsing"

    ''' <summary>
    ''' The input is lower-cased invariantly before the search, so "PM", "Pm" and "pm" all match
    ''' even though IndexOf compares case-sensitively.
    ''' </summary>
    Private Shared Function ParseTimePMTag(ByVal str As String) As Boolean

      Return ContainsIsolatedTag(str.ToLowerInvariant, "pm")

    End Function

    Private Shared Function ParseTimeAMTag(ByVal str As String) As Boolean

      Return ContainsIsolatedTag(str.ToLowerInvariant, "am")

    End Function

    ''' <summary>
    ''' Looks for tag at a position where neither neighbouring character is a letter; digits,
    ''' spaces, punctuation and the string ends all count as boundaries. "3pm" matches at index 1.
    ''' "camp" does not match "am", because the only hit is preceded by 'c'. Each rejected hit
    ''' restarts the search one character later, and any exception yields False.
    ''' </summary>
    Private Shared Function ContainsIsolatedTag(ByVal str As String, ByVal tag As String) As Boolean

      Try
        Dim Pos As Integer
        Dim lastStart As Integer = 0

        Do

          Pos = str.IndexOf(tag, lastStart)
          If Pos < 0 Then Return False

          If Pos > 0 AndAlso Char.IsLetter(str(Pos - 1)) Then
            ' Restarting one character after the hit, rather than after the whole tag, still finds
            ' later occurrences that overlap this one.
            lastStart = Pos + 1
            Continue Do

          ElseIf Pos + tag.Length < str.Length AndAlso Char.IsLetter(str(Pos + tag.Length)) Then
            lastStart = Pos + 1
            Continue Do

          Else
            Exit Do

          End If

        Loop

        ' Reached only through Exit Do, that is, at an occurrence with no letter directly before
        ' or after it.
        Return True

      Catch ex As Exception
        Return False

      End Try

    End Function

#End Region

#Region "Utility functions"
    ''' <summary>
    ''' Extracts up to four coordinates from the first reading that applies. The order is 3D points
    ''' and vectors, EH_Point, a plane's origin, and expression text that evaluates to a point or
    ''' plane. Then come colours mapped into [-1, 1], then parser point and plane variants. After
    ''' those come the centres of circles and arcs, 2D, 4D and float points and vectors, and finally
    ''' a Guid naming a document point object.
    ''' </summary>
    Public Shared Function ToCoordinates(ByVal data As Object, ByRef x As Double, ByRef y As Double, ByRef z As Double, ByRef w As Double) As Boolean
      ' All four outputs are zeroed first, so a False result leaves (0, 0, 0, 0), and sources that
      ' supply fewer values, such as 2D points, leave z and w at 0.
      x = 0
      y = 0
      z = 0
      w = 0
      If data Is Nothing Then Return False

      If TypeOf data Is IOn3dPoint Then
        Dim point As IOn3dPoint = DirectCast(data, IOn3dPoint)
        x = point.x
        y = point.y
        z = point.z
        Return True
      ElseIf TypeOf data Is IOn3dVector Then
        Dim vector As IOn3dVector = DirectCast(data, IOn3dVector)
        x = vector.x
        y = vector.y
        z = vector.z
        Return True
      ElseIf TypeOf data Is EH_Point Then
        ' An EH_Point whose Point is Nothing returns False at once instead of trying the other
        ' readings.
        Dim point As On3dPoint = DirectCast(data, EH_Point).Point
        If point Is Nothing Then Return False
        x = point.x
        y = point.y
        z = point.z
        Return True
      Else

        Dim plane As IOnPlane = EH_Convert.ToOnPlane_Primary(data)
        If plane IsNot Nothing Then
          x = plane.origin.x
          y = plane.origin.y
          z = plane.origin.z
          Return True
        End If

        Dim Text As String = Nothing
        If ToString_Primary(data, Text) Then
          ' Only Point and Plane results are used; a plane gives its origin. Any other result
          ' falls through to the colour and type checks below.
          Dim Var As IEH_ParserVariant = ParseExpression(Text, True)
          If Var IsNot Nothing Then
            Select Case Var.VariantType
              Case EH_VariantType.Point
                Dim P As VAR_Point = DirectCast(Var, VAR_Point)
                x = P.X
                y = P.Y
                z = P.Z
                Return True
              Case EH_VariantType.Plane
                Dim P As VAR_Plane = DirectCast(Var, VAR_Plane)
                x = P.origin.x
                y = P.origin.y
                z = P.origin.z
                Return True
              Case Else
            End Select
          End If
        End If

        ' Each channel c in [0, 255] maps to c × 2 / 255 − 1, so 0 gives -1, 255 gives 1 and 128
        ' gives 1/255. Alpha is reported as w on the same scale; ToColor_Secondary undoes this
        ' mapping for red, green and blue.
        Dim colour As Color
        If EH_Convert.ToColor_Primary(data, colour) Then
          Const a As Double = 2.0 / 255
          x = (colour.R) * a - 1
          y = (colour.G) * a - 1
          z = (colour.B) * a - 1
          w = (colour.A) * a - 1
          Return True
        Else

          ' Parser point and plane objects passed in directly, without text, are read here the
          ' same way as the parsed-text case above.
          If TypeOf data Is VAR_Point Then
            Dim P As VAR_Point = DirectCast(data, VAR_Point)
            x = P.X
            y = P.Y
            z = P.Z
            Return True
          End If

          If TypeOf data Is VAR_Plane Then
            Dim P As VAR_Plane = DirectCast(data, VAR_Plane)
            x = P.origin.x
            y = P.origin.y
            z = P.origin.z
            Return True
          End If

          Dim circle As IOnCircle = EH_Convert.ToOnCircle_Primary(data)
          If circle IsNot Nothing Then
            x = circle.Center.x
            y = circle.Center.y
            z = circle.Center.z
            Return True
          End If

          ' An object that is both IOnCircle and IOnArc has already been handled by the circle
          ' branch with the same centre, so this branch serves arcs that are not circles.
          Dim arc As IOnArc = EH_Convert.ToOnArc_Primary(data)
          If arc IsNot Nothing Then
            x = DirectCast(arc, IOnCircle).Center.x
            y = DirectCast(arc, IOnCircle).Center.y
            z = DirectCast(arc, IOnCircle).Center.z
            Return True
          End If

          Dim Pt As IOnPoint
          ' A point object gives the coordinates of its stored point.
          If TypeOf data Is IOnPoint Then
            Pt = DirectCast(data, IOnPoint)
            x = Pt.point.x
            y = Pt.point.y
            z = Pt.point.z
            Return True
          End If

          Dim Pt2d As IOn2dPoint
          If TypeOf data Is IOn2dPoint Then
            Pt2d = DirectCast(data, IOn2dPoint)
            x = Pt2d.x
            y = Pt2d.y
            Return True
          End If

          Dim Pt4d As IOn4dPoint
          ' Homogeneous components are copied as stored; w is reported separately and not divided
          ' out.
          If TypeOf data Is IOn4dPoint Then
            Pt4d = DirectCast(data, IOn4dPoint)
            x = Pt4d.x
            y = Pt4d.y
            z = Pt4d.z
            w = Pt4d.w
            Return True
          End If

          Dim Pt2f As IOn2fPoint
          If TypeOf data Is IOn2fPoint Then
            Pt2f = DirectCast(data, IOn2fPoint)
            x = Pt2f.x
            y = Pt2f.y
            Return True
          End If

          Dim Pt3f As IOn3fPoint
          If TypeOf data Is IOn3fPoint Then
            Pt3f = DirectCast(data, IOn3fPoint)
            x = Pt3f.x
            y = Pt3f.y
            z = Pt3f.z
            Return True
          End If

          Dim Pt4f As IOn4fPoint
          If TypeOf data Is IOn4fPoint Then
            Pt4f = DirectCast(data, IOn4fPoint)
            x = Pt4f.x
            y = Pt4f.y
            z = Pt4f.z
            w = Pt4f.w
            Return True
          End If

          Dim V2d As IOn2dVector
          If TypeOf data Is IOn2dVector Then
            V2d = DirectCast(data, IOn2dVector)
            x = V2d.x
            y = V2d.y
            Return True
          End If

          Dim V2f As IOn2fVector
          If TypeOf data Is IOn2fVector Then
            V2f = DirectCast(data, IOn2fVector)
            x = V2f.x
            y = V2f.y
            Return True
          End If

          Dim V3f As IOn3fVector
          If TypeOf data Is IOn3fVector Then
            V3f = DirectCast(data, IOn3fVector)
            x = V3f.x
            y = V3f.y
            z = V3f.z
            Return True
          End If

          Dim refID As Guid
          ' A Guid is resolved as a document point object. An id naming no object, or an object
          ' that is not a point, returns False with the outputs still zero.
          If ToGUID(data, refID, EH_Conversion.Both) Then
            Dim ObjRef As New MRhinoObjRef(refID)
            If ObjRef.Object Is Nothing Then Return False
            If ObjRef.Point Is Nothing Then Return False
            x = ObjRef.Point.point.x
            y = ObjRef.Point.point.y
            z = ObjRef.Point.point.z
            Return True
          End If
        End If

      End If

      ' Reached when no reading applied; the outputs stay at the zeros set on entry.
      Return False
    End Function
#End Region

  End Class
End Namespace
