' Wraps a Rhino layer as Grasshopper goo whose state lives in the nested Attributes: hidden and
' locked flags, display and drafting colours, linetype, line weight and render material. Content
' comes from a name, from an Attributes instance, or from CastFrom, which reads a Layer found in
' the source through Attributes.From and records the layer's document and id. The public
' properties only read those attributes, and ToAttributes copies them back onto the base snapshot.
' Baking and pushing through the enabler report failure, and SplitName returns the whole path as
' the name with no parent.
Imports System.Drawing

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Layer"), TypeDescription("Rhino model layer")>
  Partial Public NotInheritable Class GH_ModelLayer
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Content"
    Public Overrides Function ToDetails() As String
      Return ToAttributes.ToDetails
    End Function
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A layer counts as valid as soon as its attributes differ from the default, as judged by
        ' the base IsDefault check.
        Return Not Attribs.IsDefault
      End Get
    End Property
#End Region

#Region "Members"
#End Region

#Region "Instance Data"
    Public Shadows Function ToAttributes() As Attributes
      ' The DirectCast requires the base to return this nested Attributes type; otherwise it
      ' throws.
      Dim attribs_ As Attributes = DirectCast(MyBase.ToAttributes(), Attributes)
      attribs_.Hidden = Me.Hidden
      attribs_.Locked = Me.Locked
      attribs_.DisplayColor = Me.DisplayColor
      attribs_.DraftingColor = Me.DraftingColor
      attribs_.Linetype = Me.Linetype
      attribs_.LineWeight = Me.LineWeight
      attribs_.Material = Me.Material
      Return attribs_
    End Function
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(attribs_ As Attributes)
        MyBase.Attribs = attribs_
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return New Attributes
      End Get
    End Property

    ''' <summary>
    ''' Each nullable or reference property is Nothing when the attributes never set it;
    ''' Attributes.From, for instance, leaves Linetype and LineWeight unset.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Attribs.Hidden
      End Get
    End Property
    Public ReadOnly Property Locked As Boolean?
      Get
        Return Attribs.Locked
      End Get
    End Property
    Public ReadOnly Property DisplayColor As Color?
      Get
        Return Attribs.DisplayColor
      End Get
    End Property
    Public ReadOnly Property DraftingColor As Color?
      Get
        Return Attribs.DraftingColor
      End Get
    End Property
    Public ReadOnly Property Linetype As GH_ModelLinetype
      Get
        Return Attribs.Linetype
      End Get
    End Property
    Public ReadOnly Property LineWeight As Double?
      Get
        Return Attribs.LineWeight
      End Get
    End Property
    Public ReadOnly Property Material As GH_ModelRenderMaterial
      Get
        Return Attribs.Material
      End Get
    End Property
#End Region

#Region "Conversion"
#Region "Cast From"
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLayer
      ' Widening allows Attributes, a name or a Rhino Layer to stand in for GH_ModelLayer; each
      ' goes through GH_ModelObject.Create.
      Return GH_ModelObject.Create(Of GH_ModelLayer)(attributes)
    End Operator
    Public Shared Widening Operator CType(name As String) As GH_ModelLayer
      Return GH_ModelObject.Create(Of GH_ModelLayer)(name)
    End Operator
    Public Shared Widening Operator CType(modelLayer As Layer) As GH_ModelLayer
      Return GH_ModelObject.Create(Of GH_ModelLayer)(modelLayer)
    End Operator
#End Region
#End Region

#Region "Operations"
#Region "Control"
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' When Layer.FromInstanceObject finds no layer in the source, False is returned and the
      ' current attributes, context and id stay as they were.
      Dim rhObject As Layer = DocObjects.Layer.FromInstanceObject(source)
      If rhObject Is Nothing Then Return False

      ' Attributes are rebuilt from scratch, so members From does not read, such as Linetype and
      ' LineWeight, end up Nothing even if they were set before.
      Attribs = Attributes.From(rhObject)
      ' The layer is looked up again from source; the ?. operator makes Context Nothing if that
      ' second lookup yields no layer.
      Context = DocObjects.Layer.FromInstanceObject(source)?.Document
      ' Unlike GH_ModelObject, which clears its id, a cast layer keeps the Rhino layer's Id as its
      ' reference.
      ReferenceID = rhObject.Id

      Return True
    End Function
#End Region

#Region "Bake"
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Layers are never baked: obj_guid is cleared and False is returned.
      obj_guid = Guid.Empty
      Return False
    End Function
#End Region
#End Region

#Region "Plumbing"
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLayer) As Layer
      ' The context receives the layer through PushContent, and the method then returns Nothing to
      ' its caller.
      Dim instanceDefinitionId As Guid = context.PushContent(value)
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler() As Rhinoceros.ModelContentEnabler
      Get
        Return New ModelContentEnabler
      End Get
    End Property
#End Region

#Region "Types"
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
      End Sub

#Region "Instance Data"
      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      Public Property DisplayColor As Color?
      Public Property DraftingColor As Color?
      Public Property Linetype As GH_ModelLinetype
      Public Property LineWeight As Double?
      Public Property Material As GH_ModelRenderMaterial
#End Region

#Region "Equality"
      Public Overrides Function GetHashCode() As Integer
        ' Only base fields feed the hash; since equal instances must first pass MyBase.Equals,
        ' this stays consistent with Equals as long as the base pairs its own Equals and
        ' GetHashCode.
        Return MyBase.GetHashCode()
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Not ReferenceEquals(other, Nothing) AndAlso TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Object.Equals is null-safe: two unset Hidden values are equal, while Nothing against
        ' False is not.
        Return Not ReferenceEquals(other, Nothing) AndAlso MyBase.Equals(other) AndAlso
          Object.Equals(Hidden, other.Hidden) AndAlso
          Object.Equals(Locked, other.Locked) AndAlso
          Object.Equals(DisplayColor, other.DisplayColor) AndAlso
          Object.Equals(DraftingColor, other.DraftingColor) AndAlso
          Object.Equals(Linetype, other.Linetype) AndAlso
          Object.Equals(LineWeight, other.LineWeight) AndAlso
          Object.Equals(Material, other.Material)
      End Function
#End Region

#Region "Operations"
      Public Shadows Function Clone() As Attributes
        ' Shadows the base Clone with a typed result; the shallow copy shares Linetype and
        ' Material with the source.
        Return MemberwiseClone()
      End Function
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLayer(Me)
      End Function
#Region "Cast From"
      Public Shared Widening Operator CType(name As String) As Attributes
        Return New Attributes With {.Name = name}
      End Operator
      Public Shared Function From(layer As Layer) As Attributes
        ' A Nothing layer throws NullReferenceException on the Name read.
        Dim attribs_ As New Attributes With {.Name = layer.Name}
        attribs_.Hidden = layer.IsHidden
        attribs_.Locked = layer.IsLocked
        attribs_.DisplayColor = layer.Color
        attribs_.DraftingColor = layer.PlotColor
        ' The material is built from the layer's render material index; Linetype and LineWeight
        ' are left unset.
        attribs_.Material = New GH_ModelRenderMaterial(layer.RenderMaterialIndex)
        Return attribs_
      End Function
#End Region

#Region "IO"
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Only base data goes through the stream; the layer members are neither written nor read
        ' here.
        Return MyBase.WriteData(writer)
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function
#End Region
#End Region
    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLayer)

#Region "Content"
      Public Shared Sub SplitName(path As String, ByRef parent As String, ByRef name As String)
        ' The whole path becomes the name and parent is always Nothing. Example: path
        ' "Outer::Inner" gives name "Outer::Inner" and parent Nothing.
        parent = Nothing
        name = path
      End Sub

      Protected Overrides Function SubPushContent(modelContent As GH_ModelLayer, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Pushing always fails, with externalId set to Nothing.
        externalId = Nothing
        Return False
      End Function
#End Region
    End Class
#End Region

#Region "Descriptions"
    Public Shared ReadOnly Property None As GH_ModelLayer
      Get
        Return Nothing
      End Get
    End Property
#End Region
  End Class
End Namespace
