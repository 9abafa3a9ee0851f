' Wraps a Rhino layer as Grasshopper model content whose settings sit in nullable fields of the
' nested Attributes class, where Nothing means the value was not given. Layers come from a
' document index, a Rhino Layer, an attributes object or a path string, and a set of shared preset
' layers is built once each and cached in Static locals. Baking and reference collection do
' nothing, while pushing to a document goes through the nested ModelContentEnabler and
' PushReference, with the pushed layer's name as external id. Of all the settings, only Hidden and
' Locked are written to and read from the archive by this class.
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Equivalence

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Rhino model layer.
  ''' </summary>
  <Kernel.Types.TypeName("Model Layer")>
  <Kernel.Types.TypeDescription("Rhino model layer")>
  Partial Public NotInheritable Class ModelLayer
    Inherits ModelComponentContent
    Implements Kernel.IGH_BakeAwareData

#Region "model data"
    ''' <summary>
    ''' Returns the stored attributes typed as this class's Attributes via Attribs.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return CType(Me.Attribs, Attributes)
    End Function

    ''' <summary>
    ''' CType on the base _attributes field throws InvalidCastException if it holds a different
    ''' Attributes type.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(Me._attributes, Attributes)
      End Get
      Set(ByVal value As Attributes)
        Me._attributes = value
      End Set
    End Property

    ''' <summary>
    ''' The shared default attributes are made on the first read and returned for every ModelLayer
    ''' afterward.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        If ModelLayer._defaultAttributes Is Nothing Then
          ModelLayer._defaultAttributes = New Attributes
        End If
        Return ModelLayer._defaultAttributes
      End Get
    End Property
    Private Shared _defaultAttributes As Attributes

    ''' <summary>
    ''' This and the read-only properties below pass one Attributes field through unchanged, so
    ''' Nothing still means the value was not given.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Me.Attribs.Hidden
      End Get
    End Property
    Public ReadOnly Property HiddenOnModel As Boolean?
      Get
        Return Me.Attribs.HiddenOnModel
      End Get
    End Property
    Public ReadOnly Property HiddenOnNewDetail As Boolean?
      Get
        Return Me.Attribs.HiddenOnNewDetail
      End Get
    End Property

    Public ReadOnly Property Locked As Boolean?
      Get
        Return Me.Attribs.Locked
      End Get
    End Property

    Public ReadOnly Property DisplayColor As ModelColor?
      Get
        Return Me.Attribs.DisplayColor
      End Get
    End Property
    Public ReadOnly Property DraftingColor As ModelColor?
      Get
        Return Me.Attribs.DraftingColor
      End Get
    End Property
    Public ReadOnly Property Linetype As Drafting.ModelLinetype
      Get
        Return Me.Attribs.Linetype
      End Get
    End Property

    Public ReadOnly Property LineWeight As Double?
      Get
        Return Me.Attribs.LineWeight
      End Get
    End Property

    Public ReadOnly Property SectionStyle As Drafting.ModelSectionStyle
      Get
        Return Me.Attribs.SectionStyle
      End Get
    End Property

    Public ReadOnly Property Material As Render.ModelRenderMaterial
      Get
        Return Me.Attribs.Material
      End Get
    End Property

    ''' <summary>
    ''' Hidden-on-model negates ModelIsVisible, while IsLayerHidden below negates IsVisible.
    ''' </summary>
    Friend Shared Function IsLayerHiddenOnModel(ByVal layer As Rhino.DocObjects.Layer) As Boolean
      'update this logic if more Rhino special viewports show up
      Return Not layer.ModelIsVisible
    End Function
    Friend Shared Function IsLayerHidden(ByVal layer As Rhino.DocObjects.Layer) As Boolean
      Return Not layer.IsVisible
    End Function
    Friend Shared Function IsLayerLocked(ByVal layer As Rhino.DocObjects.Layer) As Boolean
      Return layer.IsLocked
    End Function

    ''' <summary>
    ''' FindIndex looks the layer up by index; tracking is enabled on it before the wrapper is
    ''' built, and the document is passed on so the linetype and material indices can be resolved.
    ''' </summary>
    Friend Shared Function FromIndex(ByVal document As Rhino.RhinoDoc, ByVal index As Integer) As ModelLayer
      Dim layer = document.Layers.FindIndex(index)
      ModelContent.EnableContentTracking(layer, document)
      Return New ModelLayer(Attributes.From(layer, document))
    End Function

    Friend Shared ReadOnly Property Grasshopper As ModelLayer
      Get
        ' The Static local keeps one instance across calls, so every read after the first returns
        ' the same object; only its linetype is set.
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          layerAttributes.Linetype = Drafting.ModelLinetype.Grasshopper
          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Block As ModelLayer
      Get
        ' The block preset is hidden, hidden in new details and locked, uses by-layer material,
        ' linetype and section style, and has line weight 0.0.
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          layerAttributes.Hidden = True
          layerAttributes.HiddenOnNewDetail = True
          layerAttributes.Locked = True

          layerAttributes.Material = Render.ModelRenderMaterialSettings.ByLayer
          layerAttributes.Linetype = Drafting.ModelLinetype.ByLayer
          layerAttributes.SectionStyle = Drafting.ModelSectionStyle.ByLayer
          layerAttributes.LineWeight = 0.0

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Annotation As ModelLayer
      Get
        ' Annotation and the other presets below that set no fields still keep separate Static
        ' caches, so each one is its own distinct instance.
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Hatch As ModelLayer
      Get
        ' The hatch preset is hidden and locked; every other field stays Nothing.
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          layerAttributes.Hidden = True
          layerAttributes.Locked = True

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Plane As ModelLayer
      Get
        ' The plane preset sets only Hidden.
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          layerAttributes.Hidden = True

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property ClippingPlane As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Point As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property
    Friend Shared ReadOnly Property Curve As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Mesh As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property SubD As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Brep As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property
    Friend Shared ReadOnly Property Surface As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Extrusion As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    Friend Shared ReadOnly Property Light As ModelLayer
      Get
        Static result As ModelLayer
        If result Is Nothing Then
          Dim layerAttributes As New Attributes

          result = New ModelLayer(layerAttributes)
        End If

        Return result
      End Get
    End Property

    ''' <summary>
    ''' Unlike the presets, Unset builds a new empty layer on every read.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelLayer
      Get
        Return New ModelLayer(New Attributes)
      End Get
    End Property

    Public Shared Widening Operator CType(ByVal modelAttributes As Attributes) As ModelLayer
      If modelAttributes Is Nothing Then
        Return Nothing
      End If
      Return New ModelLayer(modelAttributes)
    End Operator
    ''' <summary>
    ''' A blank path gives Unset, while a non-blank path rejected by the Attributes conversion gives
    ''' Nothing through the Nothing check in the operator above.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal path As String) As ModelLayer
      If String.IsNullOrWhiteSpace(path) Then
        Return ModelLayer.Unset
      End If
      Return CType(CType(path, Attributes), ModelLayer)
    End Operator
    ''' <summary>
    ''' No document reaches Attributes.From here, so linetype and material are looked up with a
    ''' Nothing document.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal layer As Rhino.DocObjects.Layer) As ModelLayer
      If layer Is Nothing Then
        Return Nothing
      End If
      Return New ModelLayer(Attributes.From(layer))
    End Operator

    ''' <summary>
    ''' Tries a ModelLayer, then a Rhino Layer, then a path string; any other input, including
    ''' Nothing, gives Nothing.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelLayer
      Dim modelLayer = TryCast(source, ModelLayer)
      If modelLayer IsNot Nothing Then
        Return modelLayer
      End If

      Dim rhinoLayer = TryCast(source, Rhino.DocObjects.Layer)
      If rhinoLayer IsNot Nothing Then
        Return CType(rhinoLayer, ModelLayer)
      End If

      Dim path = TryCast(source, String)
      If path IsNot Nothing Then
        Return CType(path, ModelLayer)
      End If

      Return Nothing
    End Function

#End Region

#Region "baking"
    ''' <summary>
    ''' Baking creates nothing: obj_guid stays Guid.Empty and the result is False.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Return False
    End Function
#End Region

#Region "model tracking"
    ''' <summary>
    ''' A layer reports no referenced content.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      Return
    End Sub

    ''' <summary>
    ''' Converts the text through the String operator, so a blank string is pushed as Unset and is
    ''' subject to the validity rule of the overload below, with unset left False.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As String) As Rhino.DocObjects.Layer
      Return ModelLayer.PushReference(context, CType(value, ModelLayer))
    End Function

    ''' <summary>
    ''' Nothing is rejected, and so is an invalid layer unless unset is True; an invalid layer with
    ''' unset True still goes on to PushContent. The reference is returned only when PushContent
    ''' succeeds and the context reports the content id as pushed.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As ModelLayer, Optional ByVal unset As Boolean = False) As Rhino.DocObjects.Layer
      If value Is Nothing OrElse Not (value.IsValid OrElse unset) Then
        Return Nothing
      End If

      Dim reference As Rhino.DocObjects.Layer = Nothing
      If value.PushContent(context) _
         AndAlso context.IsPushed(value.ContentId, reference) Then
        Return reference
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' A new enabler is created on each read.
        Return New ModelContentEnabler
      End Get
    End Property
#End Region

#Region "Attributes"
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Builds a summary after the name: " Hidden(...)" only when Hidden is True, holding "Model"
      ''' and "Detail" for the sub-flags that are True, then " Lock", " Col(...)", " Line[name]" and
      ''' " Line(weight)" for the fields that are set. Hidden and HiddenOnModel True, Locked True
      ''' and weight 2 give " Hidden(Model) Lock Line(2)".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim separator = " "
        Dim builder As New Text.StringBuilder

        ModelComponentName.StringAppendName(Me.Name, builder)

        If Me.Hidden.GetValueOrDefault() Then
          builder.Append(separator).Append("Hidden")
          builder.Append("("c).Append(If(Me.HiddenOnModel.GetValueOrDefault(), "Model", "")).Append(If(Me.HiddenOnNewDetail.GetValueOrDefault(), "Detail", "")).Append(")")
        End If
        If Me.Locked.GetValueOrDefault() Then
          builder.Append(separator).Append("Lock")
        End If
        ' DisplayColor is nullable, so Col is written only when a color was given; DraftingColor
        ' never appears in the summary.
        If Me.DisplayColor IsNot Nothing Then
          builder.Append(separator).Append("Col(").Append(Me.DisplayColor.Value.ToString()).Append(")")
        End If
        ' Convert.ToString turns a Nothing name into an empty string, so an unnamed linetype is
        ' skipped instead of printing "Line[]".
        If Me.Linetype IsNot Nothing AndAlso Not String.IsNullOrEmpty(Convert.ToString(Me.Linetype.Name)) Then
          builder.Append(separator).Append("Line[").Append(Me.Linetype.Name).Append("]")
        End If
        If Me.LineWeight IsNot Nothing Then
          builder.Append(separator).Append("Line(").Append(Me.LineWeight.ToString()).Append(")")
        End If

        Dim result = builder.ToString()
        Return result
      End Function

      Public Property Hidden As Boolean?
      Public Property HiddenOnModel As Boolean?
      Public Property HiddenOnNewDetail As Boolean?

      Public Property Locked As Boolean?

      Public Property DisplayColor As ModelColor?
      Public Property DraftingColor As ModelColor?
      Public Property Linetype As Drafting.ModelLinetype
      Public Property LineWeight As Double?

      Public Property SectionStyle As Drafting.ModelSectionStyle
      Public Property Material As Render.ModelRenderMaterial

#Region "object"
      Protected Overrides Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
        ' Hash and Equals below cover the same ten fields on top of the base, so equal attributes
        ' give equal hashes.
        Return ModelObjectReference.CombineHash(MyBase.GetHashCode(comparer),
          Me.Hidden,
          Me.HiddenOnModel,
          Me.HiddenOnNewDetail,
          Me.Locked,
          Me.DisplayColor,
          Me.DraftingColor,
          Me.Linetype,
          Me.LineWeight,
          Me.SectionStyle,
          Me.Material
        )
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' When other is not a ModelLayer.Attributes, each TryCast gives Nothing and each field is
        ' compared with Nothing.
        Return MyBase.Equals(other, comparer) _
          AndAlso comparer.Equals(Me.Hidden, TryCast(other, ModelLayer.Attributes)?.Hidden) _
          AndAlso comparer.Equals(Me.HiddenOnModel, TryCast(other, ModelLayer.Attributes)?.HiddenOnModel) _
          AndAlso comparer.Equals(Me.HiddenOnNewDetail, TryCast(other, ModelLayer.Attributes)?.HiddenOnNewDetail) _
          AndAlso comparer.Equals(Me.Locked, TryCast(other, ModelLayer.Attributes)?.Locked) _
          AndAlso comparer.Equals(Me.DisplayColor, TryCast(other, ModelLayer.Attributes)?.DisplayColor) _
          AndAlso comparer.Equals(Me.DraftingColor, TryCast(other, ModelLayer.Attributes)?.DraftingColor) _
          AndAlso comparer.Equals(Me.Linetype, TryCast(other, ModelLayer.Attributes)?.Linetype) _
          AndAlso comparer.Equals(Me.LineWeight, TryCast(other, ModelLayer.Attributes)?.LineWeight) _
          AndAlso comparer.Equals(Me.SectionStyle, TryCast(other, ModelLayer.Attributes)?.SectionStyle) _
          AndAlso comparer.Equals(Me.Material, TryCast(other, ModelLayer.Attributes)?.Material)
      End Function

      ''' <summary>
      ''' IEquatable equality delegates to the equivalence test with EquivalenceComparer.Default.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparer.Default)
      End Function

      Friend Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        ' Checks the name first, then the visibility, lock, color, linetype, weight, section style
        ' and material fields, stopping at the first field that differs.
        Return Me.NameEquiv(other, comparer) _
          AndAlso Me.HiddenEquiv(other, comparer) _
          AndAlso Me.HiddenOnModelEquiv(other, comparer) _
          AndAlso Me.HiddenOnNewDetailEquiv(other, comparer) _
          AndAlso Me.LockedEquiv(other, comparer) _
          AndAlso Me.DisplayColorEquiv(other, comparer) _
          AndAlso Me.DraftingColorEquiv(other, comparer) _
          AndAlso Me.LinetypeEquiv(other, comparer) _
          AndAlso Me.LineWeightEquiv(other, comparer) _
          AndAlso Me.SectionStyleEquiv(other, comparer) _
          AndAlso Me.MaterialEquiv(other, comparer)
      End Function
      Private Function NameEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Name, other.Name)
      End Function
      Private Function HiddenEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Hidden, other.Hidden)
      End Function
      Private Function HiddenOnModelEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.HiddenOnModel, other.HiddenOnModel)
      End Function
      Private Function HiddenOnNewDetailEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.HiddenOnNewDetail, other.HiddenOnNewDetail)
      End Function
      Private Function LockedEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Locked, other.Locked)
      End Function
      Private Function DisplayColorEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.DisplayColor, other.DisplayColor)
      End Function
      Private Function DraftingColorEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.DraftingColor, other.DraftingColor)
      End Function
      Private Function LinetypeEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Linetype, other.Linetype)
      End Function
      Private Function LineWeightEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.LineWeight, other.LineWeight)
      End Function
      Private Function SectionStyleEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.SectionStyle, other.SectionStyle)
      End Function
      Private Function MaterialEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Material, other.Material)
      End Function
#End Region

      Public Overrides Function ToModelData() As ModelData
        Return New ModelLayer(Me)
      End Function

      ''' <summary>
      ''' Blank text gives Nothing; an exception thrown while setting the path or kind is caught and
      ''' also gives Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal path As String) As Attributes
        If String.IsNullOrWhiteSpace(path) Then
          Return Nothing
        End If
        Try
          Dim result As New Attributes()
          result.SetPath(path)
          result.SetKind(ModelComponentKind.Layer)
          Return result
        Catch
          Return Nothing
        End Try
      End Operator

      ''' <summary>
      ''' Copies the Rhino layer's state: visibility and lock through the shared helpers,
      ''' HiddenOnNewDetail as the negation of PersistentVisibility, colors from Color and
      ''' PlotColor, line weight from PlotWeight. Linetype and material are resolved from their
      ''' indices against document, which may be Nothing; SectionStyle is left unset.
      ''' </summary>
      Friend Shared Function From(layer As Rhino.DocObjects.Layer, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        Dim result As New Attributes()
        result.SetKind(ModelComponentKind.Layer)

        result.Name = layer.Name

        result.Hidden = ModelLayer.IsLayerHidden(layer)
        result.HiddenOnModel = ModelLayer.IsLayerHiddenOnModel(layer)
        result.HiddenOnNewDetail = Not layer.PersistentVisibility

        result.Locked = ModelLayer.IsLayerLocked(layer)

        result.DisplayColor = layer.Color
        result.DraftingColor = layer.PlotColor

        result.Linetype = Drafting.ModelLinetype.Get(document, layer.LinetypeIndex)
        result.LineWeight = layer.PlotWeight

        result.Material = Render.ModelRenderMaterialSettings.Get(document, layer.RenderMaterialIndex)

        Return result
      End Function

      ''' <summary>
      ''' After the base data, only Hidden and Locked are written, each only when it has a value;
      ''' the other layer fields are not stored by this method.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IWriter) As Boolean

        If Not MyBase.WriteData(writer) Then
          Return False
        End If

        If Me.Hidden IsNot Nothing Then
          writer.SetBoolean("Hidden", CBool(Me.Hidden))
        End If
        If Me.Locked IsNot Nothing Then
          writer.SetBoolean("Locked", CBool(Me.Locked))
        End If

        Return True

      End Function

      ''' <summary>
      ''' Each key is applied only if the archive holds it, so a missing key leaves the property as
      ''' it was. An archive written with Hidden True and Locked Nothing holds only "Hidden", and
      ''' reading it sets Hidden True and leaves Locked untouched.
      ''' </summary>
      Protected Overrides Function ReadData(ByVal reader As GH_IReader) As Boolean

        If Not MyBase.ReadData(reader) Then
          Return False
        End If

        Dim _Hidden As Boolean
        If reader.TryGetBoolean("Hidden", _Hidden) Then
          Me.Hidden = _Hidden
        End If
        Dim _Locked As Boolean
        If reader.TryGetBoolean("Locked", _Locked) Then
          Me.Locked = _Locked
        End If

        Return True

      End Function

#Region "ModelContent"
      ''' <summary>
      ''' The instance itself serves as its frozen form.
      ''' </summary>
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Return Me
      End Function
#End Region

    End Class
#End Region

#Region "ModelContentTracker"
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelLayer, Rhino.DocObjects.Layer)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Layer
        End Get
      End Property

      ''' <summary>
      ''' The pushed Rhino layer's name is the external id; a failed push or a blank name returns
      ''' False.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelLayer, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean

        externalId = ModelLayer.PushReference(context, modelContent)?.Name
        Return Not String.IsNullOrWhiteSpace(externalId)

      End Function

    End Class
#End Region

#Region "ModelEditor"
    ''' <summary>
    ''' Adds nothing to the base rendering and returns its result as it is.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As System.Drawing.Graphics, area As System.Drawing.RectangleF, alpha As Integer) As Boolean
      Dim baseResult = MyBase.RenderItem(graphics, area, alpha)
      Return baseResult
    End Function
#End Region

  End Class
End Namespace
