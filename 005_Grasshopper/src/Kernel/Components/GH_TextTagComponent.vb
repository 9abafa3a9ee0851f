' Collects point, text and optional colour triples from its inputs into a list of tags during a
' solution, draws them as screen-facing text in the viewport, and bakes them as text dots with a
' per-tag colour. SolveInstance rebuilds the tag list and clipping box on the first iteration and
' adds to them on each later one, so DrawViewportWires, ClippingBox and BakeGeometry all read the
' state left by the last solution. The text height lives in one field that is seeded from the
' application settings, changed through TagHeight or the size menu, and stored with the file
' through Write and Read.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Microsoft.VisualBasic

Namespace Grasshopper.Kernel.Components

  Public Class GH_TextTagComponent
    Inherits GH_Component

#Region " Members "

    ''' <summary>
    ''' Tags gathered in the current solution; replaced on iteration zero and emptied by ClearData.
    ''' </summary>
    Private m_tags As List(Of GH_TextTag)
    ''' <summary>
    ''' Union of all tag locations, reported through ClippingBox so the viewport keeps the tags in
    ''' view.
    ''' </summary>
    Private m_clip_box As BoundingBox
    ''' <summary>
    ''' Text height before UI scaling; starts from the "Text2DTagSize" setting, or 12 when that
    ''' setting is absent.
    ''' </summary>
    Private m_height As Integer

#End Region

#Region " Construction/Destruction "

    Public Sub New()
      MyBase.New("Text Tag", "Tag", "Represents a list of text tags in a Rhino viewport", "Display", "Dimensions")
      m_tags = New List(Of GH_TextTag)
      m_height = Instances.Settings.GetValue("Text2DTagSize", 12)
    End Sub

#End Region

#Region " Properties "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddPointParameter("Location", "L", "Location of text tag", GH_ParamAccess.item)
      pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
      pManager.AddColourParameter("Colour", "C", "Optional colour for tag", GH_ParamAccess.item)
      pManager.HideParameter(0)
      ' Only the colour may be left unconnected; a missing point or text makes SolveInstance skip
      ' that iteration.
      pManager(2).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      ' Nothing yet.
    End Sub

    Public Overrides Sub ClearData()
      MyBase.ClearData()
      ' Dropping the tags here keeps the preview and the bake from showing data of an expired
      ' solution.
      m_tags.Clear()
    End Sub

#End Region

#Region " Solution "

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      ' The first iteration starts a fresh list and an empty box, so the tags from every later
      ' iteration build up into one set for drawing and baking.
      If (DA.Iteration = 0) Then
        m_clip_box = BoundingBox.Empty
        m_tags = New List(Of GH_TextTag)
      End If

      Dim init_point As Point3d = Point3d.Unset
      Dim init_string As String = Nothing
      Dim init_color As Color = Color.Transparent

      If Not (DA.GetData(0, init_point)) Then Return
      If Not (DA.GetData(1, init_string)) Then Return
      ' The return value is ignored: with no colour the variable stays Transparent, and its alpha
      ' of zero later means the wire or attribute colour is used instead.
      Call DA.GetData(2, init_color)

      ' Invalid points and null or empty text are filtered here, so normal inputs never reach the
      ' checks in the GH_TextTag constructor.
      If Not (init_point.IsValid) Then Return
      If init_string Is Nothing Then Return
      If init_string.Length = 0 Then Return

      ' Union acts on the field itself and grows the box in place; starting from Empty, the first
      ' point gives a zero-size box at that point.
      m_clip_box.Union(init_point)
      m_tags.Add(New GH_TextTag(init_point, init_string, init_color))
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Text tags",
        .Description = "A text tag component allows you to draw little Strings in the viewport as feedback items. " &
          "Text and location are specified as input parameters. When text tags are baked they turn into Text Dots.",
        .ContactURI = "https://discourse.teltera.com/"
      }
      html.AddRemark("There is a bug in the TextTag component that sometimes results in incorrect text on the screen.", GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TextTag_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3B220754-4114-4170-B6C3-B286B86ED524}")
      End Get
    End Property

    ''' <summary>
    ''' Bake geometry to a Rhino Document
    ''' </summary>
    ''' <param name="doc">The document to bake geometry into.</param>
    ''' <param name="obj_ids">A list to contain baked objects ID Guids.</param>
    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid))
      ' Passes no attributes on, so the overload below falls back to the document defaults.
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid))
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      If m_tags IsNot Nothing Then
        For Each tag As GH_TextTag In m_tags
          If tag.m_P.IsValid Then
            If tag.m_T IsNot Nothing AndAlso tag.m_T.Length > 0 Then
              ' Each dot gets its own copy, so one tag's colour does not leak into the shared
              ' attributes or into later tags.
              Dim dup_att As Rhino.DocObjects.ObjectAttributes = att.Duplicate()
              ' Only a colour with some opacity overrides the attributes; a tag with ARGB
              ' (255,255,0,0) is baked red from the object, while the default Transparent keeps
              ' the colour source that att already had.
              If tag.m_C.A > 0 Then
                dup_att.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject
                dup_att.ObjectColor = tag.m_C
              End If
              obj_ids.Add(doc.Objects.AddTextDot(tag.m_T, tag.m_P, dup_att))
            End If
          End If
        Next
      End If
    End Sub

#End Region

#Region " Viewport "

    Public Overrides ReadOnly Property IsPreviewCapable As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property ClippingBox As BoundingBox
      Get
        Return m_clip_box
      End Get
    End Property

    Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)
      ' A locked component draws no preview.
      If Me.Locked Then Return
      If m_tags Is Nothing Then Return

      Dim col As Color = args.WireColour
      If (Attributes.Selected) Then col = args.WireColour_Selected

      ' The stored height is scaled once per draw, and that one size is used for every tag.
      Dim sz As Integer = Global_Proc.UiAdjust(m_height)
      For Each tag As GH_TextTag In m_tags
        ' Same alpha rule as baking: a transparent tag colour takes the wire colour, which becomes
        ' the selected wire colour while the component is selected.
        Dim tc As Color = If(tag.m_C.A = 0, col, tag.m_C)
        args.Display.Draw2dText(tag.m_T, tc, tag.m_P, True, sz)
      Next
    End Sub

#End Region

#Region " Text Size "

    Public Property TagHeight() As Integer
      Get
        Return m_height
      End Get
      Set(ByVal Value As Integer)
        ' The setter also updates the shared setting, so new text tag components start at this
        ' height.
        m_height = Value
        Grasshopper.Instances.Settings.SetValue("Text2DTagSize", Value)
      End Set
    End Property

    ''' <summary>
    ''' Names and heights pair up by index, so both arrays must keep the same length and order.
    ''' </summary>
    Private Shared _sizeNames() As String = New String() {"Titlin'", "Wee", "Teensy", "Small", "Medium", "Large"}
    Private Shared _sizeValues() As Integer = New Integer() {8, 10, 12, 14, 18, 22}
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      For i As Integer = 0 To _sizeNames.Length - 1
        ' An item is checked only when the current height equals its value exactly; a height of
        ' 16, which is not in the table, leaves no item checked.
        With Menu_AppendItem(menu, _sizeNames(i), AddressOf MenuSizeClicked, True, (m_height = _sizeValues(i)))
          .Tag = _sizeValues(i)
        End With
      Next
    End Sub
    Private Sub MenuSizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim button As Windows.Forms.ToolStripMenuItem = TryCast(sender, Windows.Forms.ToolStripMenuItem)
      If Not button Is Nothing Then
        ' The item's Tag was set to its integer height when the menu was built.
        Dim new_value As Integer = CInt(button.Tag)
        ' Picking the current size again records no undo event and causes no redraw.
        If m_height <> new_value Then
          RecordUndoEvent("Tag Size: " & button.Text)
          ' Only this component's height changes here; the shared setting read by the constructor
          ' stays as it is.
          m_height = new_value
          Instances.RedrawAll()
        End If
      End If
    End Sub

#End Region

#Region " IO "
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("TagHeight", m_height)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' A file without a TagHeight entry loads as 12, not as the value in the settings.
      m_height = 12
      reader.TryGetInt32("TagHeight", m_height)
      Return MyBase.Read(reader)
    End Function
#End Region

#Region " GH_TextTag "
    ''' <summary>
    ''' One drawable tag: a location, a text and a colour, all set at construction.
    ''' </summary>
    Private Class GH_TextTag
      Public m_P As Point3d
      Public m_T As String
      Public m_C As Color
      Public Sub New(ByVal nPoint As Point3d, ByVal nText As String, ByVal nColour As Color)
        ' Tracing.Assert reports the problem but does not stop construction; the values are stored
        ' either way.
        If Not nPoint.IsValid Then Tracing.Assert(New Guid("{3B02374E-C942-452c-9343-BD3E49484028}"), "GH_TextTag cannot be constructed with an invalid Point parameter")
        If String.IsNullOrEmpty(nText) Then Tracing.Assert(New Guid("{E7CE30AF-7CED-489c-82B0-E347DCE99080}"), "GH_TextTag cannot be constructed with a null or zero-length String parameter")
        m_P = nPoint : m_T = nText : m_C = nColour
      End Sub
    End Class
#End Region

  End Class

End Namespace
