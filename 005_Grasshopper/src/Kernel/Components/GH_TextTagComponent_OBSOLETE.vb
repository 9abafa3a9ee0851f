' Collects point and text pairs into a tag list during a solution, draws every tag in the
' component's wire colour, and bakes each one as a text dot. Its exposure is hidden, so the
' component does not appear in the toolbar. The list and the clipping box are rebuilt on the first
' iteration and grow on each later one, and the preview, the clipping box and the bake all read
' what the last solution left. The text height is seeded from the same "Text2DTagSize" setting as
' the colour-capable text tag component, is changed through TagHeight or the size menu, and is
' saved with the file.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Microsoft.VisualBasic

Namespace Grasshopper.Kernel.Components

  ''' <summary> Not used anymore </summary>
  Public Class GH_TextTagComponent_OBSOLETE
    Inherits GH_Component

#Region " Members "

    ''' <summary>
    ''' Tags from the current solution; replaced on iteration zero and emptied by ClearData.
    ''' </summary>
    Private m_tags As List(Of GH_TextTag)
    ''' <summary>
    ''' Bounding box of all tag locations, returned by ClippingBox.
    ''' </summary>
    Private m_clip_box As BoundingBox
    ''' <summary>
    ''' Text height, passed to the drawing call without any scaling.
    ''' </summary>
    Private m_height As Integer

#End Region

#Region " Construction/Destruction "

    Public Sub New()
      ' Registers with the same name and nickname as the colour-capable text tag component but
      ' under Vector/Point; the two are told apart by ComponentGuid.
      MyBase.New("Text Tag", "Tag", "Represents a list of text tags in a Rhino viewport", "Vector", "Point")
      m_tags = New List(Of GH_TextTag)
      m_height = Instances.Settings.GetValue("Text2DTagSize", 12)
    End Sub

#End Region

#Region " Properties "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddPointParameter("Location", "L", "Location of text tag", GH_ParamAccess.item)
      pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
      ' Both inputs are required; if either is missing, that iteration ends early.
      pManager.HideParameter(0)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      ' Nothing yet.
    End Sub

    Public Overrides Sub ClearData()
      MyBase.ClearData()
      ' Clearing the tags along with the base data keeps the preview and the bake from showing an
      ' expired solution.
      m_tags.Clear()
    End Sub

#End Region

#Region " Solution "

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      ' The first iteration starts over, so each later iteration adds to one shared set of tags.
      If (DA.Iteration = 0) Then
        m_clip_box = BoundingBox.Empty
        m_tags = New List(Of GH_TextTag)
      End If

      Dim init_point As Point3d = Point3d.Unset
      Dim init_string As String = Nothing

      If Not (DA.GetData(0, init_point)) Then Return
      If Not (DA.GetData(1, init_string)) Then Return
      ' These guards keep invalid points and empty text away from the GH_TextTag checks.
      If Not (init_point.IsValid) Then Return
      If init_string Is Nothing Then Return
      If init_string.Length = 0 Then Return

      ' The box grows in place from Empty; tags at (0,0,0) and (5,2,0) give a box from (0,0,0) to
      ' (5,2,0).
      m_clip_box.Union(init_point)
      m_tags.Add(New GH_TextTag(init_point, init_string))
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Text tags",
        .Description = "A text tag component allows you to draw text in the viewport as feedback items. Text and location are specified as input parameters. When text tags are baked they turn into Text Dots.",
        .ContactURI = "https://discourse.teltera.com/"
      }
      html.AddRemark("There is a bug in the TextTag component that sometimes results in incorrect text on the screen.", GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this component out of the toolbar panels.
        Return GH_Exposure.hidden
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
        Return New Guid("{4B3D38D3-0620-42e5-9AE8-0D4D9AD914CD}")
      End Get
    End Property

    ''' <summary>
    ''' Bake geometry to a Rhino Document
    ''' </summary>
    ''' <param name="doc">The document to bake geometry into.</param>
    ''' <param name="obj_ids">A list to contain baked objects ID Guids.</param>
    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid))
      MyBase.BakeGeometry(doc, obj_ids)

      doc.CreateDefaultAttributes()
      If Not m_tags Is Nothing Then
        ' Each tag with a valid point and non-empty text becomes one text dot, and its new object
        ' ID is appended to obj_ids in list order.
        For Each tag As GH_TextTag In m_tags
          If tag.m_P.IsValid Then
            If Not tag.m_T Is Nothing AndAlso tag.m_T.Length > 0 Then
              ' The dots are added without explicit attributes, so they take the document
              ' defaults.
              obj_ids.Add(doc.Objects.AddTextDot(tag.m_T, tag.m_P))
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
      Dim height As Integer = m_height
      ' All tags share one colour: the wire colour, or the selected wire colour while the
      ' component is selected.
      If Attributes.Selected Then
        col = args.WireColour_Selected
      End If

      For Each tag As GH_TextTag In m_tags
        ' The height goes to Draw2dText as stored; no UI scaling is applied.
        args.Display.Draw2dText(tag.m_T, col, tag.m_P, True, height)
      Next
    End Sub

#End Region

#Region " Text Size "

    Public Property TagHeight() As Integer
      Get
        Return m_height
      End Get
      Set(ByVal Value As Integer)
        m_height = Value
        ' The setter also writes the shared setting, so new components start at this height.
        Instances.Settings.SetValue("Text2DTagSize", Value)
      End Set
    End Property

    ''' <summary>
    ''' Parallel arrays: the name at index i labels the height at index i, so "Medium" means 18.
    ''' </summary>
    Private Shared _sizeNames() As String = New String() {"Titlin'", "Wee", "Teensy", "Small", "Medium", "Large"}
    Private Shared _sizeValues() As Integer = New Integer() {8, 10, 12, 14, 18, 22}
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      For i As Integer = 0 To _sizeNames.Length - 1
        ' The item whose value equals m_height is shown checked.
        With Menu_AppendItem(menu, _sizeNames(i), AddressOf MenuSizeClicked, True, (m_height = _sizeValues(i)))
          .Tag = _sizeValues(i)
        End With
      Next
    End Sub
    Private Sub MenuSizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim button As Windows.Forms.ToolStripMenuItem = TryCast(sender, Windows.Forms.ToolStripMenuItem)
      If Not button Is Nothing Then
        Dim new_value As Integer = CInt(button.Tag)
        ' Choosing the current size again records no undo and causes no redraw.
        If m_height <> new_value Then
          RecordUndoEvent("Tag Size: " & button.Text)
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
      ' A missing TagHeight entry loads as 12.
      m_height = 12
      reader.TryGetInt32("TagHeight", m_height)
      Return MyBase.Read(reader)
    End Function
#End Region

#Region " GH_TextTag "
    ''' <summary>
    ''' One tag: a location and a text, both set at construction.
    ''' </summary>
    Private Class GH_TextTag
      Public m_P As Point3d
      Public m_T As String
      Public Sub New(ByVal nPoint As Point3d, ByVal nText As String)
        ' Tracing.Assert reports the problem; the values are still stored.
        If Not nPoint.IsValid Then Tracing.Assert(New Guid("{3B02374E-C942-452c-9343-BD3E49484028}"), "GH_TextTag cannot be constructed with an invalid Point parameter")
        If String.IsNullOrEmpty(nText) Then Tracing.Assert(New Guid("{E7CE30AF-7CED-489c-82B0-E347DCE99080}"), "GH_TextTag cannot be constructed with a null or zero-length String parameter")
        m_P = nPoint : m_T = nText
      End Sub
    End Class
#End Region

  End Class

End Namespace
