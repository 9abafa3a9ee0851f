' Wraps Rhino section styles as Grasshopper model content. A ModelSectionStyle holds an Attributes
' object whose style fields are all nullable, and an unset field means the value is not specified.
' Attributes.From reads a document SectionStyle into attributes, and
' ModelContentEnabler.PushAttributes writes the set fields back into a new SectionStyle; plot
' weights below -10 become NaN on the way in, and NaN becomes -10 on the way out. SubPushContent
' uses the context's permissions to find, add or modify a table entry in the target document, and
' both BakeGeometry and PushReference lead into it. RenderItem draws a preview swatch from the
' same attributes.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.ContentType
Imports Rhino

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Represents a section style ModelContent
  ''' </summary>
  <Kernel.Types.TypeName("Model Section Style")>
  <Kernel.Types.TypeDescription("Rhino model section style")>
  Public NotInheritable Class ModelSectionStyle
    Inherits ModelComponentContent
    Implements Kernel.IGH_BakeAwareData

    ''' <summary>
    ''' Shared empty attributes used by the parameterless and id constructors and returned by
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' The None style is made from empty attributes through the widening operator. IsNone, ToString
    ''' and SubPushContent recognise it and treat it as no style at all.
    ''' </summary>
    Private Shared ReadOnly _None As ModelSectionStyle = New Attributes()
    ''' <summary>
    ''' Predefined default: viewport background fill, a visible boundary, the closed-curve fill
    ''' rule, unit hatch scale and zero rotation. Colours, linetype, hatch and weights get their
    ''' None values rather than being left unset.
    ''' </summary>
    Private Shared ReadOnly _Default As ModelSectionStyle = New Attributes With {.BackgroundFillMode = DocObjects.SectionBackgroundFillMode.Viewport,
                                                                                 .BackgroundFillColor = ModelColors.ColorNone,
                                                                                 .BackgroundFillPrintColor = ModelColors.ColorNone,
                                                                                 .IsBoundaryVisible = True,
                                                                                 .BoundaryColor = ModelColors.ColorNone,
                                                                                 .BoundaryPrintColor = ModelColors.ColorNone,
                                                                                 .BoundaryLinetype = ModelLinetype.None,
                                                                                 .BoundaryLineWeight = ModelLineWidth.None.Value,
                                                                                 .SectionFillRule = DocObjects.ObjectSectionFillRule.ClosedCurves,
                                                                                 .HatchPattern = ModelHatchPattern.None,
                                                                                 .HatchScale = 1.0,
                                                                                 .HatchRotation = 0.0,
                                                                                 .HatchPatternColor = ModelColors.ColorNone,
                                                                                 .HatchPatternPrintColor = ModelColors.ColorNone,
                                                                                 .HatchPatternLineWeight = ModelLineWidth.None.Value}
    ''' <summary>
    ''' Unset is the very same object as None. Shared fields initialize in textual order, so this
    ''' line must stay below _None, which the None property reads.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelSectionStyle = None
    ''' <summary>
    ''' Registers one enabler instance for DocObjects.SectionStyle when the class initializes, and
    ''' the ContentEnabler property hands that instance to every ModelSectionStyle.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(DocObjects.SectionStyle), New ModelContentEnabler())

    ''' <summary>
    ''' Returns a clone, so callers can edit the result without changing this content's attributes.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return CType(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Typed view of the base attributes. Every read-only style property below reads through it.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the same shared empty attributes that the parameterless constructor passes to the
    ''' base.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' A stored name wins. An unnamed None style reports "(None)", and any other unnamed style
    ''' reports the empty name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As ModelContentName
      Get
        Return If(Not MyBase.Name.IsDefault, MyBase.Name,
        If(IsNone, "(None)", ModelContentName.Empty))
      End Get
    End Property

#Region "Material Properties"
    ''' <summary>
    ''' True when this content shares None's attribute object, or when it compares equal to None.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
      Get
        Return (Attribs Is None.Attribs) Or Me.Equals(None)
      End Get
    End Property

    ''' <summary>
    ''' A custom style has no path naming a document style and is not None. PushReference writes
    ''' such a style inline instead of referencing a table entry.
    ''' </summary>
    Friend ReadOnly Property IsCustom As Boolean
      Get
        Return Path.IsDefaultOrEmpty AndAlso Not IsNone
      End Get
    End Property

    ''' <summary>
    ''' Each property below returns the attribute as stored. Nothing means the value is not
    ''' specified, and PushAttributes then leaves the SectionStyle default in place.
    ''' </summary>
    Public ReadOnly Property BackgroundFillMode As DocObjects.SectionBackgroundFillMode?
      Get
        Return Attribs.BackgroundFillMode
      End Get
    End Property

    Public ReadOnly Property BackgroundFillColor As Color?
      Get
        Return Attribs.BackgroundFillColor
      End Get
    End Property

    Public ReadOnly Property BackgroundFillPrintColor As Color?
      Get
        Return Attribs.BackgroundFillPrintColor
      End Get
    End Property

    Public ReadOnly Property IsBoundaryVisible As Boolean?
      Get
        Return Attribs.IsBoundaryVisible
      End Get
    End Property

    Public ReadOnly Property BoundaryColor As Color?
      Get
        Return Attribs.BoundaryColor
      End Get
    End Property

    Public ReadOnly Property BoundaryPrintColor As Color?
      Get
        Return Attribs.BoundaryPrintColor
      End Get
    End Property

    Public ReadOnly Property BoundaryLinetype As ModelLinetype
      Get
        Return Attribs.BoundaryLinetype
      End Get
    End Property

    Public ReadOnly Property BoundaryLineWeight As Double?
      Get
        Return Attribs.BoundaryLineWeight
      End Get
    End Property

    Public ReadOnly Property SectionFillRule As DocObjects.ObjectSectionFillRule?
      Get
        Return Attribs.SectionFillRule
      End Get
    End Property

    Public ReadOnly Property HatchPattern As ModelHatchPattern
      Get
        Return Attribs.HatchPattern
      End Get
    End Property

    Public ReadOnly Property HatchScale As Double?
      Get
        Return Attribs.HatchScale
      End Get
    End Property

    Public ReadOnly Property HatchRotation As Double?
      Get
        Return Attribs.HatchRotation
      End Get
    End Property

    Public ReadOnly Property HatchPatternColor As Color?
      Get
        Return Attribs.HatchPatternColor
      End Get
    End Property

    Public ReadOnly Property HatchPatternPrintColor As Color?
      Get
        Return Attribs.HatchPatternPrintColor
      End Get
    End Property

    Public ReadOnly Property HatchPatternLineWeight As Double?
      Get
        Return Attribs.HatchPatternLineWeight
      End Get
    End Property

#End Region

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Wraps the given attributes as they are. The widening operators call this only after their
    ''' own Nothing checks.
    ''' </summary>
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Reads every field of a document style through Attributes.From, which resolves linetype and
    ''' hatch indices against the active document.
    ''' </summary>
    Public Sub New(ByVal sectionStyle As DocObjects.SectionStyle)
      MyBase.New(Attributes.From(sectionStyle))
    End Sub

    ''' <summary>
    ''' Empty attributes bound to a given id, passed to the base constructor.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#Region "Document Property"
    ''' <summary>
    ''' Resolves a table index. A negative index gives Unset (None). An index below the table count
    ''' gives that style, converted through the widening operator. Anything else gives Nothing, and
    ''' so does a missing document. Example: with 3 styles, index 2 resolves and index 3 returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function FromIndex(ByVal document As RhinoDoc, ByVal index As Integer) As ModelSectionStyle
      If index < 0 Then
        Return Unset
      ElseIf document IsNot Nothing AndAlso index < document.SectionStyles.Count Then
        Return document.SectionStyles(index)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' An embedded style object takes precedence over the index.
    ''' </summary>
    Friend Shared Function ExtractFrom(ByVal customStyle As DocObjects.SectionStyle, ByVal document As RhinoDoc, ByVal index As Integer) As ModelSectionStyle
      If customStyle IsNot Nothing Then
        ' Clears the name on the passed object itself before the conversion below, so the caller's
        ' SectionStyle is changed.
        customStyle.Name = String.Empty
        Return customStyle
      Else
        Return FromIndex(document, index)
      End If
    End Function

#End Region

#Region "Predefined Sectionstyle"
    ''' <summary>
    ''' These accessors return the same shared predefined instances on every call.
    ''' </summary>
    Friend Shared ReadOnly Property None As ModelSectionStyle
      Get
        Return _None
      End Get
    End Property

    Friend Shared ReadOnly Property [Default] As ModelSectionStyle
      Get
        Return _Default
      End Get
    End Property

    Friend Shared ReadOnly Property Unset As ModelSectionStyle
      Get
        Return _Unset
      End Get
    End Property
#End Region

#Region "Casting operators"
    ''' <summary>
    ''' Casts a <see cref="ModelSectionStyle.Attributes"/> into a <see cref="ModelSectionStyle"/>.
    ''' </summary>
    ''' <param name="attributes">attributes to cast into a a <see cref="ModelSectionStyle"/>.</param>
    ''' <returns>A sectionstyle or Nothing on error.</returns>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ModelSectionStyle
      If attributes Is Nothing Then
        Return Nothing
      Else
        Return New ModelSectionStyle(attributes)
      End If
    End Operator

    ''' <summary>
    ''' Casts a <see cref="String"/> path to a <see cref="ModelSectionStyle"/>.
    ''' </summary>
    ''' <param name="path">path to cast into a a <see cref="ModelSectionStyle"/>.</param>
    ''' <returns>A sectionstyle or Nothing on error.</returns>
    Public Shared Widening Operator CType(ByVal path As String) As ModelSectionStyle
      ' Goes through the Attributes conversion, so a path yields a style that holds only that
      ' path, and Nothing stays Nothing.
      Return CType(CType(path, Attributes), ModelSectionStyle)
    End Operator

    ''' <summary>
    ''' Casts a <see cref="DocObjects.SectionStyle"/> into a <see cref="ModelSectionStyle"/>.
    ''' </summary>
    ''' <param name="sectionStyle">Sectionstyle to cast into a <see cref="ModelSectionStyle"/>.</param>
    ''' <returns>A sectionstyle or Nothing on error.</returns>
    Public Shared Widening Operator CType(ByVal sectionStyle As DocObjects.SectionStyle) As ModelSectionStyle
      ' Deleted or missing document styles convert to Nothing rather than throwing.
      If sectionStyle Is Nothing OrElse
          sectionStyle.IsDeleted Then
        Return Nothing

      ElseIf sectionStyle.ReferenceModelSerialNumber <> 0 Then
        ' Styles from a reference model become detached attributes instead of being looked up in a
        ' manifest.
        Return Attributes.From(sectionStyle)

      Else
        ' Styles outside any document keep only their attributes. System components also get their
        ' id as RuntimeId, which GetReferences then reports.
        Dim document As RhinoDoc = sectionStyle.Document
        If document Is Nothing Then
          Dim styleAttributes As Attributes = Attributes.From(sectionStyle)
          If sectionStyle.IsSystemComponent Then
            styleAttributes.RuntimeId = sectionStyle.Id
          End If
          Return styleAttributes
        Else
          Dim content As ModelSectionStyle = Nothing
          ' A style that lives in a document must already be registered in that document's
          ' manifest. Otherwise the conversion throws InvalidCastException instead of returning
          ' Nothing.
          If Not ModelManifest.TryGetReference(Of ModelSectionStyle)(document, sectionStyle.Id, content) Then
            Throw New InvalidCastException($"{sectionStyle.Id} not found")
          Else
            Return content
          End If
        End If
      End If
    End Operator

    Public Overloads Shared Function Cast(ByVal source As Object) As ModelSectionStyle
      ' First tries the generic Cast with Attributes and ModelSectionStyle. The colour, linetype
      ' and hatch cases are tried only when that cast yields Nothing.
      Dim sourceSc = Cast(Of Attributes, ModelSectionStyle)(source)
      If sourceSc IsNot Nothing Then
        Return sourceSc

      ElseIf GetType(Kernel.Types.GH_Colour).IsAssignableFrom(source.GetType) Then
        Dim colour = CType(source, Kernel.Types.GH_Colour)
        ' A colour becomes a solid-colour background with a visible boundary, using the same
        ' colour for screen and print on both. All hatch fields stay unset.
        Return New Attributes With {.BackgroundFillMode = DocObjects.SectionBackgroundFillMode.SolidColor,
                                      .BackgroundFillColor = colour.Value,
                                      .BackgroundFillPrintColor = colour.Value,
                                      .IsBoundaryVisible = True,
                                      .BoundaryColor = colour.Value,
                                      .BoundaryPrintColor = colour.Value}

      ElseIf GetType(ModelLinetype).IsAssignableFrom(source.GetType) Then
        Dim linetype = CType(source, ModelLinetype)
        ' A linetype becomes a style that sets only the boundary linetype. The linetype's path is
        ' reused as the style path when it is a valid component name; otherwise the style stays
        ' unnamed and therefore counts as custom.
        Return New Attributes With {.Path = If(DocObjects.ModelComponent.IsValidComponentName(CStr(linetype.Path)), linetype.Path, Nothing),
                                      .BoundaryLinetype = linetype}

      ElseIf GetType(ModelHatchPattern).IsAssignableFrom(source.GetType) Then
        Dim hatch = CType(source, ModelHatchPattern)
        ' A hatch pattern is handled the same way as a linetype: its path is kept only when it is
        ' a valid component name, and only the hatch field is set.
        Return New Attributes With {.Path = If(DocObjects.ModelComponent.IsValidComponentName(CStr(hatch.Path)), hatch.Path, Nothing),
                                      .HatchPattern = hatch}

      Else
        ' No other source type converts, and sourceSc is Nothing at this point.
        Return sourceSc
      End If
    End Function

#End Region

#Region "IGH_BakeAwareData"
    ''' <summary>
    ''' Bakes by pushing this content with a bake context, then tracks the created component.
    ''' Success means a non-empty id came back. SubPushContent reports the empty Guid for None, so
    ''' baking None returns False.
    ''' </summary>
    Private Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only if the user setting for this type name allows it.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, Nothing)
      Dim id As String = Nothing
      If Not Me.PushContent(context, id) Then Return False
      ' SubPushContent returns the id wrapped in braces, a form Guid.TryParse accepts.
      If Guid.TryParse(id, obj_guid) AndAlso obj_guid <> Guid.Empty Then
        ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If
      Return obj_guid <> Guid.Empty
    End Function
#End Region

    ''' <summary>
    ''' Compares two document styles field by field and stops at the first difference. Nothing on
    ''' either side gives False, even when both sides are Nothing. Names, ids and the boundary
    ''' linetype are not compared.
    ''' </summary>
    Friend Overloads Shared Function Equals(ByVal left As DocObjects.SectionStyle, ByVal right As DocObjects.SectionStyle) As Boolean
      If left Is Nothing OrElse
           right Is Nothing Then
        Return False
      ElseIf left.BoundaryColor <> right.BoundaryColor Then
        Return False
      ElseIf left.BoundaryPrintColor <> right.BoundaryPrintColor Then
        Return False
      ElseIf left.BackgroundFillMode <> right.BackgroundFillMode Then
        Return False
      ElseIf left.BackgroundFillColor <> right.BackgroundFillColor Then
        Return False
      ElseIf left.BackgroundFillPrintColor <> right.BackgroundFillPrintColor Then
        Return False
      ElseIf left.BoundaryVisible <> right.BoundaryVisible Then
        Return False
      ElseIf left.BoundaryWidthScale <> right.BoundaryWidthScale Then
        Return False
      ElseIf left.BoundaryPlotWeightMillimeters <> right.BoundaryPlotWeightMillimeters Then
        Return False
      ElseIf left.HatchIndex <> right.HatchIndex Then
        Return False
      ElseIf left.HatchPatternColor <> right.HatchPatternColor Then
        Return False
      ElseIf left.HatchPatternPrintColor <> right.HatchPatternPrintColor Then
        Return False
      ElseIf left.HatchRotationRadians <> right.HatchRotationRadians Then
        Return False
      ElseIf left.HatchScale <> right.HatchScale Then
        Return False
      ElseIf left.SectionFillRule <> right.SectionFillRule Then
        Return False
      ElseIf left.HatchPatternPlotWeightMillimeters <> right.HatchPatternPlotWeightMillimeters Then
        Return False
      Else
        Return True
      End If
    End Function

#Region "Reference handling"
    ''' <summary>
    ''' Adds the runtime id when one is set. Styles without one add nothing.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then
        references.Add(Attribs.RuntimeId.Value)
      End If
    End Sub

    ''' <summary>
    ''' Turns a style into the document object that should be assigned. A missing or None style
    ''' gives Nothing. A custom style gives a new, unregistered SectionStyle built from its
    ''' attributes. A named style gives the target table entry whose id the context returns.
    ''' Failures are reported through context.Error and yield Nothing.
    ''' </summary>
    Friend Overloads Shared Function PushReference(ByVal context As PushContentContext,
                                                   ByVal value As ModelSectionStyle) As DocObjects.SectionStyle
      Dim id As String = Nothing
      Dim referenceId As Guid
      If value Is Nothing OrElse
         value.IsNone Then
        Return Nothing
      ElseIf value.IsCustom Then
        Return ModelContentEnabler.PushAttributes(context, value)
      ElseIf context.Reference(value, id) AndAlso
          Guid.TryParse(id, referenceId) Then
        ' The id string from context.Reference is parsed before the table lookup, and a parse
        ' failure falls through to the error branch.
        Return context.Target.SectionStyles.FindId(referenceId)
      Else
        context.Error($"Failed to reference {value}")
        Return Nothing
      End If
    End Function
#End Region

#Region "Rendering"
    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Draws the preview in three layers: background, hatch lines, then the boundary rectangle.
    ''' Invalid content draws nothing and returns False, and alpha is applied to every colour used.
    ''' </summary>
    Protected Overrides Function RenderItem(ByVal graphics As Graphics, ByVal area As RectangleF, ByVal alpha As Integer) As Boolean
      If Not IsValid Then Return False

      ' The base pen width scales with screen DPI: 0.5 pixel at 96 dpi, 0.75 at 144 dpi.
      Dim linewidth As Single = (graphics.DpiX / 96) * 0.5F
      Dim colour As Color = Color.Transparent

      ' With no fill mode the background stays transparent. SolidColor uses the fill colour, or
      ' transparent if that is unset, and every other mode previews as white.
      If BackgroundFillMode.HasValue Then
        Select Case BackgroundFillMode.Value
          Case DocObjects.SectionBackgroundFillMode.SolidColor
            colour = If(BackgroundFillColor, Color.Transparent)
          Case Else
            colour = Color.White
        End Select
      End If

      GUI.GH_GraphicsUtil.RenderSolidBackground(graphics, area, alpha, colour)

      ' draw hatch
      colour = Color.Black
      ' Hatch colour defaults to black. A colour whose ARGB equals Color.Transparent is also
      ' replaced by black, so the lines stay visible.
      If HatchPatternColor.HasValue Then colour = HatchPatternColor.Value
      If colour.ToArgb = Color.Transparent.ToArgb Then colour = Color.Black

      ' The line weight multiplies the DPI width; for example, weight 2 at 96 dpi gives a 1-pixel
      ' pen.
      If HatchPatternLineWeight.HasValue Then linewidth *= CSng(HatchPatternLineWeight.Value)

      If HatchPattern IsNot Nothing Then
        Using pen As New Pen(Color.FromArgb(alpha, colour), linewidth) With {.StartCap = LineCap.Round,
                                                                           .EndCap = LineCap.Round}
          ' A pattern without lines is treated as a solid fill and paints the whole area in the
          ' hatch colour.
          If HatchPattern.Lines Is Nothing OrElse
             HatchPattern.Lines.Count = 0 Then
            Using brush As New SolidBrush(Color.FromArgb(alpha, colour))
              graphics.FillRectangle(brush, area)
            End Using
          Else
            ' Builds a temporary Rhino hatch pattern from the model pattern to generate preview
            ' lines sized to the area. The Using block disposes it.
            Using tmp = HatchPattern.ToHatchPattern(New Rhino.DocObjects.HatchPattern, Nothing)
              Dim oldst = graphics.Transform
              Try
                ' Moves the origin to the bottom-left corner and flips Y, so the preview
                ' geometry's upward Y lands inside the area on screen.
                graphics.TranslateTransform(area.X, area.Bottom)
                graphics.ScaleTransform(1, -1)
                ' Width and height are truncated to whole pixels, and rotation falls back to 0
                ' when unset. Hatch scale plays no part in the preview.
                Dim lines As Geometry.Line() = tmp.CreatePreviewGeometry(CInt(area.Width), CInt(area.Height), HatchRotation.GetValueOrDefault)
                For Each line In lines
                  Dim f = New PointF(CSng(line.From.X), CSng(line.From.Y))
                  Dim t = New PointF(CSng(line.To.X), CSng(line.To.Y))
                  graphics.DrawLine(pen, f, t)
                Next
              Finally
                ' Restores the caller's transform even if drawing throws.
                graphics.Transform = oldst
              End Try
            End Using
          End If
        End Using
      End If
      ' Resets the pen width so the hatch weight does not compound into the boundary weight.
      linewidth = (graphics.DpiX / 96) * 0.5F

      ' An unset visibility fails this nullable comparison, so no boundary is drawn. When
      ' BoundaryColor is unset, colour still holds the hatch colour from above, so the boundary is
      ' drawn in that colour.
      If IsBoundaryVisible = True Then
        ' draw border
        If BoundaryColor.HasValue Then colour = BoundaryColor.Value
        If colour.ToArgb = Color.Transparent.ToArgb Then colour = Color.Black

        ' The boundary weight scales the reset base width the same way the hatch weight did.
        If BoundaryLineWeight.HasValue Then linewidth *= CSng(BoundaryLineWeight.Value)
        Using pen As New Pen(Color.FromArgb(alpha, colour), linewidth) With {.StartCap = LineCap.Round,
                                                                           .EndCap = LineCap.Round}
          ' The float area is converted to an integer rectangle before drawing.
          graphics.DrawRectangle(pen, Kernel.GH_Convert.ToRectangle(area))
        End Using
      End If

      Return True
    End Function

#End Region

    ''' <summary>
    ''' Holds the section style fields as nullable values, so each one can be left unspecified.
    ''' Equality, hashing and serialization all cover the same fifteen style fields on top of the
    ''' base attributes.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Lists only the fields that are set, one per line with a two-space indent. Print colours
      ''' and both line weights are left out. Rotation is shown in degrees followed by radians; for
      ''' example, π/2 appears as about 90° followed by the radian value.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim res As New List(Of String)

        If BackgroundFillMode.HasValue Then
          res.Add($"Background Fill Mode = {BackgroundFillMode.ToString}")
        End If
        If BackgroundFillColor.HasValue Then
          res.Add($"Background Fill Colour = {Kernel.GH_Format.FormatColour(BackgroundFillColor.Value)}")
        End If

        If IsBoundaryVisible.HasValue Then
          res.Add($"Show Boundary = {Kernel.GH_Format.FormatBoolean(IsBoundaryVisible.Value)}")
        End If
        If BoundaryColor.HasValue Then
          res.Add($"Boundary Colour = {Kernel.GH_Format.FormatColour(BoundaryColor.Value)}")
        End If
        If BoundaryLinetype IsNot Nothing Then
          res.Add($"Boundary Linetype = {BoundaryLinetype.ToString}")
        End If

        If SectionFillRule.HasValue Then
          res.Add($"Section Fill Rule = {SectionFillRule.ToString}")
        End If

        If HatchPattern IsNot Nothing Then
          res.Add($"Hatch Pattern = {HatchPattern.ToDetails}")
        End If
        If HatchScale.HasValue Then
          res.Add($"Hatch Scale = {Kernel.GH_Format.FormatDouble(HatchScale.Value)}")
        End If
        If HatchRotation.HasValue Then
          res.Add($"Hatch Rotation = {Kernel.GH_Format.FormatDouble(RhinoMath.ToDegrees(HatchRotation.Value))}° ({Kernel.GH_Format.FormatDouble(HatchRotation.Value)}rad)")
        End If
        If HatchPatternColor.HasValue Then
          res.Add($"Hatch Pattern Colour = {Kernel.GH_Format.FormatColour(HatchPatternColor.Value)}")
        End If

        ' Blank entries are dropped before joining, so attributes with nothing set give an empty
        ' string.
        Dim f = res.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x)
        Return String.Join(Environment.NewLine, f)
      End Function

#Region "SectionStyle Properties"
      ''' <summary>
      ''' These properties are plain storage with private backing fields; they do no validation and
      ''' raise no notification.
      ''' </summary>
      Public Property BackgroundFillMode As DocObjects.SectionBackgroundFillMode?
        Get
          Return _BackgroundFillMode
        End Get
        Set(ByVal value As DocObjects.SectionBackgroundFillMode?)
          _BackgroundFillMode = value
        End Set
      End Property
      Private _BackgroundFillMode As DocObjects.SectionBackgroundFillMode?

      Public Property BackgroundFillColor As Color?
        Get
          Return _BackgroundFillColor
        End Get
        Set(ByVal value As Color?)
          _BackgroundFillColor = value
        End Set
      End Property
      Private _BackgroundFillColor As Color?
      Public Property BackgroundFillPrintColor As Color?
        Get
          Return _BackgroundFillPrintColor
        End Get
        Set(ByVal value As Color?)
          _BackgroundFillPrintColor = value
        End Set
      End Property
      Private _BackgroundFillPrintColor As Color?

      Public Property IsBoundaryVisible As Boolean?
        Get
          Return _IsBoundaryVisible
        End Get
        Set(ByVal value As Boolean?)
          _IsBoundaryVisible = value
        End Set
      End Property
      Private _IsBoundaryVisible As Boolean?

      Public Property BoundaryColor As Color?
        Get
          Return _BoundaryColor
        End Get
        Set(ByVal value As Color?)
          _BoundaryColor = value
        End Set
      End Property
      Private _BoundaryColor As Color?
      Public Property BoundaryPrintColor As Color?
        Get
          Return _BoundaryPrintColor
        End Get
        Set(ByVal value As Color?)
          _BoundaryPrintColor = value
        End Set
      End Property
      Private _BoundaryPrintColor As Color?

      Public Property BoundaryLinetype As ModelLinetype
        Get
          Return _BoundaryLinetype
        End Get
        Set(ByVal value As ModelLinetype)
          _BoundaryLinetype = value
        End Set
      End Property
      Private _BoundaryLinetype As ModelLinetype

      ''' <summary>
      ''' Attributes.From maps document plot weights below -10 to NaN, and PushAttributes writes NaN
      ''' back as -10. A weight of -20 read and pushed again therefore becomes -10, while -10 itself
      ''' round-trips unchanged.
      ''' </summary>
      Public Property BoundaryLineWeight As Double?
        Get
          Return _BoundaryLineWeight
        End Get
        Set(ByVal value As Double?)
          _BoundaryLineWeight = value
        End Set
      End Property
      Private _BoundaryLineWeight As Double?

      Public Property SectionFillRule As DocObjects.ObjectSectionFillRule?
        Get
          Return _SectionFillRule
        End Get
        Set(ByVal value As DocObjects.ObjectSectionFillRule?)
          _SectionFillRule = value
        End Set
      End Property
      Private _SectionFillRule As DocObjects.ObjectSectionFillRule?

      Public Property HatchPattern As ModelHatchPattern
        Get
          Return _HatchPattern
        End Get
        Set(ByVal value As ModelHatchPattern)
          _HatchPattern = value
        End Set
      End Property
      Private _HatchPattern As ModelHatchPattern

      Public Property HatchScale As Double?
        Get
          Return _HatchScale
        End Get
        Set(ByVal value As Double?)
          _HatchScale = value
        End Set
      End Property
      Private _HatchScale As Double?

      ''' <summary>
      ''' Held in radians, copied directly from HatchRotationRadians.
      ''' </summary>
      Public Property HatchRotation As Double?
        Get
          Return _HatchRotation
        End Get
        Set(ByVal value As Double?)
          _HatchRotation = value
        End Set
      End Property
      Private _HatchRotation As Double?

      Public Property HatchPatternColor As Color?
        Get
          Return _HatchPatternColor
        End Get
        Set(ByVal value As Color?)
          _HatchPatternColor = value
        End Set
      End Property
      Private _HatchPatternColor As Color?

      Public Property HatchPatternPrintColor As Color?
        Get
          Return _HatchPatternPrintColor
        End Get
        Set(ByVal value As Color?)
          _HatchPatternPrintColor = value
        End Set
      End Property
      Private _HatchPatternPrintColor As Color?

      Public Property HatchPatternLineWeight As Double?
        Get
          Return _HatchPatternLineWeight
        End Get
        Set(ByVal value As Double?)
          _HatchPatternLineWeight = value
        End Set
      End Property
      Private _HatchPatternLineWeight As Double?

#End Region

#Region "ModelContent specifics"
      ''' <summary>
      ''' An empty name is accepted here, which allows unnamed custom styles; any other name goes to
      ''' the base check.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(ByVal value As ModelContentName, ByVal parent As Boolean?) As Boolean
        If value.IsEmpty Then Return True
        Return MyBase.IsValidContentName(value, parent)
      End Function

#End Region

      ''' <summary>
      ''' XORs the base hash with each field's hash under the same comparer, covering the same
      ''' fields that Equivalents compares.
      ''' </summary>
      Protected Overrides Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
                 comparer.GetHashCode(BackgroundFillMode) Xor
                 comparer.GetHashCode(BackgroundFillColor) Xor
                 comparer.GetHashCode(BackgroundFillPrintColor) Xor
                 comparer.GetHashCode(IsBoundaryVisible) Xor
                 comparer.GetHashCode(BoundaryColor) Xor
                 comparer.GetHashCode(BoundaryPrintColor) Xor
                 comparer.GetHashCode(BoundaryLinetype) Xor
                 comparer.GetHashCode(BoundaryLineWeight) Xor
                 comparer.GetHashCode(SectionFillRule) Xor
                 comparer.GetHashCode(HatchPattern) Xor
                 comparer.GetHashCode(HatchScale) Xor
                 comparer.GetHashCode(HatchRotation) Xor
                 comparer.GetHashCode(HatchPatternColor) Xor
                 comparer.GetHashCode(HatchPatternPrintColor) Xor
                 comparer.GetHashCode(HatchPatternLineWeight)
      End Function
#Region "Equivalency"
      ''' <summary>
      ''' Strongly typed equality uses default equivalence.
      ''' </summary>
      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' An object that is not Attributes becomes Nothing through TryCast before the comparison.
      ''' </summary>
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Checks base equivalence first, then every style field in turn under the supplied comparer.
      ''' The first mismatch stops the chain.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer) AndAlso
                 comparer.Equivalents(BackgroundFillMode, other.BackgroundFillMode) AndAlso
                 comparer.Equivalents(BackgroundFillColor, other.BackgroundFillColor) AndAlso
                 comparer.Equivalents(BackgroundFillPrintColor, other.BackgroundFillPrintColor) AndAlso
                 comparer.Equivalents(IsBoundaryVisible, other.IsBoundaryVisible) AndAlso
                 comparer.Equivalents(BoundaryColor, other.BoundaryColor) AndAlso
                 comparer.Equivalents(BoundaryPrintColor, other.BoundaryPrintColor) AndAlso
                 comparer.Equivalents(BoundaryLinetype, other.BoundaryLinetype) AndAlso
                 comparer.Equivalents(BoundaryLineWeight, other.BoundaryLineWeight) AndAlso
                 comparer.Equivalents(SectionFillRule, other.SectionFillRule) AndAlso
                 comparer.Equivalents(HatchPattern, other.HatchPattern) AndAlso
                 comparer.Equivalents(HatchScale, other.HatchScale) AndAlso
                 comparer.Equivalents(HatchRotation, other.HatchRotation) AndAlso
                 comparer.Equivalents(HatchPatternColor, other.HatchPatternColor) AndAlso
                 comparer.Equivalents(HatchPatternPrintColor, other.HatchPatternPrintColor) AndAlso
                 comparer.Equivalents(HatchPatternLineWeight, other.HatchPatternLineWeight)
      End Function

      Private Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function
#End Region

      ''' <summary>
      ''' Wraps these attributes in a new ModelSectionStyle.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelSectionStyle(Me)
      End Function

      ''' <summary>
      ''' Reference identity with None's attributes gives "(None)". An unnamed set gives "(Custom)",
      ''' and anything else gives the base text.
      ''' </summary>
      Public Overrides Function ToString() As String
        Return If(Me Is ModelSectionStyle.None.Attribs, "(None)",
           If(Path.IsDefaultOrEmpty, "(Custom)",
           MyBase.ToString))
      End Function

      Public Overloads Shared Widening Operator CType(ByVal path As String) As Attributes
        ' Nothing stays Nothing. Any other string becomes attributes with only the path set.
        Return If(path Is Nothing, Nothing, New Attributes With {.Path = path})
      End Operator

      ''' <summary>
      ''' Reads a document style into attributes. Linetype and hatch indices resolve against the
      ''' given document, falling back to the active document.
      ''' </summary>
      Friend Overloads Shared Function From(ByVal sectionStyle As DocObjects.SectionStyle, Optional ByVal document As RhinoDoc = Nothing) As Attributes
        If sectionStyle Is Nothing Then
          Return Nothing
        Else
          If document Is Nothing Then
            document = Instances.ActiveRhinoDoc
          End If

          ' A linetype table index takes precedence. A negative index means the style carries its
          ' own linetype object, which is converted directly.
          Dim linetype As ModelLinetype = If(sectionStyle.BoundaryLinetypeIndex >= 0, ModelLinetype.FromIndex(document, sectionStyle.BoundaryLinetypeIndex), CType(sectionStyle.GetBoundaryLinetype(), ModelLinetype))
          ' A negative hatch index gives no hatch, which is stored below as
          ' ModelHatchPattern.None.
          Dim hatch As ModelHatchPattern = If(sectionStyle.HatchIndex >= 0, ModelHatchPattern.FromIndex(document, sectionStyle.HatchIndex), Nothing)

          ' All fifteen style fields are filled, and a missing linetype or hatch becomes its None
          ' value, so attributes read from a document leave nothing unset.
          Return New Attributes With {.Path = ModelContentName.From(sectionStyle),
                                      .BackgroundFillMode = sectionStyle.BackgroundFillMode,
                                      .BackgroundFillColor = sectionStyle.BackgroundFillColor,
                                      .BackgroundFillPrintColor = sectionStyle.BackgroundFillPrintColor,
                                      .IsBoundaryVisible = sectionStyle.BoundaryVisible,
                                      .BoundaryColor = sectionStyle.BoundaryColor,
                                      .BoundaryPrintColor = sectionStyle.BoundaryPrintColor,
                                      .BoundaryLinetype = If(linetype, ModelLinetype.None),
                                      .BoundaryLineWeight = If(sectionStyle.BoundaryPlotWeightMillimeters < -10, Double.NaN, sectionStyle.BoundaryPlotWeightMillimeters),
                                      .SectionFillRule = sectionStyle.SectionFillRule,
                                      .HatchPattern = If(hatch, ModelHatchPattern.None),
                                      .HatchScale = sectionStyle.HatchScale,
                                      .HatchRotation = sectionStyle.HatchRotationRadians,
                                      .HatchPatternColor = sectionStyle.HatchPatternColor,
                                      .HatchPatternPrintColor = sectionStyle.HatchPatternPrintColor,
                                      .HatchPatternLineWeight = If(sectionStyle.HatchPatternPlotWeightMillimeters < -10, Double.NaN, sectionStyle.HatchPatternPlotWeightMillimeters)}
        End If
      End Function

#Region "Io"
      ''' <summary>
      ''' Writes the base data first, then each field under its own key. ReadData must keep the same
      ''' keys. The boundary linetype is written as a chunk, while the hatch pattern goes through
      ''' ModelData.Write.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "BackgroundFillMode", BackgroundFillMode)
        ModelData.Write(writer, "BackgroundFillColor", BackgroundFillColor)
        ModelData.Write(writer, "BackgroundFillPrintColor", BackgroundFillPrintColor)
        ModelData.Write(writer, "IsBoundaryVisible", IsBoundaryVisible)
        ModelData.Write(writer, "BoundaryColor", BoundaryColor)
        ModelData.Write(writer, "BoundaryPrintColor", BoundaryPrintColor)
        WriteChunk(writer, "BoundaryLinetype", BoundaryLinetype)
        ModelData.Write(writer, "BoundaryLineWeight", BoundaryLineWeight)
        ModelData.Write(writer, "SectionFillRule", SectionFillRule)
        ModelData.Write(writer, "HatchPattern", HatchPattern)
        ModelData.Write(writer, "HatchScale", HatchScale)
        ModelData.Write(writer, "HatchRotation", HatchRotation)
        ModelData.Write(writer, "HatchPatternColor", HatchPatternColor)
        ModelData.Write(writer, "HatchPatternPrintColor", HatchPatternPrintColor)
        ModelData.Write(writer, "HatchPatternLineWeight", HatchPatternLineWeight)

        Return True
      End Function

      ''' <summary>
      ''' Mirrors WriteData. A failing base read stops before any style field is read.
      ''' </summary>
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "BackgroundFillMode", BackgroundFillMode)
        ModelData.Read(reader, "BackgroundFillColor", BackgroundFillColor)
        ModelData.Read(reader, "BackgroundFillPrintColor", BackgroundFillPrintColor)
        ModelData.Read(reader, "IsBoundaryVisible", IsBoundaryVisible)
        ModelData.Read(reader, "BoundaryColor", BoundaryColor)
        ModelData.Read(reader, "BoundaryPrintColor", BoundaryPrintColor)
        ReadChunk(reader, "BoundaryLinetype", BoundaryLinetype)
        ModelData.Read(reader, "BoundaryLineWeight", BoundaryLineWeight)
        ModelData.Read(reader, "SectionFillRule", SectionFillRule)
        ModelData.Read(reader, "HatchPattern", HatchPattern)
        ModelData.Read(reader, "HatchScale", HatchScale)
        ModelData.Read(reader, "HatchRotation", HatchRotation)
        ModelData.Read(reader, "HatchPatternColor", HatchPatternColor)
        ModelData.Read(reader, "HatchPatternPrintColor", HatchPatternPrintColor)
        ModelData.Read(reader, "HatchPatternLineWeight", HatchPatternLineWeight)

        Return True
      End Function
#End Region

      ''' <summary>
      ''' Freezes the attributes together with the nested hatch pattern and boundary linetype.
      ''' </summary>
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Dim frozen = CType(MyBase.AsFrozen, Attributes)
        ' cloned records whether the base result already differs bitwise from this instance.
        ' CloneOnWrite receives that flag before a nested value is replaced.
        Dim cloned As Boolean = Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(frozen, Me)

        ' A frozen nested value is stored only when freezing changed it; otherwise frozen stays
        ' exactly the base result.
        Dim frozenHatchPattern As ModelHatchPattern = CType(HatchPattern?.AsFrozen(True), ModelHatchPattern)
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(HatchPattern, frozenHatchPattern) Then
          CloneOnWrite(cloned, frozen).HatchPattern = frozenHatchPattern
        End If
        Dim linetype As ModelLinetype = CType(BoundaryLinetype?.AsFrozen(True), ModelLinetype)
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(BoundaryLinetype, linetype) Then
          CloneOnWrite(cloned, frozen).BoundaryLinetype = linetype
        End If

        Return frozen
      End Function

    End Class

    ''' <summary>
    ''' Links ModelSectionStyle content to the document's section style table. It builds document
    ''' objects from attributes and finds, adds or modifies table entries during a push.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelSectionStyle, DocObjects.SectionStyle)

      Public Sub New()
      End Sub

      Public Overrides ReadOnly Property ContentType As Rhinoceros.ContentType
        Get
          Return Rhinoceros.ContentType.SectionStyles
        End Get
      End Property

      ''' <summary>
      ''' Creates a fresh, unregistered SectionStyle and copies only the fields that are set, so
      ''' unset fields keep the SectionStyle defaults. Linetype and hatch are pushed as references
      ''' first, so their indices point into the target.
      ''' </summary>
      Friend Shared Function PushAttributes(ByVal context As PushContentContext, ByVal source As ModelSectionStyle) As DocObjects.SectionStyle
        If source Is Nothing Then
          Return Nothing
        Else
          Dim style As New DocObjects.SectionStyle()
          If Not source.Path.IsDefaultOrEmpty Then
            style.Name = CStr(source.Path)
          End If
          If source.BackgroundFillMode.HasValue Then
            style.BackgroundFillMode = source.BackgroundFillMode.Value
          End If
          If source.BackgroundFillColor.HasValue Then
            style.BackgroundFillColor = source.BackgroundFillColor.Value
          End If
          If source.BackgroundFillPrintColor.HasValue Then
            style.BackgroundFillPrintColor = source.BackgroundFillPrintColor.Value
          End If
          If source.IsBoundaryVisible.HasValue Then
            style.BoundaryVisible = source.IsBoundaryVisible.Value
          End If
          If source.BoundaryColor.HasValue Then
            style.BoundaryColor = source.BoundaryColor.Value
          End If
          If source.BoundaryPrintColor.HasValue Then
            style.BoundaryPrintColor = source.BoundaryPrintColor.Value
          End If
          If source.BoundaryLinetype IsNot Nothing Then
            ' Three outcomes: no linetype pushed clears both the index and the embedded linetype;
            ' a linetype outside any table (negative index) is embedded; a table linetype is
            ' referenced by index and the embedded copy is cleared.
            Dim linetype As DocObjects.Linetype = ModelLinetype.PushReference(context, source.BoundaryLinetype)
            If linetype Is Nothing Then
              style.BoundaryLinetypeIndex = RhinoMath.UnsetIntIndex
              style.SetBoundaryLinetype(Nothing)
            ElseIf linetype.Index < 0 Then
              style.BoundaryLinetypeIndex = RhinoMath.UnsetIntIndex
              style.SetBoundaryLinetype(linetype)
            Else
              style.BoundaryLinetypeIndex = linetype.Index
              style.SetBoundaryLinetype(Nothing)
            End If
          End If
          If source.BoundaryLineWeight.HasValue Then
            ' NaN goes back as -10, the reverse of the mapping in Attributes.From.
            style.BoundaryPlotWeightMillimeters = If(Double.IsNaN(source.BoundaryLineWeight.Value), -10.0, source.BoundaryLineWeight.Value)
          End If
          If source.SectionFillRule.HasValue Then
            style.SectionFillRule = source.SectionFillRule.Value
          End If
          If source.HatchScale.HasValue Then
            style.HatchScale = source.HatchScale.Value
          End If
          If source.HatchRotation.HasValue Then
            style.HatchRotationRadians = source.HatchRotation.Value
          End If
          If source.HatchPatternColor.HasValue Then
            style.HatchPatternColor = source.HatchPatternColor.Value
          End If
          If source.HatchPatternPrintColor.HasValue Then
            style.HatchPatternPrintColor = source.HatchPatternPrintColor.Value
          End If
          If source.HatchPattern IsNot Nothing Then
            ' A hatch that cannot be pushed leaves the index unset.
            style.HatchIndex = If(ModelHatchPattern.PushReference(context, source.HatchPattern)?.Index, RhinoMath.UnsetIntIndex)
          End If
          If source.HatchPatternLineWeight.HasValue Then
            style.HatchPatternPlotWeightMillimeters = If(Double.IsNaN(source.HatchPatternLineWeight.Value), -10.0, source.HatchPatternLineWeight.Value)
          End If
          Return style
        End If
      End Function

      ''' <summary>
      ''' Pushes one style and returns its id in braces through externalId. None needs no document
      ''' object and reports the empty Guid. With Find permission, an existing style is located by
      ''' runtime id and then by name; without it, a fresh numbered name is generated. Add creates a
      ''' missing style, and Modify rewrites a non-reference style whose attributes differ.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal content As ModelSectionStyle, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        If content.IsNone Then
          externalId = $"{{{Guid.Empty}}}"
          Return True
        End If

        ' canLocate needs Locate permission and a default batch for this content type; only then
        ' is the runtime id used.
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim canLocate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(Me.ContentType).IsDefault

        ' Unnamed (custom) styles are not pushed as table entries, and the result of
        ' context.Warning is returned instead.
        If content.Path.IsDefaultOrEmpty Then
          Return context.Warning($"{content.TypeName} is unnamed")
        End If

        Dim contentName As ModelContentName = context.Path(content)
        If Not DocObjects.ModelComponent.IsValidComponentName(CStr(contentName)) Then
          Return context.Warning($"'{contentName}' is not a valid {content.TypeName} name.")
        End If

        Dim targetId As Guid? = If(canLocate, content.RuntimeId(context.Target), Nothing)
        Dim style As DocObjects.SectionStyle = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If targetId.HasValue Then
            ' An empty runtime id fails the push outright.
            If targetId.Value = Guid.Empty Then Return False
            style = TryCast(context.Target.Manifest.FindId(targetId.Value, DocObjects.ModelComponentType.SectionStyle), DocObjects.SectionStyle)
            ' A component found by id but with a negative index is not a table entry and is
            ' discarded, so the name lookup runs instead.
            If style IsNot Nothing AndAlso style.Index < 0 Then style = Nothing
          End If

          If style Is Nothing Then
            ' Falls back to a name lookup, which fails straight away when there is no name.
            If contentName.IsDefaultOrEmpty Then Return False
            style = TryCast(context.Target.Manifest.FindName(CStr(contentName), DocObjects.ModelComponentType.SectionStyle, Guid.Empty), DocObjects.SectionStyle)
          ElseIf style.IsDeleted AndAlso Not context.Permisions.HasFlag(PushContentPermissions.Add) Then
            ' A deleted style found by id is kept only when Add permission exists; otherwise the
            ' push fails.
            Return False
          End If
        Else
          ' Without Find permission, a counter is appended to make a new unique name. "Section
          ' Style" becomes "Section Style (1)", or "(2)" when "(1)" already exists. Style stays
          ' Nothing here, so only Add can produce a result.
          contentName = If(contentName.IsDefaultOrEmpty, "Section Style", contentName)
          Dim counter As Integer = 0
          Dim candidate As String
          Do
            counter += 1
            candidate = $"{contentName} ({counter})"
          Loop While context.Target.SectionStyles.FindName(candidate) IsNot Nothing
          contentName = candidate
        End If

        ' A new style reuses the located runtime id when there is one, otherwise it gets a new
        ' Guid. A negative table result means the add failed.
        If style Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          style = PushAttributes(context, content)
          style.Id = If(targetId, Guid.NewGuid())
          style.Name = CStr(contentName)
          Dim added As Integer = context.Target.SectionStyles.Add(style)
          If added < 0 Then Return False
          ' The freshly added style is made modifiable and re-read from the table before it is
          ' tracked with this context.
          canModify = True
          style = context.Target.SectionStyles(added)
          TrackContent(style, context.TrackingId)
        End If

        If style IsNot Nothing Then
          If canModify Then
            ' Reference styles are never modified. A primary push fails on them, and a secondary
            ' push keeps them as found.
            If style.IsReference Then
              If context.Primary Then Return False
            ElseIf Not If(IsContentTracked(style, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence).Equivalents(content.Attribs, CType(style, ModelSectionStyle).Attribs) Then
              Dim index As Integer = style.Index
              style = PushAttributes(context, content)
              style.Name = CStr(contentName)
              If Not context.Target.SectionStyles.Modify(style, index, True) Then Return False
              ' Re-reads the entry so the returned id comes from the table after the modification.
              style = context.Target.SectionStyles(index)
            End If
          End If
        End If

        ' A Nothing style yields "{}" and a False result.
        externalId = $"{{{style?.Id}}}"
        Return style IsNot Nothing
      End Function
    End Class
  End Class
End Namespace
