' Wraps a Rhino document object as Grasshopper data: the nested Attributes class holds the
' geometry plus layer, visibility, display, drafting, render, URL and frame settings, built either
' from a live RhinoObject through Attributes.From or by casting plain geometry goo. The outer
' class exposes those values read-only, forwards preview and render drawing to the geometry, and
' bakes either through PushContent or through the geometry's own bake. Pushing runs through the
' nested ModelContentEnabler: SubPushContent finds any existing object by id, calls
' GetGeometryContent, which fills the shared context.Attributes through GetAttributesContent, then
' adds, modifies, replaces or deletes document objects. ObjectAttributesEquals lets a modify skip
' ModifyAttributes when nothing changed, and tracking keys written into the user dictionary mark
' added objects.
#If API_GRASSHOPPER16 Then
Imports System.ComponentModel
Imports System.Runtime.InteropServices
#If RHINO_SDK Then
  Imports Rhino.DocObjects
#End If

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.Drawing
#If RHINO_SDK Then
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.Render
#End If

Namespace Grasshopper.Rhinoceros.Model

  ''' <summary>
  ''' Represents a Rhino model object.
  ''' </summary>
  <Kernel.Types.TypeName("Model Object"), Kernel.Types.TypeDescription("Rhino model object")>
  Public NotInheritable Class GH_ModelObject
    Inherits GH_ModelComponentContent
    Implements Kernel.IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements Kernel.IGH_PreviewData
    Implements Kernel.IGH_RenderAwareData

#Region "Model Content"
    ''' <summary>
    ''' Casts this model object to an <see cref="Attributes"/> object, that is used for all
    ''' queries and modifications to model objects in a Grasshopper environment.
    ''' </summary>
    ''' <remarks>Attribute objects work similar to Attributes in Grasshopper components.</remarks>
    Public Function ToAttributes() As Attributes
      ' Returns a clone rather than the stored instance, so the attributes object this model
      ' object holds is not handed to the caller.
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Typed view over the base attributes; the DirectCast in the getter depends on every
    ''' constructor and setter passing an Attributes instance, which all of them in this class do.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

#End Region

#Region "Custom Attributes"
    ''' <summary>
    ''' Represents the model object attributes.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Normally assigned only through the Geometry setter; From writes the field directly so the
      ''' geometry read through an ObjRef keeps its document reference, which the setter would
      ''' strip.
      ''' </summary>
      Private _Geometry As IGH_GeometricGoo
      ''' <summary>
      ''' Nullable, so an object with no frame is distinct from one with a default plane.
      ''' </summary>
      Private _Frame As Plane?
      Private _Url As String
      Private _Layer As GH_ModelLayer
      Private _Visibility As GH_ObjectVisibility
      Private _Display As GH_ObjectDisplay
      Private _Drafting As GH_ObjectDrafting
      Private _Render As GH_ObjectRender

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Builds one entry per part that is not Nothing, drops blank entries and prefixes each
      ''' remaining entry with two spaces. For example, Layer "Walls" plus Url "x" gives "  Layer =
      ''' Walls" and "  URL = x" on separate lines. A multi-line part gets the indent only on its
      ''' first line. Geometry and Frame are not listed.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim attributes = New List(Of String)

        If Layer IsNot Nothing Then
          attributes.Add($"Layer = {Layer.DisplayName}")
        End If

        If Visibility IsNot Nothing Then
          attributes.Add(String.Join(Environment.NewLine, Visibility.ToDetails()))
        End If

        If Display IsNot Nothing Then
          attributes.Add(String.Join(Environment.NewLine, Display.ToDetails()))
        End If

        If Drafting IsNot Nothing Then
          attributes.Add(String.Join(Environment.NewLine, Drafting.ToDetails()))
        End If

        If Render IsNot Nothing Then
          attributes.Add(String.Join(Environment.NewLine, Render.ToDetails()))
        End If

        If Url IsNot Nothing Then
          attributes.Add($"URL = {Url}")
        End If

        Return String.Join(Environment.NewLine, attributes.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      ''' <summary>
      ''' XORs the base hash with structural hashes of every field except Geometry, matching Equals,
      ''' which also ignores Geometry. Two attributes that differ only in geometry therefore hash
      ''' and compare equal.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim c As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
               c.GetHashCode(Me.Frame) Xor
               c.GetHashCode(Me.Url) Xor
               c.GetHashCode(Me.Layer) Xor
               c.GetHashCode(Me.Visibility) Xor
               c.GetHashCode(Me.Display) Xor
               c.GetHashCode(Me.Drafting) Xor
               c.GetHashCode(Me.Render)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' A non-Attributes argument becomes Nothing through TryCast, so the typed overload returns
        ' False for it.
        Return Me.Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        Dim c As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) AndAlso
               c.Equals(Me.Frame, other.Frame) AndAlso
               c.Equals(Me.Url, other.Url) AndAlso
               c.Equals(Me.Layer, other.Layer) AndAlso
               c.Equals(Me.Visibility, other.Visibility) AndAlso
               c.Equals(Me.Display, other.Display) AndAlso
               c.Equals(Me.Drafting, other.Drafting) AndAlso
               c.Equals(Me.Render, other.Render)
      End Function

      ''' <summary>
      ''' Normalizes any input into geometry goo that carries no document reference. Goo that
      ''' supports object references is kept as is, or duplicated with ReferenceID cleared if it is
      ''' referenced. Other goo is converted to GeometryBase and rewrapped. Nothing clears the
      ''' geometry.
      ''' </summary>
      Public Property Geometry As IGH_GeometricGoo
        Get
          Return Me._Geometry
        End Get
        Set(value As IGH_GeometricGoo)
          If TypeOf value Is IGH_GeometricGooWithObjRef Then
            Me._Geometry = value
            ' Duplicating before clearing ReferenceID leaves the caller's referenced goo untouched
            ' while the stored copy no longer points at a document object.
            If Me._Geometry.IsReferencedGeometry Then
              Me._Geometry = Me._Geometry.DuplicateGeometry()
              Me._Geometry.ReferenceID = Nothing
            End If
          ElseIf value IsNot Nothing Then
            ' Captured before value is reassigned, so the exception message names the original
            ' type rather than the converted one.
            Dim typeName = value.TypeName
            Dim geometryBase As GeometryBase = Nothing
            ' Tries the goo's own cast first and falls back to converting its script variable; if
            ' both fail, geometryBase stays Nothing and the conversion below yields Nothing.
            If Not DirectCast(value, Types.IGH_Goo).CastTo(geometryBase) Then
              geometryBase = GH_Convert.ToGeometryBase(value.ScriptVariable())
            End If

            value = GH_Convert.ToGeometricGoo(geometryBase)
            If value Is Nothing Then
              ' Any input that cannot become model geometry throws here instead of storing
              ' Nothing.
              Throw New InvalidCastException($"{typeName} is not a valid model geometry.")
            Else
              Me._Geometry = value
              Me._Geometry.ReferenceID = Nothing
            End If
          Else
            Me._Geometry = Nothing
          End If
        End Set
      End Property

      Public Property Frame As Plane?
        Get
          Return Me._Frame
        End Get
        Set(value As Plane?)
          Me._Frame = value
        End Set
      End Property

      Public Property Url As String
        Get
          Return Me._Url
        End Get
        Set(value As String)
          Me._Url = value
        End Set
      End Property

      Public Property Layer As GH_ModelLayer
        Get
          Return Me._Layer
        End Get
        Set(value As GH_ModelLayer)
          Me._Layer = value
        End Set
      End Property

      Public Property Visibility As GH_ObjectVisibility
        Get
          Return Me._Visibility
        End Get
        Set(value As GH_ObjectVisibility)
          Me._Visibility = value
        End Set
      End Property

      Public Property Display As GH_ObjectDisplay
        Get
          Return Me._Display
        End Get
        Set(value As GH_ObjectDisplay)
          Me._Display = value
        End Set
      End Property

      Public Property Drafting As GH_ObjectDrafting
        Get
          Return Me._Drafting
        End Get
        Set(value As GH_ObjectDrafting)
          Me._Drafting = value
        End Set
      End Property

      Public Property Render As GH_ObjectRender
        Get
          Return Me._Render
        End Get
        Set(value As GH_ObjectRender)
          Me._Render = value
        End Set
      End Property

      ''' <summary>
      ''' Wraps this attributes instance in a new model object by passing it to the constructor.
      ''' </summary>
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelObject(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for a null object or one that belongs to no document. Otherwise it reads
      ''' every attribute group from the object; its geometry is taken through an ObjRef, so it
      ''' stays referenced to that object.
      ''' </summary>
      Public Shared Function From(rhinoObject As Rhino.DocObjects.RhinoObject) As Attributes
        If rhinoObject Is Nothing Then Return Nothing
        Dim doc = rhinoObject.Document
        If doc Is Nothing Then Return Nothing

        Dim rhinoObjectAttributes = rhinoObject.Attributes
        Dim userStrings = rhinoObjectAttributes.GetUserStrings()

        ' User strings are collected into a list sorted by key. Visibility is Nothing for instance
        ' definition objects; otherwise Hidden and Locked each come from the object mode, so a
        ' Normal object gets both False. Viewport is set only for page-space objects. Material is
        ' Nothing when the material index is negative.
        Dim attributes As New Attributes() With
          {
            .FullName = rhinoObjectAttributes.Name,
            .UserText = userStrings.Cast(Of String)().ToSortedList(Function(k) k, Function(k) userStrings(k)),
            .Url = rhinoObjectAttributes.Url,
            ._Geometry = GH_Convert.ObjRefToGeometry(New ObjRef(rhinoObject)),
            .Frame = rhinoObjectAttributes.ObjectFrame(),
            .Layer = CType(doc.Layers(rhinoObjectAttributes.LayerIndex), GH_ModelLayer),
            .Visibility = If(rhinoObjectAttributes.Mode <> ObjectMode.InstanceDefinitionObject, New GH_ObjectVisibility.Attributes() With
            {
               .Hidden = (rhinoObjectAttributes.Mode = ObjectMode.Hidden),
               .Locked = (rhinoObjectAttributes.Mode = ObjectMode.Locked),
               .Viewport = If(rhinoObjectAttributes.Space = ActiveSpace.PageSpace, New GH_PageLayout(rhinoObjectAttributes.ViewportId), Nothing)
            }, Nothing),
            .Display = New GH_ObjectDisplay.Attributes() With
            {
              .Mode = CType(Rhino.Display.DisplayModeDescription.GetDisplayMode(rhinoObjectAttributes.GetDisplayModeOverride(Guid.Empty)), GH_ObjectDisplayMode),
              .Color = New GH_ObjectDisplayColor.Attributes() With
              {
                .Source = rhinoObjectAttributes.ColorSource,
                .Value = rhinoObjectAttributes.ObjectColor
              },
              .IsocurveDensity = rhinoObjectAttributes.WireDensity
            },
            .Drafting = New GH_ObjectDrafting.Attributes() With
            {
              .Color = New GH_ObjectDraftingColor.Attributes() With
              {
                .Source = rhinoObjectAttributes.PlotColorSource,
                .Value = rhinoObjectAttributes.PlotColor
              },
              .Linetype = New GH_ObjectDraftingLinetype.Attributes() With
              {
                .Source = rhinoObjectAttributes.LinetypeSource,
                .Value = GH_ModelLinetype.FromIndex(doc, rhinoObjectAttributes.LinetypeIndex)
              },
              .LineScale = rhinoObjectAttributes.LinetypePatternScale,
              .LineWeight = New GH_ObjectDraftingLineWeight.Attributes() With
              {
                .Source = rhinoObjectAttributes.PlotWeightSource,
                .Value = rhinoObjectAttributes.PlotWeight
              },
              .Order = rhinoObjectAttributes.DisplayOrder
            },
            .Render = New GH_ObjectRender.Attributes() With
            {
              .CastsShadows = rhinoObjectAttributes.CastsShadows,
              .ReceivesShadows = rhinoObjectAttributes.ReceivesShadows,
              .MeshingParameters = rhinoObjectAttributes.CustomMeshingParameters,
              .Material = New GH_ObjectRenderMaterial.Attributes() With
              {
                .Source = rhinoObjectAttributes.MaterialSource,
                .Value = If(rhinoObjectAttributes.MaterialIndex < 0, Nothing, doc.Materials(rhinoObjectAttributes.MaterialIndex))
              }
            }
          }

        ' Notes and tags come from a nested user dictionary; a missing key or a non-string value
        ' yields Nothing.
        Dim dictionary As ArchivableDictionary = Nothing
        If rhinoObjectAttributes.UserDictionary.TryGetDictionary(UserDictionaryKey, dictionary) Then
          attributes.Notes = If(dictionary.ContainsKey("notes"), TryCast(dictionary("notes"), String), Nothing)
          attributes.Tags = If(dictionary.ContainsKey("tags"), TryCast(dictionary("tags"), String), Nothing)
        End If

        Return attributes
      End Function
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base data is written first, and a base failure stops the write before any field here is
        ' written.
        If Not MyBase.WriteData(writer) Then Return False

        ' ReadData reads back these same keys, so a key renamed here must be renamed there too.
        Write(writer, "Geometry", Me.Geometry)
        Write(writer, "Frame", Me.Frame)
        Write(writer, "Layer", Me.Layer)
        Write(writer, "Visibility", Me.Visibility)
        Write(writer, "Display", Me.Display)
        Write(writer, "Drafting", Me.Drafting)
        Write(writer, "Render", Me.Render)
        Write(writer, "Url", Me.Url)

        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Mirrors WriteData key for key, reading base data first and stopping if it fails.
        If Not MyBase.ReadData(reader) Then Return False

        Read(reader, "Geometry", Me.Geometry)
        Read(reader, "Frame", Me.Frame)
        Read(reader, "Layer", Me.Layer)
        Read(reader, "Visibility", Me.Visibility)
        Read(reader, "Display", Me.Display)
        Read(reader, "Drafting", Me.Drafting)
        Read(reader, "Render", Me.Render)
        Read(reader, "Url", Me.Url)

        Return True
      End Function
    End Class

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        ' Every object built with the parameterless or Guid constructor starts from this one
        ' shared instance.
        Return _DefaultAttribs
      End Get
    End Property
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' One enabler instance serves every GH_ModelObject through ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Names the wrapped geometry when there is any; for example, geometry whose TypeName is
        ' "Curve" gives "Model Curve".
        If Me.Attribs.Geometry Is Nothing Then Return MyBase.TypeName
        Return $"Model {Me.Attribs.Geometry.TypeName}"
      End Get
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity depends only on the geometry; the other attribute groups are not checked.
        Return Me.Attribs.Geometry IsNot Nothing AndAlso Me.Attribs.Geometry.IsValid
      End Get
    End Property

    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Reports the base reason first, then missing geometry, then the geometry's own reason, so
        ' only the first problem found is returned.
        Dim reason = MyBase.IsValidWhyNot
        If Not String.IsNullOrEmpty(reason) Then
          Return reason
        End If

        Dim geometry = Me.Attribs.Geometry
        If geometry Is Nothing Then
          Return $"{Me.TypeName} has no geometry."
        End If

        Return geometry.IsValidWhyNot
      End Get
    End Property

#End Region

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub

    Public Sub New(rhinoObject As RhinoObject)
      ' Attributes.From returns Nothing for a null or documentless object, and that Nothing is
      ' what reaches the base constructor.
      MyBase.New(GH_ModelObject.Attributes.From(rhinoObject))
    End Sub

#Region "Properties"
    ''' <summary>
    ''' These read-only properties forward to the stored attributes; a change means building new
    ''' Attributes, for example through ToAttributes and the widening operator.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Return Me.Attribs.Geometry
      End Get
    End Property

    Public ReadOnly Property Layer As GH_ModelLayer
      Get
        Return Me.Attribs.Layer
      End Get
    End Property

    Public ReadOnly Property Visibility As GH_ObjectVisibility
      Get
        Return Me.Attribs.Visibility
      End Get
    End Property

    Public ReadOnly Property Display As GH_ObjectDisplay
      Get
        Return Me.Attribs.Display
      End Get
    End Property

    Public ReadOnly Property Drafting As GH_ObjectDrafting
      Get
        Return Me.Attribs.Drafting
      End Get
    End Property

    Public ReadOnly Property Render As GH_ObjectRender
      Get
        Return Me.Attribs.Render
      End Get
    End Property

    ''' <summary>
    ''' The URL associated with this model object.
    ''' </summary>
    Public ReadOnly Property Url As String
      Get
        Return Me.Attribs.Url
      End Get
    End Property

    ''' <summary>
    ''' The Frame that would be used by the base geometry when baking this model object.
    ''' Object frames are used as the Y and Z axes when extruding curves along 3D curves and they are the locations of instance definition geometry.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Frame As Plane?
      Get
        Return Me.Attribs.Frame
      End Get
    End Property

#End Region

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelObject
      ' Converts Nothing to Nothing instead of wrapping empty attributes.
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelObject(attributes)
    End Operator

    Public Shared Widening Operator CType(modelObject As RhinoObject) As GH_ModelObject
      ' Goes through Attributes.From and the operator above, so a null or documentless RhinoObject
      ' converts to Nothing.
      Return CType(GH_ModelObject.Attributes.From(modelObject), GH_ModelObject)
    End Operator

    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' Clears cached geometry data and unloads referenced data before the new content replaces
      ' it.
      Me.ClearCaches()
      If GetType(IGH_GeometricGoo).IsAssignableFrom(source.GetType) Then
        Dim geometricGoo = DirectCast(source, IGH_GeometricGoo)
        ' Referenced geometry adopts its ReferenceID and pulls all attributes from the active
        ' Rhino document. Unreferenced geometry gets fresh attributes holding only the geometry,
        ' which the Geometry setter normalizes.
        If geometricGoo.IsReferencedGeometry Then
          Me.ReferenceID = geometricGoo.ReferenceID
          Return Me.PullContent(Instances.ActiveRhinoDoc)
        Else
          Me.Attribs = New Attributes() With
          {
            .Geometry = geometricGoo
          }
          Return True
        End If
      End If

      ' Sources that are not geometric goo fall through to the base cast.
      Return MyBase.CastFrom(source)
    End Function

    Protected Sub ClearCaches()
      If Me.Attribs.Geometry IsNot Nothing Then
        Me.Attribs.Geometry.ClearCaches()
      End If
      Me.UnloadReferencedData()
    End Sub

#Region "Preview Data"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Objects bound to a page layout viewport are not previewed: they report an empty box here
        ' and draw nothing in the two draw methods below. The same happens when the geometry does
        ' not implement IGH_PreviewData.
        If Me.Visibility Is Nothing OrElse Me.Visibility.Viewport Is Nothing Then
          Dim previewData = TryCast(Me.Attribs.Geometry, IGH_PreviewData)
          If previewData IsNot Nothing Then
            Return previewData.ClippingBox
          End If
        End If
        Return BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.Visibility Is Nothing OrElse Me.Visibility.Viewport Is Nothing Then
        Dim previewData = TryCast(Me.Attribs.Geometry, IGH_PreviewData)
        If previewData IsNot Nothing Then
          previewData.DrawViewportWires(args)
        End If
      End If
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Me.Visibility Is Nothing OrElse Me.Visibility.Viewport Is Nothing Then
        Dim previewData = TryCast(Me.Attribs.Geometry, IGH_PreviewData)
        If previewData IsNot Nothing Then
          previewData.DrawViewportMeshes(args)
        End If
      End If
    End Sub

    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Unlike preview, render geometry is forwarded whatever the visibility viewport is; geometry
      ' that is not render-aware adds nothing.
      Dim renderAwareData = TryCast(Me.Attribs.Geometry, IGH_RenderAwareData)
      If renderAwareData IsNot Nothing Then
        renderAwareData.AppendRenderGeometry(args, material)
      End If
    End Sub
#End Region

#Region "Legacy Bake Support"
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      If Me.Attribs.Geometry Is Nothing Then
        Return False
      End If

      ' Invalid objects are baked only if the user accepts it through CentralSettings; valid ones
      ' skip the prompt.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then
        Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, att)
      ' Push-aware geometry bakes through PushContent, which reports the new id as a string. Other
      ' geometry first gets the attributes written into context.Attributes and then bakes itself
      ' with them.
      If TypeOf Me.Attribs.Geometry Is IGH_PushAwareContentGeometry Then
        Dim externalId As String = Nothing
        If Not Me.PushContent(context, externalId) Then Return False
        ' If the id string does not parse, TryParse leaves obj_guid as Guid.Empty, so the final
        ' check returns False.
        Guid.TryParse(externalId, obj_guid)
      Else
        Dim bakeAwareData = TryCast(Me.Attribs.Geometry, Kernel.IGH_BakeAwareData)
        If bakeAwareData Is Nothing Then Return False
        If Not Me.GetAttributesContent(context) Then Return False
        If Not bakeAwareData.BakeGeometry(context.Target, context.Attributes, obj_guid) Then Return False
      End If

      Return obj_guid <> Guid.Empty
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return GH_ModelObject.SharedContentEnabler
      End Get
    End Property

#End Region

#Region "Push Content Pattern"
    ''' <summary>
    ''' Writes this object's settings into context.Attributes in place. Parts that are Nothing leave
    ''' the existing values alone. It returns False when the layer, a linetype or a page viewport
    ''' cannot be resolved, and values written before that point stay written.
    ''' </summary>
    Private Function GetAttributesContent(context As PushContentContext) As Boolean
      Dim rhinoDoc = context.Target
      Dim rhinoObjectAttributes = context.Attributes

      Dim name = context.Batch(Me.FullName)
      If Me.Id IsNot Nothing Then rhinoObjectAttributes.ObjectId = CType(Me.Id, Guid)
      If name IsNot Nothing Then rhinoObjectAttributes.Name = name

      ' Push notes/tags
      Dim dictionary As ArchivableDictionary = Nothing
      ' An existing extended-attributes dictionary is reused, so entries other than notes and tags
      ' survive. It is removed and set again so the stored copy holds the updated entries. With no
      ' notes, no tags and no existing dictionary, the key stays absent.
      rhinoObjectAttributes.UserDictionary.TryGetDictionary("extended-attributes", dictionary)
      If Me.Notes IsNot Nothing Then
        dictionary = If(dictionary, New ArchivableDictionary())
        dictionary.Set("notes", Me.Notes)
      End If
      If Me.Tags IsNot Nothing Then
        dictionary = If(dictionary, New ArchivableDictionary())
        dictionary.Set("tags", Me.Tags)
      End If

      rhinoObjectAttributes.UserDictionary.Remove("extended-attributes")
      If dictionary IsNot Nothing Then
        rhinoObjectAttributes.UserDictionary.Set("extended-attributes", dictionary)
      End If

      If Me.Url IsNot Nothing Then rhinoObjectAttributes.Url = Me.Url

      ' A layer that cannot be pushed gives a null index, which becomes Integer.MinValue and makes
      ' the method return False. For example, if PushReference returns Nothing, then LayerIndex =
      ' Integer.MinValue and the method returns False.
      Dim layerIndex = CType(GH_ModelLayer.PushReference(context, Me.Layer), ModelComponent)?.Index
      rhinoObjectAttributes.LayerIndex = If(layerIndex, Integer.MinValue)
      If rhinoObjectAttributes.LayerIndex = Integer.MinValue Then Return False


      If Me.Display IsNot Nothing Then
        If Me.Display.Mode IsNot Nothing Then
          ' An override is set only when the source is the object itself; any other source removes
          ' it. If the mode cannot be pushed, the existing override is left as it was.
          If Me.Display.Mode.Source = ObjectDisplayModeSource.DisplayModeObject Then
            Dim displayMode = GH_ModelDisplayMode.PushReference(context, Me.Display.Mode.Value)
            If displayMode IsNot Nothing Then
              rhinoObjectAttributes.SetDisplayModeOverride(displayMode)
            End If
          Else
            rhinoObjectAttributes.RemoveDisplayModeOverride()
          End If
        End If

        If Me.Display.Color IsNot Nothing Then
          rhinoObjectAttributes.ColorSource = Me.Display.Color.Source
          rhinoObjectAttributes.ObjectColor = Me.Display.Color.Value
        End If

        If Me.Display.IsocurveDensity IsNot Nothing Then
          rhinoObjectAttributes.WireDensity = Me.Display.IsocurveDensity.Value
        End If
      End If


      If Me.Drafting IsNot Nothing Then
        If Me.Drafting.Color IsNot Nothing Then
          rhinoObjectAttributes.PlotColorSource = Me.Drafting.Color.Source
          rhinoObjectAttributes.PlotColor = Me.Drafting.Color.Value
        End If

        If Me.Drafting.Linetype IsNot Nothing Then
          rhinoObjectAttributes.LinetypeSource = Me.Drafting.Linetype.Source
          ' The linetype index is pushed only for object-sourced linetypes; for other sources the
          ' index is left unchanged.
          If rhinoObjectAttributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject Then
            Dim linetypeIndex = CType(GH_ModelLinetype.PushReference(context, Me.Drafting.Linetype.Value), ModelComponent)?.Index
            rhinoObjectAttributes.LinetypeIndex = If(linetypeIndex, Integer.MinValue)
            If rhinoObjectAttributes.LinetypeIndex = Integer.MinValue Then Return False
          End If
        End If

        If Me.Drafting.LineScale IsNot Nothing Then
          rhinoObjectAttributes.LinetypePatternScale = Me.Drafting.LineScale.Value
        End If

        If Me.Drafting.LineWeight IsNot Nothing Then
          rhinoObjectAttributes.PlotWeightSource = Me.Drafting.LineWeight.Source
          rhinoObjectAttributes.PlotWeight = Me.Drafting.LineWeight.Value
        End If

        If Me.Drafting.Order IsNot Nothing Then
          rhinoObjectAttributes.DisplayOrder = Me.Drafting.Order.Value
        End If
      End If


      If Me.Render IsNot Nothing Then
        If Me.Render.CastsShadows IsNot Nothing Then
          rhinoObjectAttributes.CastsShadows = Me.Render.CastsShadows.Value
        End If

        If Me.Render.ReceivesShadows IsNot Nothing Then
          rhinoObjectAttributes.ReceivesShadows = Me.Render.ReceivesShadows.Value
        End If

        If Me.Render.MeshingParameters IsNot Nothing Then
          rhinoObjectAttributes.CustomMeshingParameters = Me.Render.MeshingParameters.Value
        End If

        If Me.Render.Material IsNot Nothing Then
          rhinoObjectAttributes.MaterialSource = Me.Render.Material.Source
          ' A Nothing material clears the index to -1. Otherwise the material already at the
          ' attributes' index is reused, or a new table entry is added when the index is negative.
          ' The material is written into that entry, and the table is modified only when
          ' PushReference returns True.
          If rhinoObjectAttributes.MaterialSource = ObjectMaterialSource.MaterialFromObject Then

            If Me.Render.Material.Value Is Nothing Then
              rhinoObjectAttributes.MaterialIndex = -1
            Else
              If rhinoObjectAttributes.MaterialIndex < 0 Then
                rhinoObjectAttributes.MaterialIndex = context.Target.Materials.Add()
              End If
              Dim rhinoMaterial = context.Target.Materials(rhinoObjectAttributes.MaterialIndex)
              If Me.Render.Material.Value.PushReference(context, rhinoMaterial) Then
                context.Target.Materials.Modify(rhinoMaterial, rhinoObjectAttributes.MaterialIndex, True)
              End If
            End If

          End If
        End If
      End If

      If Me.Visibility IsNot Nothing Then
        ' When either flag is given, the mode is reset to Normal first; Hidden is applied after
        ' Locked, so it wins. Locked = True with Hidden = True gives Hidden, and Locked = False
        ' alone gives Normal, even for an object that was hidden before.
        If Me.Visibility.Locked IsNot Nothing OrElse Me.Visibility.Hidden IsNot Nothing Then
          rhinoObjectAttributes.Mode = ObjectMode.Normal
          If Me.Visibility.Locked IsNot Nothing Then
            If CBool(Me.Visibility.Locked) Then rhinoObjectAttributes.Mode = ObjectMode.Locked
          End If
          If Me.Visibility.Hidden IsNot Nothing Then
            If CBool(Me.Visibility.Hidden) Then rhinoObjectAttributes.Mode = ObjectMode.Hidden
          End If
        End If

        If Me.Visibility.Viewport IsNot Nothing Then
          ' Matches the first page view whose main viewport name equals the stored name; no match
          ' aborts the push.
          Dim view = rhinoDoc.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = Me.Visibility.Viewport.ViewportName)
          If view Is Nothing Then Return False
          rhinoObjectAttributes.ViewportId = view.MainViewport.Id
          rhinoObjectAttributes.Space = ActiveSpace.PageSpace
        End If
      End If

      If Me.UserText IsNot Nothing Then
        ' Given user text replaces all existing user strings. Nothing leaves the existing ones
        ' untouched.
        rhinoObjectAttributes.DeleteAllUserStrings()
        For Each userStringKvp In Me.UserText
          rhinoObjectAttributes.SetUserString(userStringKvp.Key, userStringKvp.Value)
        Next
      End If

      Return True
    End Function

    ''' <summary>
    ''' Push-aware geometry gets the attributes first, and its own geometry content only if that
    ''' succeeds. Other geometry is converted and shallow-duplicated, or taken from its script
    ''' variable, before the attributes are written. Either way, both steps must succeed.
    ''' </summary>
    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      Dim pushGeometry = TryCast(Me.Attribs.Geometry, IGH_PushAwareContentGeometry)
      If pushGeometry IsNot Nothing Then
        Return Me.GetAttributesContent(context) AndAlso pushGeometry.GetGeometryContent(context, geometry)
      End If

      geometry = If(GH_Convert.ToGeometryBase(Me.Attribs.Geometry)?.DuplicateShallow(),
                    TryCast(Me.Attribs.Geometry?.ScriptVariable(), GeometryBase))
      Return geometry IsNot Nothing AndAlso Me.GetAttributesContent(context)
    End Function
#End Region

#Region "Content Enabler"
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelObject)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Resolves the id from the content's Id or else the context's ObjectId. Then it adds a new
      ''' object, modifies or replaces the found one, or deletes and re-adds it. The string id goes
      ''' to externalId. If an object is found but Modify is not permitted, nothing changes and the
      ''' existing id is returned.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelObject, context As PushContentContext, ByRef externalId As String) As Boolean
        externalId = Nothing
        Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim rhinoObject As RhinoObject = Nothing
        Dim id As Guid = If(modelContent.Id, context.Attributes.ObjectId)

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          rhinoObject = context.Target.Objects.FindId(id)
          If rhinoObject IsNot Nothing Then
            ' Duplicating the found object's attributes means GetAttributesContent layers this
            ' object's settings over the document's current values, so unspecified settings keep
            ' their document values.
            context = context.Content(context.Target, rhinoObject.Attributes.Duplicate())
          End If
        End If

        Dim geometry As GeometryBase = Nothing
        If Not modelContent.GetGeometryContent(context, geometry) Then Return False

        Using geometry
          ' Invalid geometry deletes any found object and fails the push; the Using block disposes
          ' the geometry on every exit.
          If Not geometry.IsValid Then
            If rhinoObject IsNot Nothing Then
              context.Target.Objects.Delete(id, True)
            End If
            Return False
          End If

          If rhinoObject Is Nothing Then
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
            ' The tracking key is written into the attributes before Add, so the new object
            ' carries it from the start.
            TrackContent(context.Attributes, context.TrackingId)
            id = context.Target.Objects.Add(geometry, context.Attributes)
          ElseIf modify Then
            If rhinoObject.Geometry.ObjectType = geometry.ObjectType Then
              Dim isInstanceDefinitionObject = rhinoObject.Attributes.Mode = ObjectMode.InstanceDefinitionObject
              ' Instance definition objects must stay in model space with no viewport. Their mode
              ' is forced back because GetAttributesContent may have set Normal, Locked or Hidden.
              If isInstanceDefinitionObject Then
                If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return False
                If context.Attributes.ViewportId <> Guid.Empty Then Return False
                context.Attributes.Mode = ObjectMode.InstanceDefinitionObject
              End If

              ' Attributes are written only when they differ from the document's, so an unchanged
              ' object skips ModifyAttributes.
              If Not ObjectAttributesEquals(rhinoObject.Attributes, context.Attributes) AndAlso
                 Not context.Target.Objects.ModifyAttributes(id, context.Attributes, True) Then Return False

              ' Geometry is replaced only when it neither came from this same object (ReferenceID
              ' equals the content Id) nor equals the document geometry. Instance definition
              ' geometry cannot be replaced this way, so that case fails.
              If Not (Object.Equals(modelContent.Geometry.ReferenceID, modelContent.Id) OrElse
                      GeometryBase.GeometryEquals(rhinoObject.Geometry, geometry)) Then
                If isInstanceDefinitionObject Then Return False
                If Not context.Target.Objects.Replace(id, geometry, True) Then Return False
              End If
            Else
              ' A change of object type forces delete and re-add under the same id. No tracking
              ' key is written here; the attributes duplicated from the deleted object keep
              ' whatever they carried.
              If Not context.Target.Objects.Delete(rhinoObject) Then Return False
              context.Attributes.ObjectId = id
              id = context.Target.Objects.Add(geometry, context.Attributes)
            End If
          End If
        End Using

        ' Add returns Guid.Empty on failure, which is reported as a failed push.
        If id = Guid.Empty Then Return False

        externalId = id.ToString()
        Return True
      End Function

      ''' <summary>
      ''' Compares the fields GetAttributesContent can write. ObjectId, the object frame and user
      ''' dictionary entries other than notes and tags are not compared. Visual Basic string
      ''' comparison treats Nothing and "" as equal, so Name Nothing matches Name "".
      ''' </summary>
      Public Shared Function ObjectAttributesEquals(left As ObjectAttributes, right As ObjectAttributes) As Boolean
        If left.Name <> right.Name Then Return False
        If left.Url <> right.Url Then Return False
        If left.LayerIndex <> right.LayerIndex Then Return False
        If left.Mode <> right.Mode Then Return False
        If left.Space <> right.Space Then Return False
        If left.ViewportId <> right.ViewportId Then Return False
        If left.GetDisplayModeOverride(Guid.Empty) <> right.GetDisplayModeOverride(Guid.Empty) Then Return False
        If left.ColorSource <> right.ColorSource Then Return False
        If left.ObjectColor <> right.ObjectColor Then Return False
        If left.WireDensity <> right.WireDensity Then Return False
        If left.PlotColorSource <> right.PlotColorSource Then Return False
        If left.PlotColor <> right.PlotColor Then Return False
        If left.LinetypeSource <> right.LinetypeSource Then Return False
        If left.LinetypeIndex <> right.LinetypeIndex Then Return False
        If left.LinetypePatternScale <> right.LinetypePatternScale Then Return False
        If left.PlotWeightSource <> right.PlotWeightSource Then Return False
        If left.PlotWeight <> right.PlotWeight Then Return False
        If left.DisplayOrder <> right.DisplayOrder Then Return False
        If left.CastsShadows <> right.CastsShadows Then Return False
        If left.ReceivesShadows <> right.ReceivesShadows Then Return False
        If left.MaterialSource <> right.MaterialSource Then Return False
        If left.MaterialIndex <> right.MaterialIndex Then Return False

        ' Two Nothing meshing parameters match through ReferenceEquals, while exactly one Nothing
        ' is a difference.
        If Not ReferenceEquals(left.CustomMeshingParameters, right.CustomMeshingParameters) Then
          If left.CustomMeshingParameters Is Nothing Then Return False
          If right.CustomMeshingParameters Is Nothing Then Return False
          If Not left.CustomMeshingParameters.Equals(right.CustomMeshingParameters) Then Return False
        End If

        Dim leftCount = left.UserStringCount
        Dim rightCount = right.UserStringCount
        If leftCount <> rightCount Then Return False

        Dim leftStrings = left.GetUserStrings()
        Dim rightStrings = right.GetUserStrings()
        ' User strings are compared by position after the counts match, so the same pairs in a
        ' different order count as different.
        For index = 0 To leftCount - 1
          If leftStrings.GetKey(index) <> rightStrings.GetKey(index) Then Return False
          If leftStrings.Get(index) <> rightStrings.Get(index) Then Return False
        Next

        Dim leftDictionary As ArchivableDictionary = Nothing
        left.UserDictionary.TryGetDictionary("extended-attributes", leftDictionary)
        Dim rightDictionary As ArchivableDictionary = Nothing
        right.UserDictionary.TryGetDictionary("extended-attributes", rightDictionary)

        ' A missing dictionary or key reads as Nothing, so an object with no notes matches one
        ' whose dictionary lacks the notes entry.
        Dim leftNotes = If(If(leftDictionary?.ContainsKey("notes"), False), TryCast(leftDictionary("notes"), String), Nothing)
        Dim rightNotes = If(If(rightDictionary?.ContainsKey("notes"), False), TryCast(rightDictionary("notes"), String), Nothing)
        If leftNotes <> rightNotes Then Return False

        Dim leftTags = If(If(leftDictionary?.ContainsKey("tags"), False), TryCast(leftDictionary("tags"), String), Nothing)
        Dim rightTags = If(If(rightDictionary?.ContainsKey("tags"), False), TryCast(rightDictionary("tags"), String), Nothing)
        If leftTags <> rightTags Then Return False

        Return True
      End Function

      Protected Overrides Function IsContentTracked(content As ModelComponent) As Boolean
        ' Any tracking key at all counts as tracked; the overload below also requires the key to
        ' match.
        Return DirectCast(content, RhinoObject).Attributes.UserDictionary.ContainsKey(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function

      Protected Overrides Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Dim trackingKey As String = Nothing
        Return DirectCast(content, RhinoObject).Attributes.UserDictionary.TryGetString(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, trackingKey) AndAlso
               trackingKey = key
      End Function

      Protected Overrides Sub TrackContent(content As ModelComponent, key As String)
        TrackContent(DirectCast(content, RhinoObject).Attributes, key)
      End Sub

      Protected Overloads Sub TrackContent(attributes As ObjectAttributes, key As String)
        ' A Nothing key removes the tracking entry instead of storing Nothing, so added content
        ' can be pushed untracked.
        If key IsNot Nothing Then
          attributes.UserDictionary.Set(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          Return
        End If

        attributes.UserDictionary.Remove(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Sub
    End Class
#End Region
  End Class
End Namespace
#End If
