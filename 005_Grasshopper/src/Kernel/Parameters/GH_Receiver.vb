' Receiver parameter that pulls data from every connected source into its own volatile tree and
' controls how its wires and source-count tag are displayed. CollectVolatileData_FromSources asks
' each source to collect and skips those not in the Collected or Computed phase. It merges
' generic-object trees in one call and copies other trees branch by branch. The context menu
' handlers change WireAppearance and DrawTag and redraw the canvas. Write and Read store these
' settings alongside the base data, and GH_ReceiverAttributes reads them when drawing. The Go to
' menu lists the sources and moves the active viewport onto the one that is clicked.
Imports System
Imports System.Drawing
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Parameters
  Public Class GH_Receiver
    Inherits GH_Param(Of IGH_Goo)

#Region " Members "
    ''' <summary>
    ''' By default wires show only for selection. Read also falls back to this value for any unknown
    ''' stored code.
    ''' </summary>
    Protected m_appearance As GH_WireAppearance = GH_WireAppearance.selected
    Protected m_drawtag As Boolean = True
#End Region

#Region " Sub Classes "
    ''' <summary>
    ''' These values are not cast on save or load. Write and Read map them to the codes 0, 1 and 2
    ''' explicitly.
    ''' </summary>
    Public Enum GH_WireAppearance As Integer
      never = 0
      selected = 1
      always = 2
    End Enum
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Designated constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Receiver", "Receiver", "A data receiver object.", "Params", "Primitive"))

    End Sub
#End Region

#Region " Overrides "
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ReceiverAttributes(Me)
    End Sub
#End Region

#Region " Sources "
    Protected Overrides Function InstantiateT() As IGH_Goo
      ' New items for this parameter are generic object wrappers.
      Return New GH_ObjectWrapper()
    End Function
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' The data is cleared before the source check, so a receiver without sources ends up empty
      ' instead of keeping old values.
      MyBase.ClearData()
      If Me.SourceCount = 0 Then Return

      For Each Source As IGH_Param In Me.Sources
        ' Each source is asked to collect before its data is read, so its phase reflects the
        ' current solution.
        Source.CollectData()    'Collect all the data of our input parameter...

        ' A source in any phase other than Collected or Computed contributes nothing this time,
        ' even if it holds data.
        If Source.Phase <> GH_SolutionPhase.Collected AndAlso Source.Phase <> GH_SolutionPhase.Computed Then Continue For
        'Don't merge from any initialised or actively solving values!
        If TypeOf Source Is Param_GenericObject Then
          'Careful merging needed in this case!
          m_data.MergeStructure(DirectCast(Source.VolatileData, GH_Structure(Of IGH_Goo)))
        Else
          'Manual append needed in this case
          For i As Integer = 0 To Source.VolatileData.PathCount - 1
            ' Paths and branches share one index, so each branch is appended under the path it had
            ' in the source.
            Dim p As GH_Path = Source.VolatileData.Paths(i)
            Dim list As IList = Source.VolatileData.Branch(i)

            ' An empty branch still creates its path, so the receiver keeps the source's tree
            ' shape, empty branches included.
            If list.Count = 0 Then
              m_data.EnsurePath(p)
            Else
              Dim items As New List(Of IGH_Goo)(list.Count)
              For j As Integer = 0 To list.Count - 1
                ' An element that is not IGH_Goo becomes Nothing through TryCast and is still
                ' added, so each branch keeps its item count.
                Dim item As IGH_Goo = TryCast(list(j), IGH_Goo)
                items.Add(item)
              Next

              ' Two sources that share a path end up in one branch, with the earlier source's
              ' items first.
              m_data.AppendRange(items, p)
            End If
          Next

        End If
      Next
      ' Spare list capacity is trimmed once, after all sources are merged.
      m_data.TrimExcess()
    End Sub
#End Region

#Region " Properties "
    Public Property WireAppearance As GH_WireAppearance
      Get
        Return m_appearance
      End Get
      Set(value As GH_WireAppearance)
        m_appearance = value
      End Set
    End Property
    Public Property DrawTag As Boolean
      Get
        Return m_drawtag
      End Get
      Set(value As Boolean)
        m_drawtag = value
      End Set
    End Property
#End Region

#Region " Overrides "
    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        Dim count As Integer = Me.VolatileDataCount
        Dim srcs As Integer = Me.SourceCount

        ' Example: 12 values from 3 sources read "12 values received from 3 emitters…". A new line
        ' and the volatile data description follow.
        Select Case srcs
          Case 0
            ' The format string has no placeholder, so TypeName is ignored and the text is always
            ' "Empty Receiver".
            Return String.Format("Empty Receiver", Me.TypeName)
          Case 1
            Return String.Format("{0} values received from 1 emitter…", count) + System.Environment.NewLine + VolatileDataDescription
          Case Else
            Return String.Format("{0} values received from {1} emitters…", count, srcs) + System.Environment.NewLine + VolatileDataDescription
        End Select
      End Get
    End Property
    Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
      Menu_AppendObjectNameEx(menu)
      Menu_AppendSeparator(menu)
      ' The three wire modes sit in a submenu, and the item matching the current WireAppearance is
      ' checked.
      Dim m_DspMenu As ToolStripMenuItem = Menu_AppendItem(menu, "Wire Display")
      Menu_AppendItem(m_DspMenu.DropDown, "Selected", AddressOf Menu_DrawSelectedClicked, True, WireAppearance = GH_WireAppearance.selected)
      Menu_AppendItem(m_DspMenu.DropDown, "Always", AddressOf Menu_DrawAlwaysClicked, True, WireAppearance = GH_WireAppearance.always)
      Menu_AppendItem(m_DspMenu.DropDown, "Never", AddressOf Menu_DrawNeverClicked, True, WireAppearance = GH_WireAppearance.never)
      Menu_AppendItem(menu, "Draw Tag", AddressOf Menu_DrawTagClicked, True, DrawTag)
      Menu_AppendSeparator(menu)
      Menu_AppendGotoSources(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendObjectHelp(menu)
      Return True
    End Function
    ''' <summary>
    ''' Each wire-mode handler sets the mode and redraws the canvas without expiring the solution.
    ''' </summary>
    Private Sub Menu_DrawNeverClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.WireAppearance = GH_WireAppearance.never
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawSelectedClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.WireAppearance = GH_WireAppearance.selected
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawAlwaysClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.WireAppearance = GH_WireAppearance.always
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawTagClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      ' Flips the current tag setting, so two clicks restore the original state.
      Me.DrawTag = Not Me.DrawTag
      Instances.RedrawCanvas()
    End Sub
    Protected Sub Menu_AppendGotoSources(ByVal menu As ToolStripDropDown)
      ' With no sources, the Go to item is added disabled and without a handler.
      If Me.SourceCount = 0 Then
        Menu_AppendItem(menu, "Go to…", Nothing, False)
      Else
        Dim m_main As ToolStripMenuItem = Menu_AppendItem(menu, "Go to…")

        For Each Source As IGH_Param In Me.Sources
          ' Each sub-item shows the source's path name and icon. Its Tag keeps the source object
          ' for the click handler to match.
          Dim m_obj As ToolStripMenuItem = Menu_AppendItem(m_main.DropDown, Source.Attributes.PathName, AddressOf Menu_GoToSourceClicked, Source.Icon_24x24)
          m_obj.Tag = Source
        Next
      End If
    End Sub
    Private Sub Menu_GoToSourceClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      For Each Source As IGH_Param In Me.Sources
        ' The match is by reference against the current Sources. If the tagged source is no longer
        ' connected, the click does nothing.
        If Source Is item.Tag Then
          Dim vport As Grasshopper.GUI.Canvas.GH_Viewport = Instances.ActiveCanvas.Viewport
          Dim box As RectangleF = Source.Attributes.Bounds
          Dim coord As PointF = New PointF(box.Left, box.Top)

          ' Moves the target to the centre of the source's bounds. Example: a box at (10, 20)
          ' sized 40 by 30 gives (30, 35).
          coord.X += 0.5F * box.Width
          coord.Y += 0.5F * box.Height

          ' A target-type named view at zoom 1 is applied to the active canvas, with 500 passed to
          ' SetToViewport.
          Dim view As GH_NamedView = New GH_NamedView(String.Empty, coord, 1.0F, GH_NamedViewType.target)
          view.SetToViewport(Instances.ActiveCanvas, 500)

          ' Stops at the first match, so only one source is ever focused per click.
          Exit For
        End If
      Next
    End Sub
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Help is built locally as formatted HTML, not fetched from the help server.
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      html.Title = "Data Receiver"
      html.Description = "A Data receiver object allows you to transmit data across a Grasshopper network without a visible connection wire. This is useful in cases where the complexity of a network erodes the readability. <BR><BR>" +
          " By default receiver wires are only drawn when the Object is selected, but you can disable them entirely via the menu."
      html.ContactURI = "https://forum.example/"
      html.AddRemark("When the wire is not shown, the Receiver object will have a little floating number in front of it which represents the number of sources it is receiving data from.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{F19B8C33-DFF2-4cc2-B95B-B4005FF3C10C}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Receiver_24x24
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The settings are written before the base data, under their own keys.
      writer.SetBoolean("DrawTag", Me.DrawTag)
      Select Case Me.WireAppearance
        ' Explicit codes: never is 0, selected is 1 and always is 2.
        Case GH_WireAppearance.never : writer.SetInt32("DrawWires", 0)
        Case GH_WireAppearance.selected : writer.SetInt32("DrawWires", 1)
        Case GH_WireAppearance.always : writer.SetInt32("DrawWires", 2)
      End Select

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' No ItemExists checks guard these reads, so both DrawTag and DrawWires are expected to be
      ' in the archive.
      Me.DrawTag = reader.GetBoolean("DrawTag")
      ' Any code other than 0 or 2, such as 7, maps to selected.
      Select Case reader.GetInt32("DrawWires")
        Case 0
          Me.WireAppearance = GH_WireAppearance.never
        Case 2
          Me.WireAppearance = GH_WireAppearance.always
        Case Else
          Me.WireAppearance = GH_WireAppearance.selected
      End Select

      ' The base data is read last, and its result becomes the return value.
      Return MyBase.Read(reader)
    End Function

#End Region


  End Class

End Namespace
