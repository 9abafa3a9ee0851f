' Wraps a Rhino layout page as Grasshopper model content, and wraps a display colour gradient as
' previewable goo. For the page, the nested Attributes class holds the page name, view projection
' and optional construction plane. It is built from a RhinoViewport through Attributes.From and
' serialised through WriteData/ReadData. The nested ModelContentEnabler moves that state into a
' document: SubPullContent rebuilds attributes from a referenced page view, and SubPushContent
' finds, adds or renames a page view and applies the stored projection and plane. BakeGeometry and
' PushReference turn push results back into Guids and views. The gradient type formats, draws,
' casts and serialises a ColorGradient through indexed archive keys.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display

  <TypeName("Model Page")>
  <TypeDescription("Page layout")>
  Public NotInheritable Class GH_PageLayout
    Inherits GH_ModelContent
    Implements IGH_ModelViewport, IGH_BakeAwareData

#Region " FIELDS "

    ''' <summary>
    ''' One attributes instance shared by the parameterless and Guid constructors and returned by
    ''' DefaultAttributes, so every page built that way starts from the same object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' A single enabler is shared by all page layouts and handed out by ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

#End Region

#Region " PROPERTIES "

    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Re-types the base attributes as page Attributes; the DirectCast throws if the base ever
    ''' holds a different attributes type.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Implemented privately, so ViewportId and ViewportName are reachable only through
    ''' IGH_ModelViewport.
    ''' </summary>
    Private ReadOnly Property ViewportId As Guid Implements IGH_ModelViewport.ViewportId
      Get
        Return ReferenceID
      End Get
    End Property
    Private ReadOnly Property ViewportName As String Implements IGH_ModelViewport.ViewportName
      Get
        Return FullName
      End Get
    End Property

    Public ReadOnly Property View As GH_ModelView
      Get
        Return Attribs.View
      End Get
    End Property
    ''' <summary>
    ''' Nothing when no construction plane was captured or read.
    ''' </summary>
    Public ReadOnly Property ConstructionPlane As Plane?
      Get
        Return Attribs.ConstructionPlane
      End Get
    End Property

#End Region

#Region " CONSTRUCTORS "

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    ''' <summary>
    ''' Attributes.From returns Nothing for a Nothing viewport, so the base constructor then
    ''' receives Nothing attributes.
    ''' </summary>
    Public Sub New(viewport As RhinoViewport)
      MyBase.New(Attributes.From(viewport))
    End Sub

    Public Shared Widening Operator CType(attributes As Attributes) As GH_PageLayout
      ' Nothing attributes convert to Nothing instead of to a page wrapping no attributes.
      Return If(attributes Is Nothing, Nothing, New GH_PageLayout(attributes))
    End Operator
    Public Shared Widening Operator CType(viewport As RhinoViewport) As GH_PageLayout
      ' Only the main viewport of a page view converts; the Attributes result becomes a
      ' GH_PageLayout through the operator above, and any other viewport type gives Nothing.
      Return If(viewport.ViewportType = ViewportType.PageViewMainViewport, Attributes.From(viewport), Nothing)
    End Operator

#End Region

#Region " BAKING "

    ''' <summary>
    ''' Invalid content is baked only when the user accepts baking invalid objects of this type
    ''' name. obj_guid is assigned only after a successful push, and the result is True only when
    ''' the final Guid is not Guid.Empty. Guid.Parse throws if the pushed id is not a Guid string.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (MyBase.IsValid() = False) AndAlso (CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) = False) Then
        Return False
      End If

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim id As String = Nothing
      If PushContent(context, id) Then
        obj_guid = Guid.Parse(id)
      End If

      Return (obj_guid <> Guid.Empty)
    End Function

    ''' <summary>
    ''' Resolves a viewport value to a view of the target document. It returns Nothing when the
    ''' value is Nothing, when context.Reference fails, or when the reference string does not parse
    ''' as a Guid.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelViewport) As RhinoView
      If value Is Nothing Then
        Return Nothing
      End If

      Dim strId As String = Nothing
      Dim id As Guid
      If context.Reference(value, strId) AndAlso Guid.TryParse(strId, id) Then
        Return context.Target.Views.Find(id)
      Else
        Return Nothing
      End If
    End Function

#End Region

#Region " ATTRIBUTES "

    Public Class Attributes
      Inherits GH_ModelContent.Attributes

#Region " DETAILS "

      ''' <summary>
      ''' Joins the non-blank details, each indented by two spaces, with newlines. For example, a
      ''' set view and plane give two lines: the view text and "CPlane = " followed by the formatted
      ''' plane. Attributes with neither give an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim list As New List(Of String)
        If View IsNot Nothing Then
          list.Add(View.ToString())
        End If
        If ConstructionPlane.HasValue Then
          list.Add($"CPlane = {GH_Format.FormatPlane(New Kernel.Types.GH_Plane(ConstructionPlane.Value))}")
        End If

        Dim lines = list.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")
        Return String.Join(Environment.NewLine, lines)
      End Function

#End Region

#Region " VIEW "

      Private _View As GH_ModelView
      Public Property View As GH_ModelView
        Get
          Return _View
        End Get
        Set
          _View = Value
        End Set
      End Property

      Private _ConstructionPlane As Plane?
      Public Property ConstructionPlane As Plane?
        Get
          Return _ConstructionPlane
        End Get
        Set
          _ConstructionPlane = Value
        End Set
      End Property

#End Region

#Region " EQUALITY "

      ''' <summary>
      ''' XORs the base hash with structural hashes of the same two fields that Equals compares, so
      ''' equal attributes hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(View) Xor
          comparer.GetHashCode(ConstructionPlane)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' A non-Attributes argument becomes Nothing through TryCast, and the overload below
        ' returns False for it.
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then
          Return True

        ElseIf other Is Nothing Then
          Return False
        End If

        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) AndAlso
          comparer.Equals(View, other.View) AndAlso
          comparer.Equals(ConstructionPlane, other.ConstructionPlane)
      End Function

      Public Overrides Function ToGoo() As Kernel.Types.IGH_Goo
        Return New GH_PageLayout(Me)
      End Function

      ''' <summary>
      ''' Captures the viewport's name, view and current construction plane; a Nothing viewport
      ''' gives Nothing.
      ''' </summary>
      Public Shared Function From(rhinoViewport As RhinoViewport) As Attributes
        If rhinoViewport Is Nothing Then
          Return Nothing
        End If

        Return New Attributes With {
          .FullName = rhinoViewport.Name,
          .View = New GH_ModelView(rhinoViewport),
          .ConstructionPlane = rhinoViewport.ConstructionPlane()
        }
      End Function

#End Region

#Region " READ | WRITE "

      ''' <summary>
      ''' The base data is written first, and a base failure stops the write. The "View" and
      ''' "ConstructionPlane" keys must match the ones ReadData uses.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then
          Return False
        End If

        Write(writer, "View", View)
        Write(writer, "ConstructionPlane", ConstructionPlane)

        Return True
      End Function

      ''' <summary>
      ''' Mirrors WriteData: base data first, then the same two keys into the same properties.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then
          Return False
        End If

        Read(reader, "View", View)
        Read(reader, "ConstructionPlane", ConstructionPlane)

        Return True
      End Function

#End Region

    End Class

#End Region

#Region " MODEL "

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelContent.ModelContentEnabler(Of GH_PageLayout)

      ''' <summary>
      ''' Loads referenced data at most once. A referenced page is found by ReferenceID and must be
      ''' a page view. Its attributes are then replaced with the main viewport's id and name and the
      ''' view. When the view is missing or is not a page, False is returned and the loaded flag
      ''' stays unset, so a later pull tries again. Content that is not referenced is simply marked
      ''' as loaded.
      ''' </summary>
      Protected Overrides Function SubPullContent(modelContent As GH_PageLayout, doc As RhinoDoc) As Boolean
        'pull content
        If (modelContent.IsReferencedDataLoaded = False) Then
          If (modelContent.IsReferencedData = True) Then
            Dim view As RhinoView = doc.Views.Find(modelContent.ReferenceID)
            If (view Is Nothing) Then
              Return False
            End If

            If (view.MainViewport.ViewportType <> ViewportType.PageViewMainViewport) Then
              Return False
            End If

            ' No construction plane is taken here, so pulled pages carry none, unlike pages built
            ' through Attributes.From.
            modelContent.Attribs = New Attributes With {
              .Id = view.MainViewport.Id,
              .FullName = view.MainViewport.Name,
              .View = New GH_ModelView(view)
            }
          End If

          modelContent.IsReferencedDataLoaded = True
        End If

        Return modelContent.IsReferencedDataLoaded
      End Function

      ''' <summary>
      ''' Works in three stages. First it locates a page: by Id when Find and Modify are both
      ''' granted and an Id is set, by name when only Find applies, or it picks a fresh unique name
      ''' when Find is not granted. Second, it adds a page if none was found and Add is granted.
      ''' Third, it applies the name, projection and plane when modifying. It returns True even when
      ''' no page results, with externalId then set to Guid.Empty's text.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_PageLayout, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim pushModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim pageName As String = modelContent.FullName
        Dim pageView As RhinoPageView = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If (pushModify) AndAlso (modelContent.Id.HasValue) Then
            'find and modify
            If (modelContent.Id.Value = Guid.Empty) Then
              Return False
            End If

            pageView = TryCast(context.Target.Views.Find(modelContent.Id.Value), RhinoPageView)
          Else
            'find by name
            If (String.IsNullOrWhiteSpace(pageName)) Then
              Return False
            End If

            ' Takes the first page whose main viewport name equals the full name exactly.
            pageView = context.Target.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = pageName)
          End If
        Else
          ' Without Find permission a new numbered name is always produced, starting at 1 even if
          ' the bare name is free. For example, "Plan" with "Plan (1)" and "Plan (2)" present
          ' yields "Plan (3)", and a blank name yields "Page (1)". Existing names are taken from
          ' PageName here, while the name search above compares MainViewport.Name.
          pageName = If(String.IsNullOrWhiteSpace(pageName), "Page", pageName)

          Dim i As Integer = 0
          Dim newFullName As String
          Dim existingPages = New HashSet(Of String)(context.Target.Views.GetPageViews().Select(Function(x) x.PageName))
          Do
            i += 1
            newFullName = $"{pageName} ({i})"
          Loop While (existingPages.Contains(newFullName))
          pageName = newFullName
        End If

        If (pageView Is Nothing) AndAlso (context.Permisions.HasFlag(PushContentPermissions.Add)) Then
          ' The view that was active before the page is added is restored afterwards, so pushing
          ' content does not change which view is active.
          Dim activeView As RhinoView = context.Target.Views.ActiveView
          pageView = context.Target.Views.AddPageView(pageName)

          If (pageView Is Nothing) Then
            Return False
          End If

          ' Forces the settings block below to run, so a newly added page gets its name,
          ' projection and plane even without Modify permission.
          pushModify = True

          context.Target.Views.ActiveView = activeView
          ' Tags the new page's main viewport with the push's tracking id.
          TrackContent(pageView, context.TrackingId)
        End If

        If (pageView IsNot Nothing) AndAlso (pushModify) Then
          ' On the find-by-id path pageName is still FullName, so a modified page is renamed to
          ' the content's name.
          pageView.MainViewport.Name = pageName

          'view settings
          If modelContent.View IsNot Nothing Then
            ' The ViewportInfo is disposed once the projection has been applied.
            Using info = modelContent.View.ToViewportInfo()
              pageView.MainViewport.SetViewProjection(info, True)
            End Using
          End If

          'construction plane settings
          If (modelContent.ConstructionPlane.HasValue) AndAlso (modelContent.ConstructionPlane.Value.IsValid) Then
            pageView.MainViewport.SetConstructionPlane(modelContent.ConstructionPlane.Value)
          End If
        End If

        externalId = If(pageView Is Nothing, Guid.Empty, pageView.MainViewport.Id).ToString()
        Return True
      End Function

      ''' <summary>
      ''' A page counts as tracked when its main viewport has any user string under
      ''' TrackingKeyField; the keyed overload needs an exact match.
      ''' </summary>
      Protected Overloads Function IsContentTracked(content As RhinoPageView) As Boolean
        Return content.MainViewport.GetUserString(TrackingKeyField) IsNot Nothing
      End Function
      Protected Overloads Function IsContentTracked(content As RhinoPageView, key As String) As Boolean
        Return content.MainViewport.GetUserString(TrackingKeyField) = key
      End Function
      ''' <summary>
      ''' A Nothing key removes the tracking tag instead of storing one.
      ''' </summary>
      Protected Overloads Sub TrackContent(content As RhinoPageView, key As String)
        If key IsNot Nothing Then
          content.MainViewport.SetUserString(TrackingKeyField, key)
        Else
          content.MainViewport.DeleteUserString(TrackingKeyField)
        End If
      End Sub
    End Class

#End Region

  End Class

  Public NotInheritable Class GH_DisplayColorGradient
    Inherits GH_Goo(Of ColorGradient)
    Implements IGH_PreviewData

#Region " CONSTRUCTORS "
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(colour As ColorGradient)
      MyBase.New(colour)
    End Sub

    Public Sub New(other As GH_DisplayColorGradient)
      ' Duplicates the other gradient; a Nothing value stays Nothing through the ?. operator.
      MyBase.New(other.Value?.Duplicate())
    End Sub
#End Region

#Region " CASTING RULES "
    Public Overrides Function Duplicate() As Kernel.Types.IGH_Goo
      Return DuplicateColourGradient()
    End Function

    Public Function DuplicateColourGradient() As GH_DisplayColorGradient
      Return New GH_DisplayColorGradient(Me)
    End Function

    ''' <summary>
    ''' Every value counts as valid, including a Nothing value, so IsValidWhyNot returns an empty
    ''' string.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If IsValid Then
          Return String.Empty
        Else
          Return "Colour gradient type is none."
        End If
      End Get
    End Property
#End Region

#Region " DATA INFO "

    ''' <summary>
    ''' Builds the text as type, then repeat mode, then repeat and stop count. A negative Repeat
    ''' reads "Wrapped " and zero or above reads "Reflected "; solid gradients get no repeat word.
    ''' For example, a linear gradient with Repeat -2 and three stops gives "Linear Wrapped Gradient
    ''' (R=" plus the formatted -2 and ", C=3)". A gradient type not listed leaves the type prefix
    ''' empty.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim gradientType As String = String.Empty
      Dim repeatType As String = String.Empty
      Select Case m_value.GradientType
        Case Rhino.Display.GradientType.None
          gradientType = "Solid "
        Case Rhino.Display.GradientType.Linear
          gradientType = "Linear "
        Case Rhino.Display.GradientType.Radial
          gradientType = "Radial "
        Case Rhino.Display.GradientType.LinearDisabled
          gradientType = "Disabled Linear "
        Case Rhino.Display.GradientType.RadialDisabled
          gradientType = "Disabled Radial "
      End Select
      If m_value.GradientType <> Rhino.Display.GradientType.None Then
        If m_value.Repeat < 0.0 Then
          repeatType = "Wrapped "
        ElseIf m_value.Repeat >= 0.0 Then
          repeatType = "Reflected "
        End If
      End If

      Return String.Format("{0}{1}Gradient (R={2}, C={3})",
                           gradientType, repeatType,
                           GH_Format.FormatDouble(m_value.Repeat),
                           m_value.GetColorStops.Length())
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A set of gradient colour stops"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Colour Gradient"
      End Get
    End Property

#End Region

#Region " CLIPPING BOX EXTENSION "

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The box spans only the start and end points, enough to hold the line drawn below.
        Return New BoundingBox({m_value.StartPoint, m_value.EndPoint})
      End Get
    End Property

#End Region

#Region " RENDER "
    ''' <summary>
    ''' Always draws the patterned start-to-end line and a point at the end. For non-solid gradients
    ''' with a valid line, each stop is placed at Position divided by the absolute Repeat along the
    ''' line. For example, Repeat -2 and a stop at position 1 give PointAt(0.5), the midpoint. The
    ''' start point is marked separately only when there are fewer than two stops.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim gradientLine = New Line(m_value.StartPoint, m_value.EndPoint)
      args.Pipeline.DrawPatternedLine(gradientLine, args.Color, 3855, args.Thickness)
      Dim style As PointStyle = CentralSettings.PreviewPointStyle
      Dim radius As Integer = CentralSettings.PreviewPointRadius
      args.Pipeline.DrawPoint(m_value.EndPoint, style, radius, args.Color)
      If gradientLine.IsValid AndAlso m_value.GradientType <> Rhino.Display.GradientType.None Then
        Dim colorStops = m_value.GetColorStops()
        If colorStops.Length < 2 Then
          args.Pipeline.DrawPoint(m_value.StartPoint, style, radius, args.Color)
        End If
        Dim points = colorStops.Select(
          Function(x)
            Return New DisplayPoint(gradientLine.PointAt(x.Position / Math.Abs(Me.m_value.Repeat))) _
              .WithAttributes(New DisplayPointAttributes With {
                .FillColor = x.Color()}
            )
          End Function)
        ' Shared fill and stroke settings for the whole point set: black round points whose
        ' diameter and stroke width follow the UI scale. The colour of each stop travels in its
        ' own point attributes.
        Dim fillAttributes As New DisplayPointAttributes() With {
          .PointStyle = PointStyle.RoundSimple,
          .FillColor = Color.Black,
          .Diameter = radius * 2 * GUI.GH_GraphicsUtil.UiScale
        }
        Dim strokeAttributes As New DisplayPointAttributes() With {
          .StrokeColor = args.Color,
          .StrokeWidth = GUI.GH_GraphicsUtil.UiScale * args.Thickness
        }
        args.Pipeline.DrawPoints(DisplayPointSet.Create(points), fillAttributes, strokeAttributes)
      End If
    End Sub
    ''' <summary>
    ''' Gradients draw no meshes in preview.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

    End Sub

#End Region

#Region " CASTING "
    ''' <summary>
    ''' Only GH_Gradient sources are accepted. Each grip becomes one stop from its left colour and
    ''' its parameter, and m_value is replaced by a new gradient holding those stops.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GUI.Gradient.GH_Gradient).IsAssignableFrom(source.[GetType]()) Then
        Dim grad As GUI.Gradient.GH_Gradient = CType(source, GUI.Gradient.GH_Gradient)

        Dim stops(0 To grad.GripCount - 1) As ColorStop
        For i As Integer = 0 To grad.GripCount - 1
          Dim g As GUI.Gradient.GH_Grip = grad(i)
          stops(i) = New ColorStop(g.ColourLeft, g.Parameter)
        Next
        m_value = New ColorGradient
        m_value.SetColorStops(stops)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds whenever T can hold a ColorGradient, for example T being ColorGradient or Object,
      ' and hands over m_value through CObj.
      If GetType(T).IsAssignableFrom(GetType(ColorGradient)) Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region " I/0 "
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The gradient type is stored as an integer. Stop colours and positions go under the indexed
      ' keys "stop_color" and "stop_position". The count is written only when there are stops, so
      ' an empty gradient has no "color_stop_count" key.
      writer.SetInt32("gradient_type", m_value.GradientType)
      Dim stops = m_value.GetColorStops()
      If stops.Length > 0 Then
        writer.SetInt32("color_stop_count", stops.Length)
        For i As Integer = 0 To stops.Length - 1
          writer.SetDrawingColor("stop_color", i, stops(i).Color)
          writer.SetDouble("stop_position", i, stops(i).Position)
        Next
      End If
      writer.SetDouble("repeat", m_value.Repeat)
      writer.SetPoint3D("start_point", New GH_IO.Types.GH_Point3D(m_value.StartPoint.X, m_value.StartPoint.Y, m_value.StartPoint.Z))
      writer.SetPoint3D("end_point", New GH_IO.Types.GH_Point3D(m_value.EndPoint.X, m_value.EndPoint.Y, m_value.EndPoint.Z))
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reads into the existing m_value, so m_value must already be set. The keys read with Get
      ' are required, while the stop count is optional.
      m_value.GradientType = CType(reader.GetInt32("gradient_type"), Rhino.Display.GradientType)
      Dim stopCount As Integer = 0
      reader.TryGetInt32("color_stop_count", stopCount)
      ' With no "color_stop_count" key the count stays 0, the bounds 0 To -1 make an empty array,
      ' and the gradient ends up with no stops.
      Dim stops(0 To stopCount - 1) As ColorStop
      If stopCount > 0 Then
        For i As Integer = 0 To stopCount - 1
          stops(i) = New ColorStop() With {
            .Color = reader.GetDrawingColor("stop_color", i),
            .Position = reader.GetDouble("stop_position", i)
          }
        Next
      End If
      m_value.SetColorStops(stops)
      m_value.Repeat = reader.GetDouble("repeat")
      Dim startPoint = reader.GetPoint3D("start_point")
      m_value.StartPoint = New Point3d(startPoint.x, startPoint.y, startPoint.z)
      Dim endPoint = reader.GetPoint3D("end_point")
      m_value.EndPoint = New Point3d(endPoint.x, endPoint.y, endPoint.z)

      Return True
    End Function
#End Region
  End Class

End Namespace
