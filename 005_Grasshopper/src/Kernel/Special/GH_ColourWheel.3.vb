' Colour-wheel parameter that turns incoming integers into colour palettes, with the palette
' layout held in a GH_ColourWheelState shared with GH_ColourWheelAttributes, which draws it and
' edits its grips. The context menu switches the state's style, while solving reads integers from
' every source, puts each one in its own branch and asks the state for one palette per branch.
' Each style change records undo first, then changes the state, then expires the solution, so undo
' holds the earlier layout and outputs follow the new one. The state also travels with the file
' through Write/Read and as an XML string through SaveState/LoadState.
Imports System.Drawing
Imports System.IO

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Special
  Public Class GH_ColourWheel
    Inherits Grasshopper.Kernel.GH_Param(Of Grasshopper.Kernel.Types.GH_Colour)
    Implements Grasshopper.Kernel.IGH_StateAwareObject

#Region "Constructors"
    ''' <summary>
    ''' New instances start from the Triad defaults; Read resets to the same style before loading.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("色轮", "Wheel", "创建一个色彩关联的调色板", "Params", "Input"))
      m_grips = New GH_ColourWheelState
      m_grips.SetDefault(GH_ColourWheelStyle.Triad)
    End Sub
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ColourWheelAttributes(Me)
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourWheel_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are combined, so the object is listed with tertiary exposure inside a
        ' dropdown.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")
      End Get
    End Property
#End Region

#Region "State"
    ''' <summary>
    ''' Every palette, menu action, drag and the file I/O read and write this one state object.
    ''' </summary>
    Private m_grips As GH_ColourWheelState
    Public Property State() As GH_ColourWheelState
      Get
        Return m_grips
      End Get
      Set(ByVal value As GH_ColourWheelState)
        ' A Nothing assignment is replaced by a fresh state; unlike the constructor, this path
        ' does not call SetDefault.
        If value Is Nothing Then value = New GH_ColourWheelState
        m_grips = value
      End Set
    End Property
#End Region

#Region "GUI"
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu) : GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu) : GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim item1 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "单色(&M)", AddressOf Me.Menu_MonochromaticClicked, My.Resources.Res_ContextMenu.ColourWheelMonochromatic)
      Dim item2 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "双色(&B)", AddressOf Me.Menu_BichromaticClicked, My.Resources.Res_ContextMenu.ColourWheelBichromatic)
      Dim item3 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "三色(&T)", AddressOf Me.Menu_TrichromaticClicked, My.Resources.Res_ContextMenu.ColourWheelTrichromatic)
      Dim item4 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "四色(&T)", AddressOf Me.Menu_TetrachromaticClicked, My.Resources.Res_ContextMenu.ColourWheelTetrachromatic)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim item5 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "互补(&C)", AddressOf Me.Menu_ComplementaryClicked, My.Resources.Res_ContextMenu.ColourWheelComplementary)
      Dim item6 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "三分(&T)", AddressOf Me.Menu_TriadClicked, My.Resources.Res_ContextMenu.ColourWheelTriad)
      Dim item7 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "四分(&T)", AddressOf Me.Menu_TetradClicked, My.Resources.Res_ContextMenu.ColourWheelTetrad)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      item1.ToolTipText = "单个连续的色彩范围。"
      item2.ToolTipText = "两个独立的色彩范围。"
      item3.ToolTipText = "三个独立的色彩范围。"
      item4.ToolTipText = "四个独立的色彩范围。"
      item5.ToolTipText = "两个互补色彩范围。"
      item6.ToolTipText = "三个等分布的色彩范围。"
      item7.ToolTipText = "四个等分布的色彩范围。"

      Menu_AppendObjectHelp(menu)
      Return True
    End Function

    Private Sub Menu_MonochromaticClicked(sender As Object, e As EventArgs)
      ' Choosing the style already active returns at once, so it leaves no undo record and
      ' triggers no recompute.
      If State.Style = GH_ColourWheelStyle.Monochromatic Then Return
      ' The undo record is taken before the state changes, so undoing restores the previous style.
      RecordUndoEvent("单色")

      State.Style = GH_ColourWheelStyle.Monochromatic
      ' The lowest-index grip is written back through SetGrip with its own value once the new
      ' style is set, so whatever SetGrip applies runs under the new style.
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ' Expiring with True recomputes, so downstream colours follow the new style.
      ExpireSolution(True)
    End Sub
    Private Sub Menu_BichromaticClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Bichromatic Then Return
      RecordUndoEvent("双色")

      State.Style = GH_ColourWheelStyle.Bichromatic
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub
    Private Sub Menu_TrichromaticClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Trichromatic Then Return
      RecordUndoEvent("三色")

      State.Style = GH_ColourWheelStyle.Trichromatic
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub
    Private Sub Menu_TetrachromaticClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Tetrachromatic Then Return
      RecordUndoEvent("四色")

      State.Style = GH_ColourWheelStyle.Tetrachromatic
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub

    Private Sub Menu_ComplementaryClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Complementary Then Return
      RecordUndoEvent("互补")

      State.Style = GH_ColourWheelStyle.Complementary
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub
    Private Sub Menu_TriadClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Triad Then Return
      RecordUndoEvent("三分")

      State.Style = GH_ColourWheelStyle.Triad
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub
    Private Sub Menu_TetradClicked(sender As Object, e As EventArgs)
      If State.Style = GH_ColourWheelStyle.Tetrad Then Return
      RecordUndoEvent("四分")

      State.Style = GH_ColourWheelStyle.Tetrad
      State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))

      ExpireSolution(True)
    End Sub
#End Region

#Region "Data processing"
    ''' <summary>
    ''' Builds the output from scratch on every collection; with no sources it stays empty.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      Me.VolatileData.Clear()
      If SourceCount = 0 Then Return

      ' Starts at 0 and is bumped by 3 before each palette, so branches get 3, 6, 9 and so on.
      Dim idx_l As Integer = 0
      Dim tree As New DataTree(Of Integer)
      For Each prov As IGH_Param In Sources
        prov.CollectData()
        ' Sources that neither collected nor computed are skipped instead of adding data.
        If (prov.Phase <> GH_SolutionPhase.Collected) AndAlso (prov.Phase <> GH_SolutionPhase.Computed) Then Continue For

        For iPath As Integer = 0 To prov.VolatileData.PathCount - 1
          Dim path As GH_Path = prov.VolatileData.Path(iPath)
          Dim list As System.Collections.IList = prov.VolatileData.Branch(iPath)

          If list.Count = 0 Then
            ' An empty incoming branch still reserves its path, so that path is not lost from the
            ' tree.
            tree.EnsurePath(path) : Continue For
          End If

          For Each item As Object In list
            Dim goo As IGH_Goo = DirectCast(item, IGH_Goo)

            ' A null item counts as the integer 0.
            If goo Is Nothing Then tree.Add(0, path) : Continue For

            Dim intgr As Integer = Nothing
            If GH_Convert.ToInt32(goo, intgr, GH_Conversion.Both) Then
              tree.Add(intgr, path)
            Else
              ' Items that cannot be converted add an error message and are left out; any others
              ' still produce palettes.
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "色轮只接受整数")
            End If
          Next
        Next
      Next
      ' Grafting gives each integer its own branch, which is why only item 0 of each branch is
      ' read below.
      tree.Graft(False)

      idx_l = 0
      For iPath As Integer = 0 To tree.BranchCount - 1
        idx_l += 3
        Dim path As GH_Path = tree.Path(iPath)
        ' Example: integers 5 and 8 become two branches; the first calls CreatePalette(3, 5), the
        ' second CreatePalette(6, 8).
        Dim list As List(Of Color) = Me.State.CreatePalette(idx_l, tree.Branch(path)(0))

        Dim temp As New List(Of GH_Colour)()
        For Each sample As Color In list
          temp.Add(New GH_Colour(sample))
        Next

        ' Each palette becomes a list of GH_Colour under the same grafted path as its integer.
        m_data.AppendRange(temp, path)
      Next

      ' Releases spare capacity left after the appends.
      m_data.TrimExcess()
    End Sub
#End Region

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The state is written ahead of the base data into the same writer, matching the order Read
      ' uses.
      Me.State.Write(writer)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Reading starts from the same Triad defaults the constructor uses, not from the state the
      ' object had before.
      Me.State.SetDefault(GH_ColourWheelStyle.Triad)
      Me.State.Read(reader)
      Return MyBase.Read(reader)
    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' The state is packed in a standalone chunk named "Wheel" and returned as XML; LoadState
      ' reads it back under the same name.
      Dim chunk As New GH_LooseChunk("Wheel")
      State.Write(chunk)
      Return chunk.Serialize_Xml()
    End Function
    Public Sub LoadState(stateXml As String) Implements IGH_StateAwareObject.LoadState
      Dim chunk As New GH_LooseChunk("Wheel")
      chunk.Deserialize_Xml(stateXml)
      ' Unlike Read, no SetDefault runs first, so the XML is read straight into the current state.
      State.Read(chunk)
    End Sub
#End Region

  End Class
End Namespace
