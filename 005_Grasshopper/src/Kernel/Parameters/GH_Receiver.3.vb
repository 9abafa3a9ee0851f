' Implements a floating parameter that gathers data from any number of sources and lets the user
' choose when its wires and source-count tag are drawn. During a solution
' CollectVolatileData_FromSources rebuilds this parameter's tree from every source that has
' finished collecting, keeping branch paths. The wire mode and tag flag are plain fields. The
' context-menu handlers change them and then force a canvas redraw. Write and Read persist them as
' the DrawTag boolean and the DrawWires integer before handing over to the base class.
Option Explicit On
Option Strict Off

Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes

Imports GH_IO.Serialization

Imports Rhino.Geometry
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas

Imports System
Imports Rhino.DocObjects
Imports System.Collections.Generic

Imports System.Linq
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents a Grasshopper data receiver object.
  ''' </summary>
  Public Class GH_Receiver
    Inherits GH_Param(Of IGH_Goo)

#Region " Construction and Destruction "
    ''' <summary>
    ''' Initializes a new instance of the GH_Receiver class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Receiver", "Receiver", "一个数据接收器对象.", "Params", "Primitive"))
    End Sub
    ''' <summary>
    ''' Replaces the default attributes with GH_ReceiverAttributes bound to this instance, so canvas
    ''' layout and drawing for the receiver go through that class.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ReceiverAttributes(Me)
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' The receiver carries data of any type, so an empty GH_ObjectWrapper serves as the blank
    ''' item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New GH_ObjectWrapper()
    End Function

    ''' <summary>
    ''' Rebuilds the data from scratch on every collection. The tree is cleared, then each source is
    ''' asked to collect its own data first. A source is merged only if it reached the Collected or
    ''' Computed phase, so sources in any other phase contribute nothing.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      Me.VolatileData.Clear()

      If Me.SourceCount <> 0 Then
        For Each source As IGH_Param In Me.Sources
          source.CollectData()
          If source.Phase = GH_SolutionPhase.Collected OrElse source.Phase = GH_SolutionPhase.Computed Then
            ' Generic-object sources already hold an IGH_Goo structure, so their whole tree is
            ' merged in one call. Every other source is copied branch by branch below.
            If TypeOf source Is Param_GenericObject Then
              Me.m_data.MergeStructure(DirectCast(source.VolatileData, GH_Structure(Of IGH_Goo)))
            Else
              ' Copies every branch under its original path. Example: a source holding {0;0} with
              ' three items and an empty {0;1} yields the same two paths here, with three goo in
              ' the first and none in the second.
              Dim i As Integer = 0
              Do While i < source.VolatileData.PathCount
                Dim path As GH_Path = source.VolatileData.Path(i)
                Dim booleans As IList = source.VolatileData.Branch(i)
                ' Without this step an empty branch would vanish. EnsurePath creates the path with
                ' no items, so the tree shape still matches the source.
                If (booleans.Count = 0) Then
                  Me.m_data.EnsurePath(path)
                Else
                  ' The untyped branch is copied into a typed list, with each element cast to
                  ' IGH_Goo, so it can be appended in a single range call.
                  Dim list As List(Of IGH_Goo) = New List(Of IGH_Goo)(booleans.Count)
                  For Each goo As IGH_Goo In booleans
                    list.Add(goo)
                  Next
                  Me.m_data.AppendRange(list, path)
                End If
                i += 1
              Loop
            End If
          End If
        Next

        ' Runs only when at least one source exists, releasing the spare capacity left after the
        ' merges.
        Me.m_data.TrimExcess()
      End If
    End Sub

    ''' <summary>
    ''' The values 0, 1 and 2 are the same integers that Write stores and Read maps back under
    ''' DrawWires.
    ''' </summary>
    Public Enum GH_WireAppearance
      never = 0
      selected = 1
      always = 2
    End Enum

    ''' <summary>
    ''' New receivers start in the selected-only mode, and Read also falls back to this mode for any
    ''' DrawWires value other than 0 or 2.
    ''' </summary>
    Private m_appearance As GH_WireAppearance = GH_WireAppearance.selected
    Public Property WireAppearance() As GH_WireAppearance
      Get
        Return Me.m_appearance
      End Get
      Set(ByVal value As GH_WireAppearance)
        Me.m_appearance = value
      End Set
    End Property


    ''' <summary>
    ''' On by default. It is flipped by the Draw Tag menu item and saved under the DrawTag key.
    ''' </summary>
    Private m_drawtag As Boolean = True
    Public Property DrawTag() As Boolean
      Get
        Return Me.m_drawtag
      End Get
      Set(ByVal value As Boolean)
        Me.m_drawtag = value
      End Set
    End Property

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Picks the text by source count. No sources gives a fixed empty-receiver string. One or more
    ''' sources give the item count and the source count, followed on a new line by the volatile
    ''' data description. Example: 12 items from 3 sources takes the Case Else branch with 12 and 3
    ''' filled in.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Dim item_count As Integer = Me.VolatileDataCount
        Dim source_count As Integer = Me.SourceCount

        Select Case (source_count)
          Case 0
            Return String.Format("空接收器", Me.TypeName)
          Case 1
            Return String.Format("{0}个从 1个发射器接收的值…", item_count) + Environment.NewLine + Me.VolatileDataDescription()
          Case Else
            Return String.Format("{0}个从 {1}个发射器接收的值…", item_count, source_count) + Environment.NewLine + Me.VolatileDataDescription()
        End Select
      End Get
    End Property
#End Region

#Region " GUI "

    ''' <summary>
    ''' Builds the context menu from the name entry, the Wire Display submenu and the Draw Tag
    ''' toggle. The submenu's three modes are checked to match the current setting. Go-to-source,
    ''' disconnect and help groups follow, separated by dividers. The function returns True after
    ''' appending everything.
    ''' </summary>
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
      Menu_AppendObjectNameEx(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim drawwires_menu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Wire Display")
      GH_DocumentObject.Menu_AppendItem(drawwires_menu.DropDown, "已选取(&S)", New EventHandler(AddressOf Menu_DrawSelectedClicked), True, Me.WireAppearance = GH_WireAppearance.selected)
      GH_DocumentObject.Menu_AppendItem(drawwires_menu.DropDown, "Always", New EventHandler(AddressOf Menu_DrawAlwaysClicked), True, Me.WireAppearance = GH_WireAppearance.always)
      GH_DocumentObject.Menu_AppendItem(drawwires_menu.DropDown, "Never", New EventHandler(AddressOf Menu_DrawNeverClicked), True, Me.WireAppearance = GH_WireAppearance.never)
      GH_DocumentObject.Menu_AppendItem(DirectCast(menu, ToolStrip), "Draw Tag", New EventHandler(AddressOf Menu_DrawTagClicked), True, Me.DrawTag)

      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendGotoSources(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendObjectHelp(menu)

      Return True
    End Function

    ''' <summary>
    ''' Each wire-mode handler only sets the mode and redraws the canvas. No solution is expired
    ''' here, because the mode changes drawing alone.
    ''' </summary>
    Private Sub Menu_DrawNeverClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.never
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawSelectedClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.selected
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawAlwaysClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.always
      Instances.RedrawCanvas()
    End Sub
    ''' <summary>
    ''' Inverts the stored flag rather than reading the menu item's check state.
    ''' </summary>
    Private Sub Menu_DrawTagClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.DrawTag = Not Me.DrawTag
      Instances.RedrawCanvas()
    End Sub

    ''' <summary>
    ''' With no sources, a single disabled go-to item is added and the method stops. Otherwise each
    ''' source gets a submenu entry labelled with its attribute path name and icon. The parameter
    ''' itself is stored in Tag for the click handler to find.
    ''' </summary>
    Protected Sub Menu_AppendGotoSources(ByVal menu As ToolStripDropDown)
      If Me.SourceCount = 0 Then
        GH_DocumentObject.Menu_AppendItem(DirectCast(menu, ToolStrip), "前往(&G)…", Nothing, False)
        Return
      End If

      Dim goto_menu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "前往(&G)…")
      For Each param As IGH_Param In Me.Sources
        GH_DocumentObject.Menu_AppendItem(goto_menu.DropDown, param.Attributes.PathName, AddressOf Menu_GoToSourceClicked, param.Icon_24x24).Tag = param
      Next
    End Sub
    ''' <summary>
    ''' Matches the clicked item to a source by reference through Tag. If that source was
    ''' disconnected after the menu was built, nothing matches and nothing happens.
    ''' </summary>
    Private Sub Menu_GoToSourceClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      For Each param As IGH_Param In Me.Sources
        If param Is item.Tag Then
          Dim viewport As Rectangle = Instances.ActiveCanvas.Viewport.ScreenPort

          ' Targets the centre of the source's bounds. For bounds at (100, 40) sized 60 by 20, the
          ' target is (130, 50).
          Dim bounds As RectangleF = param.Attributes.Bounds
          Dim location As PointF = New PointF(bounds.Left, bounds.Top)
          location.X += 0.5F * bounds.Width
          location.Y += 0.5F * bounds.Height

          ' An unnamed target view at zoom 1 is applied to the active canvas with 500 as the
          ' transition argument. The loop exits after the first match.
          Dim ghView As GH_NamedView = New GH_NamedView("", location, 1.0F, GH_NamedViewType.target)
          ghView.SetToViewport(Instances.ActiveCanvas, 500)
          Exit For
        End If
      Next

    End Sub

    ''' <summary>
    ''' Assembles the help page from a title, a description and one remark about the source-count
    ''' tag, then renders it to HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "数据接收器",
        .Description = "数据接收器对象允许你通过Grasshopper网络传输数据，而无需可见的连接线。这在网络的复杂性侵蚀可读性的情况下是有用的。 <BR><BR>默认情况下，接收器线仅在对象被选取时绘制，但可以通过菜单完全禁用它。",
        .ContactURI = "https://forum.example/"
      }

      html.AddRemark("当导线未显示时，接收器对象将在其前面有一个浮点数，表示正在接收数据的来源数.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

#Region " Code Output "

    ''' <summary>
    ''' Returns a new Guid built from the same constant text on each call, so every receiver reports
    ''' the same type identity.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{F19B8C33-DFF2-4cc2-B95B-B4005FF3C10C}")
      End Get
    End Property

#End Region

#Region " Resources "

    ''' <summary>
    ''' Hidden exposure keeps the receiver off the toolbar panels.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Receiver_24x24
      End Get
    End Property

#End Region

#Region " Serialization "

    ''' <summary>
    ''' Writes the custom fields first, then lets the base class write the rest and returns the base
    ''' result. An enum value outside the three named modes writes no DrawWires entry.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetBoolean("DrawTag", Me.DrawTag)

      Select Case Me.WireAppearance
        Case GH_WireAppearance.never
          writer.SetInt32("DrawWires", 0)
        Case GH_WireAppearance.selected
          writer.SetInt32("DrawWires", 1)
        Case GH_WireAppearance.always
          writer.SetInt32("DrawWires", 2)
      End Select

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Reads DrawTag and DrawWires before the base data. 0 maps to never, 2 to always, and 1 or any
    ''' other integer to selected, so unexpected numbers fall back to the default mode.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Me.DrawTag = reader.GetBoolean("DrawTag")

      Select Case reader.GetInt32("DrawWires")
        Case 0
          Me.WireAppearance = GH_WireAppearance.never
        Case 2
          Me.WireAppearance = GH_WireAppearance.always
        Case Else
          Me.WireAppearance = GH_WireAppearance.selected
      End Select

      Return MyBase.Read(reader)
    End Function

#End Region
  End Class


End Namespace
