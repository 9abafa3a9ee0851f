' Wraps an oriented plane (origin plus X, Y and Z axes) as Grasshopper data by extending OnPlane
' with the goo, geometric-goo and bake interfaces. Edits to the frame fields are followed by
' UpdateEquation so the stored plane equation stays in step with origin and zaxis. Validity is
' stricter than the base check and also rejects near-zero or parallel axes. Baking places an
' instance of a shared grid-and-arrows block, created once per document, transformed into the
' plane's frame. The nested proxy hands out wrappers around the owner's own origin and axis
' objects and reacts to their change callbacks.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Utility
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.GUI
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_Plane defines a plane, this class uses OnPlane as the base class.
  ''' </summary>
  Public Class GH_Plane
    Inherits OnPlane
    Implements IGH_GeometricGoo
    Implements IGH_BakeAwareData

    #Region "Constructors"
    ''' <summary>
    ''' Creates a default (invalid) plane instance.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates a duplicate plane instance.
    ''' </summary>
    ''' <param name="nPlane">Plane to duplicate.</param>
    Public Sub New(ByVal nPlane As IOnPlane)
      [Set](nPlane)
    End Sub

    Public Sub New(ByVal nOrigin As IOn3dPoint, ByVal nNormal As IOn3dVector)
      ' The base OnPlane constructors build the frame from an origin and normal, an origin and two
      ' axis vectors, or an origin and two points.
      MyBase.New(nOrigin, nNormal)
    End Sub
    Public Sub New(ByVal nOrigin As IOn3dPoint, ByVal nX As IOn3dVector, ByVal nY As IOn3dVector)
      MyBase.New(nOrigin, nX, nY)
    End Sub
    Public Sub New(ByVal nOrigin As IOn3dPoint, ByVal nX As IOn3dPoint, ByVal nY As IOn3dPoint)
      MyBase.New(nOrigin, nX, nY)
    End Sub

    ''' <summary>
    ''' Set a plane instance equal to another.
    ''' </summary>
    ''' <param name="iOther">Input plane.</param>
    Public Overloads Sub [Set](ByVal iOther As IOnPlane)
      ' A null source leaves the plane unchanged.
      If iOther Is Nothing Then Return
      ' All four frame members are copied independently, and the equation is refreshed afterwards
      ' because it depends on origin and zaxis.
      origin = New On3dPoint(iOther.origin)
      xaxis = New On3dVector(iOther.xaxis)
      yaxis = New On3dVector(iOther.yaxis)
      zaxis = New On3dVector(iOther.zaxis)
      Me.UpdateEquation()
    End Sub
    #End Region

    #Region "I_GH_Goo"
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DuplicatePlaneGeometry()
    End Function
    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return DuplicatePlaneGeometry()
    End Function
    Public Function DuplicatePlaneGeometry() As GH_Plane
      Return New GH_Plane(Me)
    End Function

    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return New GH_PlaneProxy(Me)
    End Function

    Public Function CalculateBoundingBox() As OnBoundingBox Implements IGH_GeometricGoo.CalculateBoundingBox
      ' Invalid planes have no box; a valid plane gets a fixed cube of half-size 2 around its
      ' origin whatever its axes, e.g. origin (10,0,0) gives (8,-2,-2) to (12,2,2).
      If Not IsValid Then Return Nothing
      Return New OnBoundingBox(origin - New On3dVector(2, 2, 2), origin + New On3dVector(2, 2, 2))
    End Function
    Public Shadows ReadOnly Property Boundingbox As OnBoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        Return CalculateBoundingBox()
      End Get
    End Property

    Public Shadows ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
            Get
                ' The base check can fail only because the equation is stale after direct field
                ' edits, so it is recomputed once and rechecked; note that reading IsValid can
                ' therefore modify the plane.
                If Not MyBase.IsValid() Then
                    UpdateEquation()
                    If Not MyBase.IsValid() Then Return False
                End If
                ' The threshold applies to squared lengths, so any axis shorter than 1e-5 makes
                ' the plane invalid.
                Dim tolerance As Double = 0.0000000001
                If (xaxis.LengthSquared() < tolerance) Then
                    Return False
                End If
                If (yaxis.LengthSquared() < tolerance) Then
                    Return False
                End If
                If (zaxis.LengthSquared() < tolerance) Then
                    Return False
                End If
                ' IsParallelTo returns nonzero for both parallel and antiparallel vectors, so any
                ' such pair of axes is rejected.
                If xaxis.IsParallelTo(yaxis) <> 0 Then Return False
                If xaxis.IsParallelTo(zaxis) <> 0 Then Return False
                If yaxis.IsParallelTo(zaxis) <> 0 Then Return False
                Return True
            End Get
        End Property

        Public Shadows Function Transform(xForm As IOnXform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' The frame is transformed in place and Nothing is returned, so the result is this same
      ' instance.
      MyBase.Transform(xForm)
      ClearCaches()

      Return Nothing
    End Function
    Public Shadows Function Morph(xMorph As IOnSpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      ' After the base morph the equation is refreshed; the method returns Nothing.
      MyBase.Morph(xMorph)
      UpdateEquation()
      Return Nothing
    End Function
    Public Shadows Sub Translate(vMove As IOn3dVector) Implements IGH_GeometricGoo.Translate
      ' Only the origin moves; the axes keep their direction, but the equation must be updated
      ' because its offset term depends on the origin.
      origin = origin + vMove
      UpdateEquation()
      ClearCaches()
    End Sub

    Public Overrides Function ToString() As String
      Return GH_Format.FormatPlane(Me)
    End Function

    Public ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "3D Plane (Axis system)"
      End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "Plane"
      End Get
    End Property

    Public Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      'no caches present in this type.
    End Sub
    Public ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
            Get
                'no caching so no load-on-demand
                Return True
            End Get
        End Property
        Public ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
            Get
                Return False
            End Get
        End Property

        Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
            'No-op
            Return True
        End Function

    ''' <summary>
    ''' A plane is never tied to a document object, so the id is always Guid.Empty and assignments
    ''' are discarded.
    ''' </summary>
    Public Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        Return Guid.Empty
      End Get
      Set(ByVal value As Guid)
        'Nothing will happen, we're always not referenced.
      End Set
    End Property

    Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Conversion writes its result into Me at the secondary conversion level.
      Return GH_Convert.ToGHPlane(source, GH_Conversion.Secondary, Me)
    End Function

    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
            'Cast to OnPlane
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_on_plane) Then
                If LoadGeometry Then
                    Dim obj As Object = New OnPlane(Me)
                    target = CType(obj, T)
                    Return True
                End If
            End If

            Return False
        End Function
#End Region

#Region "I_GH_Writable"
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.Serialization.GH_ISerializable.Write
      ' Only origin, X axis and Y axis are written under the lowercase key "plane"; the Z axis is
      ' not stored.
      writer.SetPlane("plane", New GH_IO.Types.GH_Plane(origin.x, origin.y, origin.z, xaxis.x, xaxis.y, xaxis.z, yaxis.x, yaxis.y, yaxis.z))
      Return True
    End Function

    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.Serialization.GH_ISerializable.Read
      #Region "Input object, internal data"
      Dim pl As GH_IO.Types.GH_Plane = reader.GetPlane("plane")
      ' The OnPlane constructor rebuilds the full frame, including the Z axis, from the stored
      ' origin, X axis and Y axis before it is copied in through Set.
      Dim P As New OnPlane(New On3dPoint(pl.Origin.x, pl.Origin.y, pl.Origin.z),
                           New On3dVector(pl.XAxis.x, pl.XAxis.y, pl.XAxis.z),
                           New On3dVector(pl.YAxis.x, pl.YAxis.y, pl.YAxis.z))
      [Set](P)
      UpdateEquation()
      #End Region
      Return True
    End Function
#End Region

#Region "I_GH_BakeAwareData"
    ''' <summary>
    ''' This fixed name is the key under which the glyph's block definition is looked up, so the
    ''' block is built only once per document.
    ''' </summary>
    Protected Shared plane_block_name As String = "*grasshopper_plane_object"
    ''' <summary>
    ''' Each call adds a real curve to the document, coloured by the object itself and optionally
    ''' with an end arrowhead, and collects it in list for the block definition.
    ''' </summary>
    Protected Shared Sub AppendBlockLine(ByVal iDoc As MRhinoDoc, ByVal list As System.Collections.Generic.List(Of MRhinoObject), ByVal A As IOn3dPoint, ByVal B As IOn3dPoint, ByVal C As IOnColor, ByVal arrow_head As Boolean)
      Dim attr As New MRhinoObjectAttributes()
      attr.Default()
      attr.SetColorSource(IOn.object_color_source.color_from_object)
      attr.m_color = New OnColor(C)

      If arrow_head Then
        attr.m_object_decoration = IOn.object_decoration.end_arrowhead
      End If

      Dim curve As MRhinoCurveObject = iDoc.AddCurveObject(New OnLine(A, B), attr)
      list.Add(curve)
    End Sub
    Protected Shared Function PlaneBlockIndex(ByVal iDoc As MRhinoDoc) As Integer
      ' An existing definition is reused; only its absence triggers building a new one.
      Dim index As Integer = iDoc.m_instance_definition_table.FindInstanceDefinition(GH_Plane.plane_block_name)
      If index >= 0 Then Return index

      Dim block As New OnInstanceDefinition()
      block.SetName(GH_Plane.plane_block_name)

      Dim att_index As Integer
      Dim block_geom As New System.Collections.Generic.List(Of MRhinoObject)

      Dim black_color As New OnColor(0, 0, 0)
      Dim red_color As New OnColor(150, 0, 0)
      Dim green_color As New OnColor(0, 150, 0)

      ' Five lines parallel to X at y = -1, -0.5, 0, 0.5 and 1; the middle red one runs to x = 2
      ' with an arrowhead, marking the X direction.
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, -1, 0), New On3dPoint(1, -1, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, -.5, 0), New On3dPoint(1, -.5, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, -0, 0), New On3dPoint(2, -0, 0), red_color, True)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, .5, 0), New On3dPoint(1, .5, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, 1, 0), New On3dPoint(1, 1, 0), black_color, False)

      ' Five lines parallel to Y at x = -1 to 1; the middle green one runs to y = 2 with an
      ' arrowhead, marking the Y direction, giving a 2 by 2 grid centred on the world origin.
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-1, -1, 0), New On3dPoint(-1, 1, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-.5, -1, 0), New On3dPoint(-.5, 1, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(-0, -1, 0), New On3dPoint(-0, 2, 0), green_color, True)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(.5, -1, 0), New On3dPoint(.5, 1, 0), black_color, False)
      AppendBlockLine(iDoc, block_geom, New On3dPoint(1, -1, 0), New On3dPoint(1, 1, 0), black_color, False)

      ' The definition is built from the temporary curves; a negative index from the table signals
      ' failure, which callers check for.
      att_index = iDoc.m_instance_definition_table.AddInstanceDefinition(block, block_geom.ToArray())

      Dim c As MRhinoObject
      For Each c In block_geom
        ' The temporary curves are deleted from the document once the definition has been added,
        ' so only the block definition remains.
        iDoc.DeleteObject(New MRhinoObjRef(c), True, True)
      Next c

      Return att_index
    End Function
    Protected Shared Function BakePlane(ByVal iDoc As MRhinoDoc, ByVal p As IOnPlane, ByVal obj_att As IRhinoObjectAttributes) As MRhinoInstanceObject
      ' Null or invalid planes, a failed block lookup or a missing definition all end in Nothing.
      If p Is Nothing Then Return Nothing
      If Not p.IsValid() Then Return Nothing

      Dim block_index As Integer = GH_Plane.PlaneBlockIndex(iDoc)
      If block_index < 0 Then
        Return Nothing
      End If
      Dim block_def As IRhinoInstanceDefinition = iDoc.m_instance_definition_table(block_index)
      If block_def Is Nothing Then
        Return Nothing
      End If


      Dim xform As New OnXform()
      ' ChangeBasis maps the world XY frame into the plane's frame, so the block's centre lands on
      ' the origin and its red and green arrows follow xaxis and yaxis, e.g. a world-aligned plane
      ' at (5,0,0) just shifts the block by 5 along X.
      xform.ChangeBasis(p, OnPlane.World_xy)
      Dim iref As MRhinoInstanceObject = New MRhinoInstanceObject()
      iref.SetInstanceDefinition(block_def)
      iref.SetInstanceTransform(xform)

      ' Attributes are optional; without them the instance keeps its default attributes.
      If obj_att IsNot Nothing Then
        iref.ModifyAttributes(obj_att)
      End If

      ' The instance is returned only if the document accepted it.
      If iDoc.AddObject(iref) Then
        Return iref
      End If

      Return Nothing
    End Function
    Public Function BakeGeometry(doc As MRhinoDoc, att As IRhinoObjectAttributes, ByRef obj_guid As Guid, ByRef obj_inst As IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' BakePlane handles all validity checks; on failure False is returned and obj_guid is left
      ' untouched.
      obj_inst = BakePlane(doc, Me, att)
      If obj_inst Is Nothing Then Return False
      obj_guid = obj_inst.Attributes().m_uuid
      Return True
        End Function
#End Region

#Region "Proxy class"
        ''' <summary>
        ''' Each property hands out a wrapper around the owner's own origin or axis object together
        ''' with a callback that runs after the wrapper is edited.
        ''' </summary>
        Public Class GH_PlaneProxy
            Inherits GH_GooProxy(Of GH_Plane)

            Public Sub New(nOwner As GH_Plane)
                MyBase.New(nOwner)
            End Sub

            <Category("Geometry"), Description("Plane origin"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property Origin() As GH_On3dPoint_Wrapper
                Get
                    Return New GH_On3dPoint_Wrapper(m_owner.origin, AddressOf O_Changed)
                End Get
            End Property
            <Category("Geometry"), Description("Plane X-Axis"), DisplayName("X Axis"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property XAxis() As GH_On3dVector_Wrapper
                Get
                    Return New GH_On3dVector_Wrapper(m_owner.xaxis, AddressOf X_Changed)
                End Get
            End Property
            <Category("Geometry"), Description("Plane Y-Axis"), DisplayName("Y Axis"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property YAxis() As GH_On3dVector_Wrapper
                Get
                    Return New GH_On3dVector_Wrapper(m_owner.yaxis, AddressOf Y_Changed)
                End Get
            End Property
            <Category("Geometry"), Description("Plane Z-Axis"), DisplayName("Z Axis"), RefreshProperties(RefreshProperties.All)> Public ReadOnly Property ZAxis() As GH_On3dVector_Wrapper
                Get
                    Return New GH_On3dVector_Wrapper(m_owner.zaxis, AddressOf Z_Changed)
                End Get
            End Property

            Private Sub O_Changed(sender As GH_WrapperBase)
                ' Editing the origin only requires the plane equation to be recomputed.
                m_owner.UpdateEquation()
            End Sub
            Private Sub X_Changed(sender As GH_WrapperBase)
                Dim W As GH_On3dVector_Wrapper = DirectCast(sender, GH_On3dVector_Wrapper)
                ' An edited axis is passed to GH_OnPlaneModifier.Set_X rather than left in place;
                ' Y_Changed and Z_Changed do the same for their axes.
                GH_OnPlaneModifier.Set_X(m_owner, W.InternalVector)
            End Sub
            Private Sub Y_Changed(sender As GH_WrapperBase)
                Dim W As GH_On3dVector_Wrapper = DirectCast(sender, GH_On3dVector_Wrapper)
                GH_OnPlaneModifier.Set_Y(m_owner, W.InternalVector)
            End Sub
            Private Sub Z_Changed(sender As GH_WrapperBase)
                Dim W As GH_On3dVector_Wrapper = DirectCast(sender, GH_On3dVector_Wrapper)
                GH_OnPlaneModifier.Set_Z(m_owner, W.InternalVector)
            End Sub
        End Class
#End Region

    End Class
End Namespace
