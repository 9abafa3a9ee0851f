' Turns integers arriving from the parameter's sources into palettes of GH_Colour values. The
' wheel's style and grip positions live in one GH_ColourWheelState held in m_grips. The
' context-menu handlers change that state, CollectVolatileData_FromSources reads it to build
' palettes, and Write/Read and SaveState/LoadState persist it. Each style change records an undo
' step before changing the state, then expires the solution so the palettes are rebuilt. Canvas
' drawing and grip dragging go through GH_ColourWheelAttributes, which CreateAttributes creates.
Imports System.Collections.Generic
Imports System.IO
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special

Imports Rhino.Geometry
Imports Rhino.Display

Namespace Grasshopper.Kernel.Special
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")> _
  Public Class GH_ColourWheel
    Inherits GH_Param(Of GH_Colour)
    Implements IGH_StateAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour Wheel", "Wheel", "Creates a palette of related colours", "Params", "Input"))

      ' The state object is created here, before SetDefault is called on it, so a new wheel starts
      ' in the Triad style. Read resets the state to the same default before loading.
      m_grips = New GH_ColourWheelState()
      m_grips.SetDefault(GH_ColourWheelStyle.Triad)
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ColourWheelAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourWheel_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")
      End Get
    End Property

#Region "Persistent State"

    ''' <summary>
    ''' This one state object is shared by the menu handlers, the solution code, the serializers
    ''' and, through State, the attributes.
    ''' </summary>
    Protected m_grips As GH_ColourWheelState

    Public Property State() As GH_ColourWheelState
      Get
        Return m_grips
      End Get
      Set(ByVal value As GH_ColourWheelState)
        ' Nothing is replaced by a fresh default state, so code reading State or m_grips never
        ' gets a null reference.
        If value Is Nothing Then
          value = New GH_ColourWheelState()
        End If

        m_grips = value
      End Set
    End Property
#End Region

#Region "UI"
    ''' <summary>
    ''' Adds the standard wire and data-tree items, then two groups of style items separated from
    ''' each other, each bound to its own handler. Tooltips are set after all items are appended
    ''' because the returned ToolStripMenuItem references are needed for them.
    ''' </summary>
    Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim modentry As ToolStripMenuItem
      modentry = GH_DocumentObject.Menu_AppendItem(menu, "Monochromatic", New EventHandler(AddressOf Menu_MonochromaticClicked), My.Resources.Res_ContextMenu.ColourWheelMonochromatic)
      Dim mbientry As ToolStripMenuItem
      mbientry = GH_DocumentObject.Menu_AppendItem(menu, "Bichromatic", New EventHandler(AddressOf Menu_BichromaticClicked), My.Resources.Res_ContextMenu.ColourWheelBichromatic)
      Dim mtrientry As ToolStripMenuItem
      mtrientry = GH_DocumentObject.Menu_AppendItem(menu, "Trichromatic", New EventHandler(AddressOf Menu_TrichromaticClicked), My.Resources.Res_ContextMenu.ColourWheelTrichromatic)
      Dim mtetrentry As ToolStripMenuItem
      mtetrentry = GH_DocumentObject.Menu_AppendItem(menu, "Tetrachromatic", New EventHandler(AddressOf Menu_TetrachromaticClicked), My.Resources.Res_ContextMenu.ColourWheelTetrachromatic)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim gcoentry As ToolStripMenuItem
      gcoentry = GH_DocumentObject.Menu_AppendItem(menu, "Complementary", New EventHandler(AddressOf Menu_ComplementaryClicked), My.Resources.Res_ContextMenu.ColourWheelComplementary)
      Dim gtrientry As ToolStripMenuItem
      gtrientry = GH_DocumentObject.Menu_AppendItem(menu, "Triad", New EventHandler(AddressOf Menu_TriadClicked), My.Resources.Res_ContextMenu.ColourWheelTriad)
      Dim gtetrentry As ToolStripMenuItem
      gtetrentry = GH_DocumentObject.Menu_AppendItem(menu, "Tetrad", New EventHandler(AddressOf Menu_TetradClicked), My.Resources.Res_ContextMenu.ColourWheelTetrad)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      modentry.ToolTipText = "A single continuous range of colours."
      mbientry.ToolTipText = "Two separate colour ranges."
      mtrientry.ToolTipText = "Three separate colour ranges."
      mtetrentry.ToolTipText = "Four separate colour ranges."

      gcoentry.ToolTipText = "Two complementary colour ranges."
      gtrientry.ToolTipText = "Three distributed colour ranges."
      gtetrentry.ToolTipText = "Four distributed colour ranges."

      Menu_AppendObjectHelp(menu)
      Return True
    End Function

    ''' <summary>
    ''' Every style handler follows the same order. It returns early when the style is already
    ''' active, so no empty undo record or recompute happens. It records undo before changing
    ''' anything, so undo restores the previous style. It then switches the style, re-submits the
    ''' grip, and expires the solution.
    ''' </summary>
    Private Sub Menu_MonochromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Monochromatic Then
        RecordUndoEvent("Monochromatic")
        m_grips.Style = GH_ColourWheelStyle.Monochromatic
        ' Feeds the lowest grip its own current value back through SetGrip. Whatever SetGrip
        ' applies to that grip therefore runs under the newly assigned style.
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_BichromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Bichromatic Then
        RecordUndoEvent("Bichromatic")
        m_grips.Style = GH_ColourWheelStyle.Bichromatic
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TrichromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Trichromatic Then
        RecordUndoEvent("Trichromatic")
        m_grips.Style = GH_ColourWheelStyle.Trichromatic
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TetrachromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Tetrachromatic Then
        RecordUndoEvent("Tetrachromatic")
        m_grips.Style = GH_ColourWheelStyle.Tetrachromatic
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ComplementaryClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Complementary Then
        RecordUndoEvent("Complementary")
        m_grips.Style = GH_ColourWheelStyle.Complementary
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TriadClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Triad Then
        RecordUndoEvent("Triad")
        m_grips.Style = GH_ColourWheelStyle.Triad
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TetradClicked(ByVal sender As Object, ByVal e As EventArgs)
      If m_grips.Style <> GH_ColourWheelStyle.Tetrad Then
        RecordUndoEvent("Tetrad")
        m_grips.Style = GH_ColourWheelStyle.Tetrad
        m_grips.SetGrip(GH_ColourWheelGrip.LowestIndex, m_grips.GetGrip(GH_ColourWheelGrip.LowestIndex))
        ExpireSolution(True)
      End If
    End Sub

#End Region

#Region "Solution"

    ''' <summary>
    ''' Ignores the base collection. It reads every source's tree as integers, grafts them so each
    ''' integer sits in its own branch, and appends one palette per branch under that branch's path.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Clearing first means a wheel with no sources outputs an empty tree rather than stale
      ' palettes.
      m_data.Clear()

      If (SourceCount = 0) Then
        Return
      End If

      'Collect integer values
      Dim iTree As New DataTree(Of Integer)()

      For Each source As IGH_Param In Sources
        ' Each source is asked to collect before its phase is checked, so its VolatileData is
        ' current when read.
        source.CollectData()
        ' Only sources that reached the Collected or Computed phase contribute. Any other source
        ' adds nothing.
        If (source.Phase = GH_SolutionPhase.Collected) OrElse (source.Phase = GH_SolutionPhase.Computed) Then
          For ip As Integer = 0 To source.VolatileData.PathCount - 1
            Dim ipath As GH_Path = source.VolatileData.Path(ip)
            Dim ilist As IList = source.VolatileData.Branch(ip)
            ' An empty branch still gets its path created in the integer tree.
            If (ilist.Count = 0) Then
              iTree.EnsurePath(ipath)
              Continue For
            End If

            For Each item As IGH_Goo In ilist
              Dim x As Integer
              ' A null item counts as the integer 0.
              If (item Is Nothing) Then
                iTree.Add(0, ipath)
              ElseIf GH_Convert.ToInt32(item, x, GH_Conversion.Both) Then
                iTree.Add(x, ipath)
              Else
                ' An item that cannot convert raises an error message. The item is dropped, and
                ' the loop carries on with the rest.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The colour wheel must be supplied with integers")
              End If
            Next item
          Next ip
        End If
      Next source

      'Process each branch
      iTree.Graft(False)

      Dim total_grips As Integer = 0

      For ip As Integer = 0 To iTree.BranchCount - 1
        ' The counter passed to CreatePalette grows by 3 per branch. The first branch gets 3, the
        ' second 6, and the third 9. Reordering branches therefore changes which value each
        ' palette receives.
        total_grips += 3
        Dim path As GH_Path = iTree.Path(ip)
        ' After grafting, the branch's first item is the integer handed to CreatePalette.
        Dim palette_colours As List(Of Color) = m_grips.CreatePalette(total_grips, iTree.Branch(path)(0))
        Dim palette_goo As New List(Of GH_Colour)()

        For Each pcol As Color In palette_colours
          palette_goo.Add(New GH_Colour(pcol))
        Next

        ' Each palette is stored under the same path as its integer, so the output tree mirrors
        ' the grafted input paths.
        m_data.AppendRange(palette_goo, path)
      Next ip

      m_data.TrimExcess()
    End Sub


#End Region

#Region "IO"
    ''' <summary>
    ''' The state is written before the base data. Read loads in the same order.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      m_grips.Write(writer)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Resetting to Triad defaults first gives the state read a known starting point, instead of
      ' whatever the wheel held before.
      m_grips.SetDefault(GH_ColourWheelStyle.Triad)
      m_grips.Read(reader)
      Return MyBase.Read(reader)
    End Function
#End Region

    ''' <summary>
    ''' Only the wheel state is packed, into a loose chunk named "Wheel" and turned into XML.
    ''' LoadState rebuilds the same chunk and reads it back into m_grips without expiring the
    ''' solution.
    ''' </summary>
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Wheel")
      m_grips.Write(chunk)
      Return chunk.Serialize_Xml()
    End Function
    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Wheel")
      chunk.Deserialize_Xml(state)
      m_grips.Read(chunk)
    End Sub
  End Class
End Namespace
