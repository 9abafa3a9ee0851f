Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Utility

Imports System.Drawing.Drawing2D
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a Grasshopper type wrapper for TextDot metadata.
  ''' </summary>
  Public Class GH_TextDot
    Inherits GH_GeometricGoo(Of TextDot)
    Implements IGH_GeometricGooWithObjRef

    Implements IGH_BakeAwareData, IGH_PreviewData
#Region " Constructors "

    ''' <summary>
    ''' Creates a new instance of this text dot wrapper.
    ''' </summary>
    Public Sub New()
      Me.m_ref_guid = Guid.Empty
    End Sub

    ''' <summary>
    ''' Creates a new instance of this text dot wrapper.
    ''' </summary>
    ''' <param name="textDot">Values to assign to this text dot wrapper to.</param>
    Public Sub New(textDot As TextDot)
      MyBase.New(textDot)
      Me.m_ref_guid = Guid.Empty
    End Sub

    ''' <summary>
    ''' Creates a new instance of this text dot by reference.
    ''' </summary>
    ''' <param name="ref_guid">Identifier of reference geometry.</param>
    Public Sub New(ref_guid As Guid)
      Me.m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Constructor used when duplicating.
    ''' </summary>
    ''' <param name="other">Another instance of GH_TextDot.</param>
    Public Sub New(other As GH_TextDot)
      ' The dot is duplicated so transforming a copy leaves the source untouched. The reference id
      ' is shared but the cached ObjRef is not, so the copy resolves the object by id.
      Me.m_value = other.m_value
      If Me.m_value IsNot Nothing Then Me.m_value = DirectCast(Me.m_value.Duplicate(), TextDot)
      Me.m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Friend constructor.
    ''' </summary>
    ''' <param name="objectReference">An objectreference.</param>
    Friend Sub New(objectReference As ObjRef)
      ' Builds a separate ObjRef from the document and id instead of keeping the caller's
      ' instance. Disposing it here never affects the caller's reference.
      Me.m_ref_guid = objectReference.ObjectId
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

#End Region

#Region " Variables "
    Private m_ref_guid As Guid = Guid.Empty
    Private m_objref As ObjRef
#End Region

#Region " IGH_GeometricGooWithObjRef Implementation "

    ''' <summary>
    ''' Retrieves a shallow copy of this gem's objref value if one exists,
    ''' or a new ObjRef by ID if this is a referenced object.
    ''' </summary>
    ''' <returns></returns>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Returns a separate ObjRef instance, so the caller may dispose it without releasing the one
      ' cached here.
      If Me.m_objref IsNot Nothing Then
        Return New ObjRef(Me.m_objref)
      ElseIf Me.ReferenceID <> Guid.Empty Then
        ' With no cached ObjRef, the result carries only the id and no document.
        Return New ObjRef(Nothing, Me.ReferenceID)
      End If
      Return Nothing
    End Function

#End Region

#Region " Properties "

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateTextDot()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateTextDot()
    End Function

    Public Function DuplicateTextDot() As GH_TextDot
      Return New GH_TextDot(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Me.Value Is Nothing Then Return False
        Return Me.Value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Gets a string describing whether this text dot's value is valid or not.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatTextDotValidity(Me.Value, "Text Dot")
      End Get
    End Property

    ''' <summary>
    ''' Gets the Boundingbox of this text dot.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If Me.Value Is Nothing Then Return BoundingBox.Empty
        Return Me.Value.GetBoundingBox(True)
      End Get
    End Property

    ''' <summary>
    ''' Gets the transformed bounding box of this text dot.
    ''' </summary>
    ''' <param name="xform">Transform to apply to the text dot.</param>
    ''' <returns>Transformed bounding box or BoundingBox.Empty upon failure.</returns>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Me.Value Is Nothing Then Return BoundingBox.Empty
      Return Me.Value.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' <para>Gets or sets the text dot value for this wrapper. No duplication of data occurs.</para>
    ''' </summary>
    ''' <value>
    ''' <para>When setting this property, null can be used to indicate a void value.</para>
    ''' </value>
    Public Overrides Property Value As TextDot
      Get
        Return m_value
      End Get
      Set(ByVal value As TextDot)
        ' Assigning a value drops the reference id and, through the ReferenceID setter, the cached
        ' ObjRef.
        Me.m_value = value
        Me.ReferenceID = Guid.Empty
      End Set
    End Property

    ''' <summary>
    ''' Gets a string that describes this type of wrapper.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino text dot"
      End Get
    End Property

    ''' <summary>
    ''' Gets a string that identifies this type of wrapper.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text Dot"
      End Get
    End Property

    ''' <summary>
    ''' Gets the Location.
    ''' </summary>
    Friend ReadOnly Property Location As Point3d?
      Get
        ' Nothing means there is no dot, as distinct from a dot at the origin.
        If Value Is Nothing Then Return Nothing
        Return Value.Point
      End Get
    End Property

    ''' <summary>
    ''' Gets the primary text
    ''' </summary>
    Friend ReadOnly Property PrimaryText As String
      Get
        ' Nothing means there is no dot; a dot without text gives an empty string.
        If Value Is Nothing Then Return Nothing
        Return If(Value.Text, String.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the secondary text
    ''' </summary>
    Friend ReadOnly Property SecondaryText As String
      Get
        If Value Is Nothing Then Return Nothing
        Return If(Value.SecondaryText, String.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the text height
    ''' </summary>
    Friend ReadOnly Property TextHeight As Integer?
      Get
        If Value Is Nothing Then Return Nothing
        ' Nullable so a missing dot can be told apart from a zero height.
        Return Value.FontHeight
      End Get
    End Property

    ''' <summary>
    ''' Gets the current font face
    ''' </summary>
    Friend ReadOnly Property Font As ModelFont
      Get
        If Value Is Nothing Then Return Nothing
        ' A new ModelFont is built on every read.
        Return New ModelFont(Value.FontFace)
      End Get
    End Property

    ''' <summary>
    ''' Convert this data to a human readable string.
    ''' </summary>
    ''' <returns>A string that represents this object.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatTextDot(Me)
    End Function

#Region " Reference Methods "

    Public Overrides Property ReferenceID() As Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set(ByVal [set] As Guid)
        Me.m_ref_guid = [set]
        ' The cached ObjRef is kept only while it points at the current id. Any other id,
        ' including Guid.Empty, disposes it.
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_guid Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property

#End Region

#End Region

#Region " IO Methods "

#Region " Custom Implementation "

    Public Overrides Sub ClearCaches()
      ' Only referenced values are dropped; a local dot has no document to reload from.
      If Not IsReferencedGeometry Then Return
      Me.m_value = Nothing
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Me.m_value IsNot Nothing
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        Return LoadGeometry(Me.m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' A wrapper that is not referenced loads nothing; the result only reports whether a value is
      ' already held.
      If IsReferencedGeometry Then LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      Return Me.IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ' Clearing first means a failed lookup leaves m_value Nothing rather than stale geometry.
      ClearCaches()

      ' Takes ownership of objRef and disposes the previous one unless it is the same instance.
      ' Callers must not dispose objRef afterwards.
      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then m_objref.Dispose()
        m_objref = objRef
      End If

      Dim rh_object = objRef.Object()
      ' The dot is duplicated so edits here never change the document object. A missing object or
      ' non-dot geometry yields Nothing.
      m_value = TryCast(rh_object?.Geometry, TextDot)?.Duplicate()

      Return (m_value IsNot Nothing)
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      ' Non-similarity transforms need the deformable form first; similarity transforms apply
      ' directly.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then Value.MakeDeformable()
      Me.Value.Transform(xform)
      ' The dot is changed in place and Me is returned. The result no longer matches the document
      ' object, so the reference is dropped.
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      Me.Value.MakeDeformable()
      xmorph.Morph(Me.Value)
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

#End Region

#Region " Casting Methods "

    ''' <summary>
    ''' Cast from an arbitrary object to a GH_TextDot.
    ''' </summary>
    ''' <param name="source">Source to be cast to a GH_TextDot. This object must be comprised of either a 
    ''' TextDot or have a point portion.</param>
    ''' <returns>True if a successful cast operation was made, false otherwise.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHTextDot(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Cast from a GH_TextDot to an arbitrary object.
    ''' </summary>
    ''' <param name="target">Target of the cast operation.
    ''' Using TextDot will return the TextDot instance.
    ''' Using GH_Point will return a GH_Point instance.</param>
    ''' <returns>True if a successful cast operation was made, false otherwise.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' A TextDot target gets a shallow duplicate; a point target gets the dot location. Any other
      ' target fails.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_textdot) Then
        If Me.Value Is Nothing Then Return False
        Dim td As Object = Me.Value.DuplicateShallow()
        target = CType(td, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        If Me.Value Is Nothing Then
          Return False
        Else
          Dim pp As Object = New GH_Point(Me.Value.Point)
          target = CType(pp, T)
          Return True
        End If
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If Value Is Nothing Then Return Nothing
      Return Value.DuplicateShallow()
    End Function

#End Region
#Region " I/O methods "

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.m_ref_guid)
      GH_Convert.WriteCommonObject(writer, Me.Value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Call ClearCaches()
      ' Passing the property ByRef makes VB write the result back through the setter, so a changed
      ' id releases the cached ObjRef. A missing key marks the dot as local.
      If Not reader.TryGetGuid("RefID", Me.ReferenceID) Then
        Me.ReferenceID = Guid.Empty
      End If

      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function

#End Region
#End Region

#Region " IGH_BakeAwareData Members "

    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.m_value Is Nothing Then Return False
      ' Invalid dots are baked only if the user setting allows it.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("text dot") Then Return False

      obj_guid = doc.Objects.AddTextDot(Me.m_value, att)
      Return True
    End Function

#End Region

#Region " IGH_PreviewData Members "

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.m_value Is Nothing Then Return
      ' Dots are drawn through the document preview, so nothing is drawn without a document.
      If args.Document Is Nothing Then Return

      args.Document.DrawDotPreview(args.Pipeline, args.Selected, Me.m_value.Point, Me.m_value.Text, Me.m_value.FontHeight, Me.m_value.FontFace, args.Color)
    End Sub

#End Region

#Region " proxy class "
    ''' <summary>
    ''' Property grid proxy. It edits the owner's value field directly, bypassing the Value
    ''' setter.
    ''' </summary>
    Public Class GH_TextDotProxy : Inherits GH_GooProxy(Of GH_TextDot)
      Public Sub New(Value As GH_TextDot)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        ' The editor fades out while the user picks in the viewport; Finally restores it even if
        ' picking throws.
        Try
          Instances.DocumentEditorFadeOut()
          Dim point = Grasshopper.Getters.GH_TextDotGetter.GetTextDot()
          ' When the getter yields nothing, the owner is left unchanged.
          If point IsNot Nothing Then
            Me.Owner.m_value = point.m_value
            Me.Owner.ReferenceID = point.m_ref_guid
            Me.Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Description("Object ID of referenced text dot"), Category("Reference"), DisplayName("Object ID"), RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          ' Local dots show "none" instead of an empty Guid.
          If Me.Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Me.Owner.ReferenceID)
          End If
          Return "none"
        End Get
        Set(value As String)
          ' Only referenced dots accept a new id. A string that does not parse as a Guid throws
          ' before assignment, so the id stays as it was.
          If Me.Owner.IsReferencedGeometry Then
            Try
              Dim id As New Guid(value)
              Me.Owner.ReferenceID = id
              Me.Owner.ClearCaches()
              Me.Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <Description("Text"), Category("Geometry")>
      Public ReadOnly Property Text As String
        Get
          ' A missing or invalid dot shows as empty text.
          If Not Me.Owner.IsValid Then Return String.Empty
          Return Me.Owner.Value.Text
        End Get
      End Property

      <Description("Secondary Text"), Category("Geometry")>
      Public ReadOnly Property SecondaryText As String
        Get
          If Not Me.Owner.IsValid Then Return String.Empty
          Return Me.Owner.Value.SecondaryText
        End Get
      End Property

      <Description("Text Dot Location"), Category("Geometry"), RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Point As GH_Point3d_Wrapper
        Get
          ' Edits made through the wrapper are written back into the held dot in place by
          ' P_Changed.
          If Me.Owner.m_value Is Nothing Then Return Nothing
          Return New GH_Point3d_Wrapper(Me.Owner.m_value.Point, AddressOf Me.P_Changed)
        End Get
      End Property
      Private Sub P_Changed(sender As GH_Point3d_Wrapper, point As Rhino.Geometry.Point3d)
        Me.Owner.m_value.Point = point
      End Sub
    End Class

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_TextDotProxy(Me)
    End Function
#End Region
  End Class

End Namespace
