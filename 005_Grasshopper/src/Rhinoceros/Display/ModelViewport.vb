' Wraps a viewport description, held in a nested Attributes object, as Grasshopper data that can
' be cast from Rhino views and viewports, baked into a document, referenced and previewed as an
' image. Conversions from a RhinoViewport or from attribute objects are dispatched by viewport
' type to the standard, page or detail viewport classes, which build the concrete instance through
' Attributes.ToModelData. One shared ModelContentEnabler tracks baked views by writing a string
' under TrackInfo.Key into the main viewport's user strings, and audits or purges it later.
' RenderItem caches a preview bitmap in the attributes and recaptures it through ToBitmap only
' when the requested pixel size changes.
Imports System.Collections.Generic
Imports System.Drawing

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence


Namespace Grasshopper.Rhinoceros.Display
  <Grasshopper.Kernel.Types.TypeName("Viewport")>
  <Grasshopper.Kernel.Types.TypeDescription("Viewport")>
  Public Class ModelViewport
    Inherits ModelContent
    Implements Grasshopper.Kernel.IGH_BakeAwareData
    Implements IGH_UserTextHolder

    ' EVERYTHING REQUIRED TO IMPLEMENT REFERENCE & CONTENT
    Public Shadows Function ToAttributes() As Attributes
      ' Callers get Attribs.Clone rather than the stored instance; SetUserText depends on this
      ' when it edits the returned object.
      Return DirectCast(Attribs.Clone, Attributes)
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public Overridable ReadOnly Property ViewportType As ViewportType
      Get
        Return Rhino.Display.ViewportType.StandardModelingViewport
      End Get
    End Property
    Public Overridable ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    <System.ComponentModel.Browsable(False)> Public ReadOnly Property View As ModelView
      Get
        ' A View that is not set yields Nothing through the null-conditional; otherwise the caller
        ' gets the result of DuplicateGeometry, not the stored object.
        Return DirectCast(DirectCast(Attribs.View, Kernel.Types.IGH_GeometricGoo)?.DuplicateGeometry, ModelView)
      End Get
    End Property
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property ConstructionPlane As ModelConstructionPlane
      Get
        Return DirectCast(DirectCast(Attribs.ConstructionPlane, Kernel.Types.IGH_GeometricGoo)?.DuplicateGeometry, ModelConstructionPlane)
      End Get
    End Property
    Public ReadOnly Property DisplayMode As ModelDisplayMode
      Get
        Return Attribs.DisplayMode
      End Get
    End Property

    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property
    Private Function SetUserText(newUserText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      ' Unchanged user text returns this same instance, so no new model data is built.
      If newUserText = Me.UserText Then Return Me
      Dim attrs As Attributes = Me.ToAttributes
      attrs.UserText = newUserText
      ' The concrete type comes from ToModelData on the edited attributes, which the specialized
      ' viewport attribute classes provide.
      Return DirectCast(attrs.ToModelData, IGH_UserTextHolder)
    End Function

    ' CREATION...
    Protected Friend Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Protected Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub

    ' UNSET...
    Friend Shared ReadOnly Property ModelSpace As New ModelViewport(New Attributes With {.RuntimeId = Guid.Empty})
    ''' <summary>
    ''' Unset and ModelSpace are one instance, whose RuntimeId is Guid.Empty.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelViewport = ModelSpace

    ' CONSTRUCTION...
    Public Shared Shadows Function Cast(data As Object) As ModelViewport
      ' The attribute checks dispatch to the matching specialized Cast. A RhinoView goes through
      ' the general ModelContent cast, and any other input gives Nothing.
      If TypeOf data Is ModelStandardViewport.Attributes Then
        Return ModelStandardViewport.Cast(data)
      ElseIf TypeOf data Is ModelPageViewport.Attributes Then
        Return ModelPageViewport.Cast(data)
      ElseIf TypeOf data Is ModelDetailViewport.Attributes Then
        Return ModelDetailViewport.Cast(data)
      ElseIf TypeOf data Is RhinoView Then
        Return DirectCast(ModelContent.Cast(data), ModelViewport)
      ElseIf TypeOf data Is ModelView Then
        Dim viewData As ModelView = DirectCast(data, ModelView)
        Dim geom As Kernel.Types.IGH_GeometricGoo = DirectCast(data, Kernel.Types.IGH_GeometricGoo)
        ' A bare ModelView is wrapped as standard viewport attributes and converted by the
        ' widening operator on Attributes.
        Return CType(New ModelStandardViewport.Attributes With {.View = viewData}, Attributes)
      Else
        Return Nothing
      End If
    End Function

    Public Shared Widening Operator CType(attributes As Attributes) As ModelViewport
      ' A null attributes object maps to Nothing rather than calling ToModelData.
      If attributes Is Nothing Then Return Nothing
      Return DirectCast(attributes.ToModelData, ModelViewport)
    End Operator
    Public Shared Widening Operator CType(viewport As RhinoViewport) As ModelViewport
      ' With a null viewport the null-conditional comparison gives Nothing, which If treats as
      ' False. The call then reaches Attributes.From, which also returns Nothing.
      If viewport?.ViewportType = Rhino.Display.ViewportType.StandardModelingViewport Then
        Return CType(viewport, ModelStandardViewport)
      End If
      If viewport?.ViewportType = Rhino.Display.ViewportType.PageViewMainViewport Then
        Return CType(viewport, ModelPageViewport)
      End If
      ' Any other viewport type falls back to Attributes.From, which returns Nothing for types it
      ' does not handle.
      Return CType(Attributes.From(viewport), ModelViewport)
    End Operator

    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      ' An invalid viewport is baked only if the user agrees, when prompted with the lower-case
      ' type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)

      Dim contentID As String = Nothing
      If Not Me.PushContent(context, contentID) Then Return False
      ' Guid.TryParse sets obj_guid to Guid.Empty on failure, so an unparsable content id makes
      ' the method return False even though the push succeeded.
      If Guid.TryParse(contentID, obj_guid) Then
        ' Only a successfully parsed id leads to the baked view being looked up and tracked.
        Me.ContentEnabler.TrackContent(doc.Views.Find(obj_guid), Nothing)
      End If
      Return obj_guid <> Guid.Empty
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' A viewport with no runtime id contributes no reference.
      If Attribs.RuntimeId Is Nothing Then Return
      ' The ModelSpace sentinel id (Guid.Empty) is never reported as a reference.
      If Attribs.RuntimeId <> ModelSpace.Attribs.RuntimeId Then references.Add(Attribs.RuntimeId.Value)
    End Sub
    Friend Shared Function PushReference(context As PushContentContext, value As ModelViewport) As RhinoView
      Dim id As String = Nothing
      ' A null value returns Nothing without reporting an error. A failed reference or an id that
      ' does not parse reports an error and also returns Nothing.
      If value Is Nothing Then Return Nothing
      Dim viewId As Guid
      If context.Reference(value, id) AndAlso Guid.TryParse(id, viewId) Then
        Return context.Target.Views.Find(viewId)
      End If
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    ' CONTENT ENABLER...
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler
    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContentEnabler(Of ModelViewport, RhinoView)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.None
        End Get
      End Property
    End Class
    Friend MustInherit Class ModelContentEnabler(Of T As ModelViewport, TContent As Rhino.Display.RhinoView)
      Inherits ModelContent.ModelContentEnabler(Of T, TContent)
      Protected Overrides Function SubId(content As TContent) As Guid
        ' Tracked views are identified by the id of their main viewport, not of the view itself.
        Return content.MainViewport.Id
      End Function
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        ' A null or empty key removes the tracking string. Otherwise the stored text is the key,
        ' then the main viewport id, then a line feed.
        If String.IsNullOrEmpty(key) Then
          content.MainViewport.DeleteUserString(TrackInfo.Key)
        Else
          content.MainViewport.SetUserString(TrackInfo.Key, $"{key}{content.MainViewport.Id}{vbLf}")
        End If
      End Sub
      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        key = content.MainViewport.GetUserString(TrackInfo.Key)
        ' A missing user string means the view is untracked, and the method returns False.
        Return key IsNot Nothing
      End Function

      Protected Overrides Sub SubAuditTrackInfo(content As TContent, action As TrackingAction)
        Dim o As Rhino.Display.RhinoViewport = content.MainViewport
        ' Audit rewrites an existing tracking string through TrackInfo.AuditString, and does
        ' nothing if there is none.
        If action.HasFlag(TrackingAction.Audit) Then
          Dim entryText As String = o.GetUserString(TrackInfo.Key)
          If entryText IsNot Nothing Then
            SubTrackContent(content, TrackInfo.AuditString(entryText))
          End If
        End If
        If action.HasFlag(TrackingAction.Purge) Then
          ' Purge when appropriate or requested:
          Dim text As String = String.Empty
          Dim ti As TrackInfo = Nothing
          If SubTryGetTrackInfo(content, text) AndAlso TrackInfo.TryParse(text, ti) Then
            ' If the id parsed from the stored string differs from this viewport's own id, Delete
            ' is added, so the string is cleared below.
            If ti.Id <> o.Id Then
              action = action Or TrackingAction.Delete
            End If
          End If
        End If
        ' Delete clears the tracking string.
        If action.HasFlag(TrackingAction.Delete) Then
          ' Passing Nothing to SubTrackContent deletes the user string.
          SubTrackContent(content, Nothing)
        End If
      End Sub

      ''' <summary>
      ''' Yields every view in the document, whatever its viewport type.
      ''' </summary>
      Public Shared Iterator Function Collect(doc As RhinoDoc) As IEnumerable(Of Object)
        For Each vi As RhinoView In doc.Views
          Yield vi
        Next
      End Function
    End Class

    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not IsValid Then Return False
      ' Sizes are scaled from the 96 DPI baseline. For example, a 100 by 50 area at 144 DPI gives
      ' a factor of 1.5 and a 150 by 75 pixel bitmap, with fractions floored.
      Dim scaleX As Single = graphics.DpiX / 96.0F
      Dim scaleY As Single = graphics.DpiY / 96.0F
      Dim bitmapSize As New Size(CInt(Math.Floor(area.Width * scaleX)), CInt(Math.Floor(area.Height * scaleY)))
      If Attribs.PreviewBitmap IsNot Nothing Then
        ' A cached bitmap of the wrong size is disposed and dropped, so it is recaptured at the
        ' new size.
        If Attribs.PreviewBitmap.Width <> bitmapSize.Width OrElse Attribs.PreviewBitmap.Height <> bitmapSize.Height Then
          Attribs.PreviewBitmap.Dispose()
          Attribs.PreviewBitmap = Nothing
        End If
      End If
      If Attribs.PreviewBitmap Is Nothing Then
        ' The bitmap is stored on the attributes, so later renders at the same size reuse it
        ' without another capture.
        Attribs.PreviewBitmap = ToBitmap(bitmapSize)
      End If
      Grasshopper.GUI.GH_GraphicsUtil.RenderCenteredImage(graphics, area, alpha, Attribs.PreviewBitmap)
      Return True
    End Function

    Private Function ToBitmap(imageSize As Size) As Bitmap
      Using cs As New Rhino.Display.ViewCaptureSettings
        Using vpf As New Rhino.Display.RhinoViewport
          ' The display mode is resolved against the active document. With no display mode the
          ' lookup uses Guid.Empty.
          Dim displayModeId As Guid? = Me.DisplayMode?.RuntimeId(RhinoDoc.ActiveDoc)
          Dim desc As Rhino.Display.DisplayModeDescription = DisplayModeDescription.GetDisplayMode(If(displayModeId, Guid.Empty))
          ' A mode whose RealtimeDisplayId is set is replaced by the Rendered mode for the
          ' capture.
          If desc IsNot Nothing AndAlso desc.DisplayAttributes.RealtimeDisplayId <> Guid.Empty Then desc = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.RenderedId)
          ' If no description was found, the Shaded mode is used.
          vpf.DisplayMode = If(desc, DisplayModeDescription.GetDisplayMode(DisplayModeDescription.ShadedId))
          Using vi As ViewportInfo = Me.View.ToViewportInfo
            ' The temporary viewport takes its projection from this object's View, so a valid View
            ' is needed here.
            vpf.SetViewProjection(vi, False)
          End Using
          ' SetViewport is called while the temporary viewport is still in scope, before its Using
          ' block disposes it.
          cs.SetViewport(vpf)
        End Using
        cs.Resolution = 96
        ' The layout covers the whole image, from the origin to the requested pixel size.
        cs.SetLayout(imageSize, New Rectangle(0, 0, imageSize.Width, imageSize.Height))
        cs.RasterMode = True
        cs.DrawGrid = False
        cs.DrawAxis = False
        cs.DrawMargins = True
        cs.DrawClippingPlanes = True
        cs.DrawBackground = True
        cs.ApplyDisplayModeThicknessScales = True
        Return ViewCapture.CaptureToBitmap(cs)
      End Using
    End Function

    ' IMPLEMENTATION

    ''' <summary>
    ''' Provides a set of values that can be used to configure a <see cref="ModelViewport"/>.
    ''' </summary>
    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' Each line is indented by two spaces and blank entries are dropped. With neither View nor
      ''' DisplayMode set, the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim strings As New List(Of String)
        If Me.View IsNot Nothing Then strings.Add($"View = {Me.View}")
        If Me.DisplayMode IsNot Nothing Then strings.Add($"Display Mode = {Me.DisplayMode.DisplayName}")
        Dim details As IEnumerable(Of String) = strings.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")
        Return String.Join(Environment.NewLine, details)
      End Function

      Protected Overloads Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Combines the base hash with the comparer's hashes of the four viewport fields, joined
        ' with XOR.
        Return MyBase.GetHashCode(comparer) Xor
          comparer.GetHashCode(Me.UserText) Xor
          comparer.GetHashCode(Me.View) Xor
          comparer.GetHashCode(Me.ConstructionPlane) Xor
          comparer.GetHashCode(Me.DisplayMode)
      End Function
      Protected Overloads Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        ' With NoDeepEquivalence, View, ConstructionPlane and DisplayMode are skipped. UserText
        ' and the base fields are still compared.
        Dim performDeepCheck As Boolean = comparer IsNot EquivalenceComparisons.NoDeepEquivalence
        If MyBase.Equivalents(other, comparer) AndAlso
          (Not performDeepCheck OrElse comparer.Equivalents(Me.View, other.View)) AndAlso
          (Not performDeepCheck OrElse comparer.Equivalents(Me.ConstructionPlane, other.ConstructionPlane)) AndAlso
          (Not performDeepCheck OrElse comparer.Equivalents(Me.DisplayMode, other.DisplayMode)) AndAlso
          comparer.Equals(Me.UserText, other.UserText) Then Return True
        Return False
      End Function

      Public Property UserText As ModelUserText
      Public Property View As ModelView
      Public Property ConstructionPlane As ModelConstructionPlane
      Public Property DisplayMode As ModelDisplayMode

      Public Overrides Function ToModelData() As ModelData
        ' This should be overriden in specialized types.
        Return Nothing
      End Function

      Friend Shared Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
        If rhinoViewport Is Nothing Then Return Nothing
        Dim attrs As Attributes = Nothing

        ' Only standard modeling and page main viewports produce attributes. Every other viewport
        ' type leaves attrs as Nothing.
        Select Case rhinoViewport.ViewportType
          Case Rhino.Display.ViewportType.StandardModelingViewport
            attrs = ModelStandardViewport.Attributes.From(rhinoViewport, document)
          Case Rhino.Display.ViewportType.PageViewMainViewport
            attrs = ModelPageViewport.Attributes.From(rhinoViewport, document)
        End Select

        Return attrs
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Base data is written first; if that fails, nothing else is written and False is
        ' returned.
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.WriteChunk(writer, NameOf(Me.UserText), Me.UserText)
        ModelData.WriteChunk(writer, NameOf(Me.View), Me.View)
        ModelData.WriteChunk(writer, NameOf(Me.ConstructionPlane), Me.ConstructionPlane)
        ' DisplayMode is stored with Write rather than as a chunk, and ReadData reads it the same
        ' way, in the same order.
        ModelData.Write(writer, NameOf(Me.DisplayMode), Me.DisplayMode)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' The read order mirrors WriteData, and a base read failure stops before any field is
        ' read.
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.ReadChunk(reader, NameOf(Me.UserText), Me.UserText)
        ModelData.ReadChunk(reader, NameOf(Me.View), Me.View)
        ModelData.ReadChunk(reader, NameOf(Me.ConstructionPlane), Me.ConstructionPlane)
        ModelData.Read(reader, NameOf(Me.DisplayMode), Me.DisplayMode)
        Return True
      End Function

    End Class

  End Class

End Namespace
