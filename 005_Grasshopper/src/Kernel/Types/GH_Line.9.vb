' Wraps a straight line segment as Grasshopper data by extending OnLine with the goo,
' geometric-goo and bake interfaces. The Set overloads are the single path for building endpoints:
' the constructors, DuplicateLine and Read all go through them. Transform and Translate change
' this instance in place, while Morph leaves it untouched and returns a separate GH_Curve. The
' nested proxy reads and writes the owner's from/to points directly, so property-grid edits change
' the live line. Serialization stores just the two endpoints under the key "Line".
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Utility
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.GUI
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_Line encapsulates a line curve.
  ''' </summary>
  Public Class GH_Line
    Inherits OnLine
    Implements IGH_GeometricGoo
    Implements IGH_BakeAwareData

    #Region "Constructors"
    ''' <summary>
    ''' Creates a default (invalid) line instance.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates a duplicate line.
    ''' </summary>
    ''' <param name="nLine">Line to duplicate.</param>
    Public Sub New(ByVal nLine As IOnLine)
      ' A null nLine makes Set return early, leaving the endpoints at the base defaults.
      [Set](nLine)
    End Sub
    ''' <summary>
    ''' Creates a line instance from two points.
    ''' </summary>
    ''' <param name="A">Starting point.</param>
    ''' <param name="B">Ending point.</param>
    Public Sub New(ByVal A As IOn3dPoint, ByVal B As IOn3dPoint)
      [Set](A, B)
    End Sub
        ''' <summary>
        ''' Sets this line equal to another.
        ''' </summary>
        ''' <param name="iOther">Input line.</param>
        Public Overloads Sub [Set](ByVal iOther As IOnLine)
            ' A null source leaves this line exactly as it was rather than clearing it.
            If iOther Is Nothing Then
                Return
            End If
            ' Fresh point objects are built from the source's endpoints rather than assigning the
            ' source's own instances to this line.
            from = New On3dPoint(iOther.from)
            [to] = New On3dPoint(iOther.to)
        End Sub
        ''' <summary>
        ''' Sets this line from two points.
        ''' </summary>
        ''' <param name="iA">Starting point.</param>
        ''' <param name="iB">Ending point.</param>
        Public Overloads Sub [Set](ByVal iA As IOn3dPoint, ByVal iB As IOn3dPoint)
            ' Each endpoint is handled on its own, so passing Nothing for one point keeps that end
            ' and still updates the other.
            If iA IsNot Nothing Then from = New On3dPoint(iA)
            If iB IsNot Nothing Then [to] = New On3dPoint(iB)
        End Sub
        ''' <summary>
        ''' Sets this line from a point and a direction.
        ''' </summary>
        ''' <param name="iA">Line base point.</param>
        ''' <param name="iD">Line direction.</param>
        Public Overloads Sub [Set](ByVal iA As IOn3dPoint, ByVal iD As IOn3dVector)
            ' Both base point and direction must be present, otherwise nothing changes; the end is
            ' from + iD, so the segment's length equals the vector's length, e.g. A=(1,0,0),
            ' D=(0,2,0) gives (1,0,0)-(1,2,0).
            If iA IsNot Nothing Then
                If iD Is Nothing Then Return
                from = New On3dPoint(iA)
                [to] = New On3dPoint(iA)
                [to] += iD
            End If
        End Sub
        ''' <summary>
        ''' Sets this line from a point, direction and a length.
        ''' </summary>
        ''' <param name="iA">Line base point.</param>
        ''' <param name="iD">Line direction.</param>
        ''' <param name="iLength">Line length.</param>
        Public Overloads Sub [Set](ByVal iA As IOn3dPoint, ByVal iD As IOn3dVector, ByVal iLength As Double)
            If iA IsNot Nothing Then
                If iD Is Nothing Then Return
                ' Only NaN is rejected; a negative length flips the segment to the opposite side
                ' of iA.
                If Double.IsNaN(iLength) Then Return

                ' The direction is normalised and then scaled so only its orientation matters,
                ' e.g. D=(0,3,4) unitizes to (0,0.6,0.8) and with length 10 becomes (0,6,8),
                ' giving to = iA + (0,6,8).
                Dim V As New On3dVector(iD)
                V.Unitize()
                V *= iLength

                from = New On3dPoint(iA)
                [to] = New On3dPoint(iA)
                [to] += V
            End If
        End Sub
    #End Region

    #Region "I_GH_Goo"
    ''' <summary>
    ''' Duplicate and DuplicateGeometry both funnel into DuplicateLine, so copying behaves
    ''' identically through either interface.
    ''' </summary>
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DuplicateLine()
    End Function
    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return DuplicateLine()
    End Function
    Public Function DuplicateLine() As GH_Line
      ' The copy constructor goes through Set(IOnLine), which builds new endpoint points for the
      ' duplicate.
      Return New GH_Line(Me)
    End Function

    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      ' The proxy exposes endpoint coordinates, length and angles for editing and writes changes
      ' straight into this instance.
      Return New GH_LineProxy(Me)
    End Function

    Public Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      'No caches.
    End Sub
    ''' <summary>
    ''' A line holds all its data in memory, so there is never anything to load on demand and
    ''' LoadGeometry trivially succeeds.
    ''' </summary>
    Public ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        Return True
      End Get
    End Property
    Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      'No-op
      Return True
    End Function

    Public ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' The line is never tied to a document object; the getter is always Guid.Empty and assignments
    ''' are discarded.
    ''' </summary>
    Public Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        Return Guid.Empty
      End Get
      Set(ByVal value As Guid)
        'Nothing happens, we have no identity.
      End Set
    End Property
    Public Function CalculateBoundingBox() As OnBoundingBox Implements IGH_GeometricGoo.CalculateBoundingBox
      Return MyBase.BoundingBox()
    End Function
    ''' <summary>
    ''' Shadows hides the base BoundingBox method so the interface member can be a property with the
    ''' same name.
    ''' </summary>
    Public Shadows ReadOnly Property Boundingbox As OnBoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        Return MyBase.BoundingBox()
      End Get
    End Property

    ''' <summary>
    ''' The base transform changes the endpoints in place; the return value is Nothing, so the
    ''' transformed result is this same instance.
    ''' </summary>
    Public Shadows Function Transform(xForm As IOnXform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      MyBase.Transform(xForm)
      ClearCaches()

      Return Nothing
    End Function
    Public Shadows Function Morph(xMorph As IOnSpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      'Notice how we do not use the base.Morph() function.
      'The reason for this is that On.Morph() doesn't actually modify
      'the geometry, rather returns an instance of the Morphed geometry.

      'Lines are special. They are basically edge classes for polylines.
      'Since morphing the edges of a polyline naively yields a disjoint object,
      '*all* morphing operations will treat neighbouring pieces as a single
      'entity. On.Morph() morphs individual curve segments and can therefore
      'not do this for us.

      'I know that morphing a line results in a NURBS curve,
      'so one has to be careful here.

      Dim nc As New OnNurbsCurve()
      ' The line is converted to its NURBS form because a morph can bend it, which a two-point
      ' line cannot represent.
      Dim lc As New OnLineCurve(Me)
      lc.GetNurbForm(nc)

      ' If the morph fails, Nothing is returned and this line is left unchanged.
      If nc.Morph(xMorph) Then
        Return New GH_Curve(nc)
      End If

      Return Nothing
    End Function
    Public Shadows Sub Translate(vMove As IOn3dVector) Implements IGH_GeometricGoo.Translate
      MyBase.Translate(vMove)
      ClearCaches()
    End Sub

    Public Shadows ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return MyBase.IsValid()
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLine(Me)
    End Function

    Public ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "A 3D line segment"
      End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "Line"
      End Get
    End Property

    Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Conversion writes its result directly into Me using the secondary conversion level; the
      ' Boolean reports success.
      Return GH_Convert.ToGHLine(source, GH_Conversion.Secondary, Me)
    End Function

    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      'Cast to OnLine
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_on_line) Then
        If LoadGeometry Then
          ' A separate OnLine is handed out, so the target is a different instance from this goo.
          Dim obj As Object = New OnLine(Me)
          ' The value is routed through Object because VB cannot convert an OnLine directly to an
          ' open generic T.
          target = CType(obj, T)
          Return True
        End If
      End If

      Return False
    End Function
    #End Region

#Region "I_GH_Writable"
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.Serialization.GH_ISerializable.Write
      ' Only the six endpoint coordinates are written; Read must use the same "Line" key to
      ' restore them.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(from.x, from.y, from.z, [to].x, [to].y, [to].z))
      Return True
    End Function

    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.Serialization.GH_ISerializable.Read
      #Region "Input object, internal data."
      Dim l As GH_IO.Types.GH_Line = reader.GetLine("Line")
      ' Read rebuilds both endpoints through Set; the method always reports success.
      [Set](New On3dPoint(l.A.x, l.A.y, l.A.z), New On3dPoint(l.B.x, l.B.y, l.B.z))

      #End Region
      Return True
    End Function
#End Region

#Region "I_GH_BakeAwareData"
    Public Function BakeGeometry(doc As MRhinoDoc, att As IRhinoObjectAttributes, ByRef obj_guid As Guid, ByRef obj_inst As IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' The test is an exact zero comparison, so very short but nonzero segments are still baked.
      If Length = 0.0 Then Return False 'Do not allow dead line segments to be baked...

      ' att must also implement IOn3dmObjectAttributes, otherwise DirectCast throws an
      ' InvalidCastException.
      obj_inst = doc.AddCurveObject(Me, DirectCast(att, IOn3dmObjectAttributes))
      ' The baked object's id is taken from the attributes of the object the document just added.
      obj_guid = obj_inst.Attributes().m_uuid
            Return True
        End Function
#End Region

#Region "Proxy class"
        ''' <summary>
        ''' The proxy holds the owning GH_Line as m_owner and edits its fields directly instead of
        ''' working on a copy.
        ''' </summary>
        Public Class GH_LineProxy
            Inherits GH_GooProxy(Of GH_Line)

            Public Sub New(nOwner As GH_Line)
                MyBase.New(nOwner)
            End Sub

            ''' <summary>
            ''' RefreshProperties.All makes the grid re-read every property after an edit, so Length
            ''' and the angles update when a coordinate changes.
            ''' </summary>
            <Description("X-component at start of line"), RefreshProperties(RefreshProperties.All), DisplayName("X"), Category("Start")> Public Property Ax() As Double
                Get
                    Return m_owner.from.x
                End Get
                Set(ByVal value As Double)
                    m_owner.from.x = value
                End Set
            End Property
            <Description("Y-component at start of line"), RefreshProperties(RefreshProperties.All), DisplayName("Y"), Category("Start")> Public Property Ay() As Double
                Get
                    Return m_owner.from.y
                End Get
                Set(ByVal value As Double)
                    m_owner.from.y = value
                End Set
            End Property
            <Description("Z-component at start of line"), RefreshProperties(RefreshProperties.All), DisplayName("Z"), Category("Start")> Public Property Az() As Double
                Get
                    Return m_owner.from.z
                End Get
                Set(ByVal value As Double)
                    m_owner.from.z = value
                End Set
            End Property

            <Description("X-component at end of line"), RefreshProperties(RefreshProperties.All), DisplayName("X"), Category("End")> Public Property Bx() As Double
                Get
                    Return m_owner.to.x
                End Get
                Set(ByVal value As Double)
                    m_owner.to.x = value
                End Set
            End Property
            <Description("Y-component at end of line"), RefreshProperties(RefreshProperties.All), DisplayName("Y"), Category("End")> Public Property By() As Double
                Get
                    Return m_owner.to.y
                End Get
                Set(ByVal value As Double)
                    m_owner.to.y = value
                End Set
            End Property
            <Description("Z-component at end of line"), RefreshProperties(RefreshProperties.All), DisplayName("Z"), Category("End")> Public Property Bz() As Double
                Get
                    Return m_owner.to.z
                End Get
                Set(ByVal value As Double)
                    m_owner.to.z = value
                End Set
            End Property

            <Description("Length of line segment"), RefreshProperties(RefreshProperties.All), Category("Properties")> Public Property Length() As Double
                Get
                    Return m_owner.Length
                End Get
                Set(ByVal value As Double)
                    ' Tangent gives the direction; if it cannot be unitized (zero-length line),
                    ' the line is reset to run from the world origin along +Z, e.g. setting 5
                    ' gives (0,0,0)-(0,0,5).
                    Dim t As On3dVector = m_owner.Tangent
                    If Not t.Unitize() Then
                        m_owner.Set(New OnLine(New On3dPoint(0, 0, 0), New On3dPoint(0, 0, value)))
                    Else
                        ' The start point and direction are kept and only the end moves, e.g.
                        ' (1,0,0)-(3,0,0) set to length 5 becomes (1,0,0)-(6,0,0).
                        t *= value
                        m_owner.to = m_owner.from + t
                    End If
                End Set
            End Property

            <Description("Angle of line in XY plane in degrees"), RefreshProperties(RefreshProperties.All), DisplayName("Angle XY"), Category("Properties")> Public Property XYAngle() As Double
                Get
                    ' The XY angle is Atan2 of the tangent's y and x, converted to degrees and
                    ' rounded to four decimals, e.g. tangent (0,1,0) gives 90.
                    Dim r As Double = System.Math.Atan2(m_owner.Tangent().y, m_owner.Tangent().x)
                    Return System.Math.Round(180 * (r / System.Math.PI), 4)
                End Get
                Set(ByVal value As Double)
                    Dim r As Double = System.Math.PI * (value / 180)
                    ' The new direction uses the cosine and sine of the angle while keeping the
                    ' tangent's z, then it is unitized and scaled by the current length so the
                    ' start and length are preserved, e.g. a length-2 line along X set to 90 ends
                    ' at from + (0,2,0).
                    Dim newdir As On3dVector = New On3dVector(System.Math.Cos(r), System.Math.Sin(r), m_owner.Tangent().z)
                    If Not newdir.Unitize() Then
                        ' The fallback re-sets the existing endpoints, leaving the geometry as it
                        ' was.
                        m_owner.Set(m_owner.from, m_owner.to)
                    Else
                        newdir *= m_owner.Length()
                        m_owner.to = m_owner.from + newdir
                    End If
                End Set
            End Property

            <Description("Angle of line in Z direction (elevation) in degrees"), RefreshProperties(RefreshProperties.All), DisplayName("Angle Z"), Category("Properties")> Public Property ZAngle() As Double
                Get
                    ' The elevation is the arcsine of the tangent's z, in degrees rounded to four
                    ' decimals.
                    Dim r As Double = System.Math.Asin(m_owner.Tangent().z)
                    Return System.Math.Round(180 * (r / System.Math.PI), 4)
                End Get
                Set(ByVal value As Double)
                    ' Input is clamped to the range -90 to 90, e.g. 120 is treated as 90.
                    value = System.Math.Min(value, 90.0)
                    value = System.Math.Max(value, -90.0)
                    Dim r As Double = System.Math.PI * (value / 180)
                    ' The tangent's x and y are kept and only z is replaced by the sine of the
                    ' angle before unitizing and rescaling to the current length.
                    Dim newdir As On3dVector = New On3dVector(m_owner.Tangent().x, m_owner.Tangent().y, System.Math.Sin(r))
                    ' A vertical line set to 0 yields a zero vector here, so Unitize fails and the
                    ' endpoints are simply re-set unchanged.
                    If Not newdir.Unitize() Then
                        m_owner.Set(m_owner.from, m_owner.to)
                    Else
                        newdir *= m_owner.Length()
                        m_owner.to = m_owner.from + newdir
                    End If
                End Set
            End Property

        End Class
#End Region

    End Class
End Namespace
