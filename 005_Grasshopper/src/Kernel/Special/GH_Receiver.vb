' Implements a wireless receiver: a floating parameter that gathers data from all its sources,
' with drawing of the connecting wires controlled by two settings. CollectVolatileData_FromSources
' rebuilds the volatile data on each collection by copying every ready source's tree path by path.
' WireAppearance and DrawTag are read by GH_ReceiverAttributes when rendering and can be changed
' from the context menu. Write and Read persist both settings. The menu also lists each source so
' the canvas can be panned to it.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_Receiver
    Inherits Kernel.GH_Param(Of IGH_Goo)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Receiver", "Receiver", "A data receiver object.", "Params", "Primitive"))
    End Sub
#Region "customisation"

    ''' <summary>
    ''' The custom attributes read WireAppearance and DrawTag from this object when drawing.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ReceiverAttributes(Me)
    End Sub

#End Region

#Region "casting data"


    ''' <summary>
    ''' A blank instance of the generic parameter type is a GH_ObjectWrapper, since any goo is
    ''' accepted.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New GH_ObjectWrapper()
    End Function

#End Region

#Region "solution retrieval"

    ''' <summary>
    ''' Rebuilds the volatile data from scratch on each call; the order of sources decides the order
    ''' in which their data is appended.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      Me.VolatileData.Clear()

      ' With no sources the data stays empty and TrimExcess is skipped.
      If Me.SourceCount = 0 Then Return

      For Each source In Me.Sources
        ' Each source is asked to collect first, so its data is current before it is read.
        source.CollectData()

        ' Sources whose phase is neither Collected nor Computed are skipped, so their data is not
        ' copied.
        If source.Phase <> GH_SolutionPhase.Collected AndAlso source.Phase <> GH_SolutionPhase.Computed Then Continue For

        ' A generic-object source already holds a GH_Structure(Of IGH_Goo), so its whole tree is
        ' merged in one call.
        If TypeOf source Is Param_GenericObject Then
          m_data.MergeStructure(DirectCast(source.VolatileData, GH_Structure(Of IGH_Goo)))
        Else

          ' Other sources are copied branch by branch, keeping each branch under its original
          ' path.
          For i As Integer = 0 To source.VolatileData.PathCount - 1

            Dim path As GH_Path = source.VolatileData(i)
            Dim branch As IList = source.VolatileData.Branch(i)
            ' An empty branch still gets its path created, so the tree shape is preserved, e.g. an
            ' empty {0;1} branch still shows up as a path.
            If branch.Count = 0 Then
              m_data.EnsurePath(path)
            Else
              Dim vals As New List(Of IGH_Goo)(branch.Count)
              For Each data As IGH_Goo In branch
                vals.Add(data)
              Next
              ' Items are cast to IGH_Goo one by one and appended together under the same path.
              m_data.AppendRange(vals, path)
            End If

          Next

        End If

      Next
      ' Trims spare capacity once all sources are merged.
      m_data.TrimExcess()

    End Sub

#End Region

    ''' <summary>
    ''' Defaults to showing wires only on selection, matching the fallback used by Read.
    ''' </summary>
    Private m_appearance As GH_WireAppearance = GH_WireAppearance.selected
    Public Property WireAppearance As GH_WireAppearance
      Get
        Return m_appearance
      End Get
      Set(value As GH_WireAppearance)
        m_appearance = value
      End Set
    End Property

    ''' <summary>
    ''' The source-count tag is drawn by default whenever no wires are shown.
    ''' </summary>
    Private m_drawtag As Boolean = True
    Public Property DrawTag As Boolean
      Get
        Return m_drawtag
      End Get
      Set(value As Boolean)
        m_drawtag = value
      End Set
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        Dim data As Integer = Me.VolatileDataCount
        Dim sources As Integer = Me.SourceCount

        ' Chooses the text by source count, e.g. 1 source with 5 values gives "5 values received
        ' from 1 emitter…" followed by the data description; with 0 sources it is just "Empty
        ' Receiver".
        Select Case sources
          Case 0
            Return String.Format("Empty Receiver", TypeName)
          Case 1
            Return String.Format("{0} values received from 1 emitter…", data) + Environment.NewLine + Me.VolatileDataDescription
          Case Else
            Return String.Format("{0} values received from {1} emitters…", data, sources) + Environment.NewLine + Me.VolatileDataDescription
        End Select

      End Get
    End Property

    ''' <summary>
    ''' Builds a fixed menu: name, wire display options with the current one checked, tag toggle,
    ''' source navigation, disconnect, then help; it always returns True.
    ''' </summary>
    Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean

      Me.Menu_AppendObjectNameEx(menu)
      Menu_AppendSeparator(menu)
      With Menu_AppendItem(menu, "Wire Display")
        Menu_AppendItem(.DropDown, "Selected", AddressOf Menu_DrawSelectedClicked, True, Me.WireAppearance = GH_WireAppearance.selected)
        Menu_AppendItem(.DropDown, "Always", AddressOf Menu_DrawAlwaysClicked, True, Me.WireAppearance = GH_WireAppearance.always)
        Menu_AppendItem(.DropDown, "Never", AddressOf Menu_DrawNeverClicked, True, Me.WireAppearance = GH_WireAppearance.never)
      End With
      Menu_AppendItem(menu, "Draw Tag", AddressOf Menu_DrawTagClicked, True, Me.DrawTag)

      Menu_AppendSeparator(menu)

      Me.Menu_AppendGotoSources(menu)

      Menu_AppendSeparator(menu)

      Menu_AppendDisconnectWires(menu)

      Menu_AppendSeparator(menu)
      Menu_AppendObjectHelp(menu)

      Return True
    End Function
    ''' <summary>
    ''' Each wire-display and tag handler only changes the setting and redraws the canvas; no
    ''' solution is expired.
    ''' </summary>
    Private Sub Menu_DrawNeverClicked(sender As Object, e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.never
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawSelectedClicked(sender As Object, e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.selected
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawAlwaysClicked(sender As Object, e As EventArgs)
      Me.WireAppearance = GH_WireAppearance.always
      Instances.RedrawCanvas()
    End Sub
    Private Sub Menu_DrawTagClicked(sender As Object, e As EventArgs)
      Me.DrawTag = Not (Me.DrawTag)
      Instances.RedrawCanvas()
    End Sub
    ''' <summary>
    ''' Lists one entry per source, tagged with that source, so the click handler can find it.
    ''' </summary>
    Protected Sub Menu_AppendGotoSources(menu As ToolStripDropDown)

      ' With no sources a single disabled "Go to…" item is added instead of a submenu.
      If Me.SourceCount = 0 Then
        Menu_AppendItem(menu, "Go to…", Nothing, False)
        Return
      End If

      With Menu_AppendItem(menu, "Go to…")
        For Each source As IGH_Param In Me.Sources
          Menu_AppendItem(.DropDown, source.Attributes.PathName, AddressOf Menu_GoToSourceClicked, source.Icon_24x24).Tag = source
        Next
      End With

    End Sub
    ''' <summary>
    ''' Pans the active canvas to the centre of the chosen source, then stops at the first match.
    ''' </summary>
    Private Sub Menu_GoToSourceClicked(sender As Object, e As EventArgs)

      Dim it As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      For Each source As IGH_Param In Me.Sources

        ' Matching is by reference against the Tag set when the menu was built, so a source
        ' removed since then is simply not found.
        If source Is it.Tag Then

          Dim bounds As RectangleF = source.Attributes.Bounds

          ' Centre of the bounds, e.g. a box at (10, 20) sized 40x30 gives target (30, 35).
          Dim target As New PointF(bounds.Left, bounds.Top)
          target.X += 0.5F * bounds.Width
          target.Y += 0.5F * bounds.Height

          ' A target view at zoom 1.0 is applied to the active canvas with 500 passed to
          ' SetToViewport.
          Dim target_view As New GH_NamedView("", target, 1.0F, GH_NamedViewType.target)
          target_view.SetToViewport(Instances.ActiveCanvas, 500)

          Exit Sub

        End If

      Next


    End Sub

#Region "UI elements"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Data Receiver"
      html.Description = "A Data receiver object allows you to transmit data across a Grasshopper network " +
                         "without a visible connection wire. This is useful in cases where the complexity of a network " +
                         "erodes the readability. <BR><BR> " +
                         "By default receiver wires are only drawn when the Object is selected, but you can disable them entirely via the menu."
      html.ContactURI = "https://discourse.example/"
      html.AddRemark("When the wire is not shown, the Receiver object will have a little floating number in front of it which represents the number of sources it is receiving data from.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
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

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Receiver_24x24
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Stores wire appearance as 0 for never, 1 for selected and 2 for always, then lets the base
    ''' class write its own data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("DrawTag", m_drawtag)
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
    ''' DrawTag is read first, then the wire value; any number other than 0 or 2 is mapped to
    ''' selected.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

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

  End Class

End Namespace
