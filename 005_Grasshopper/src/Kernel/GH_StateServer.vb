' Keeps named snapshots of object state for a document and puts them back into those objects on
' request. GH_State holds one snapshot: a table of state strings keyed by object Guid and sorted
' by that Guid. The user fills it by ticking objects in a dialog. GH_StateServer is the document's
' ordered list of snapshots; it records undo events when snapshots are added, replaced or deleted,
' and feeds stored strings back to matching objects on restore. Both classes serialize through
' GH_IO, with each snapshot written as a numbered chunk inside a "StateServer" chunk. An indented
' text logger and canvas state-tag layout and drawing classes follow.
Option Explicit On
Option Strict On

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports GH_IO
Imports GH_IO.Serialization

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents a serialized state
  ''' </summary>
  Public Class GH_State
    Implements GH_ISerializable

#Region " Constructors "
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies only the name and timestamp; the new instance starts with its own empty object table.
    ''' </summary>
    Public Sub New(ByVal other As GH_State)
      m_name = other.m_name
      m_date = other.m_date
    End Sub
#End Region

#Region " Fields "
    Private m_name As String
    Private m_date As DateTime
    ''' <summary>
    ''' Keyed by object instance Guid. Being a SortedList, positional access through Data(index),
    ''' Keys and Values follows Guid order rather than the order objects were added.
    ''' </summary>
    Private m_dbase As SortedList(Of Guid, String) = New SortedList(Of Guid, String)()
#End Region

#Region " Properties "
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the date and time this state was last updated.
    ''' </summary>
    Public ReadOnly Property LastModified() As DateTime
      Get
        Return m_date
      End Get
    End Property

    ''' <summary>
    ''' Get the number of objects that can be recovered through this state.
    ''' </summary>
    Public ReadOnly Property StateCount() As Integer
      Get
        Return m_dbase.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets a state object with the requested id from this state.
    ''' </summary>
    ''' <param name="id">Instance guid of the document object you want to access.</param>
    ''' <returns>The state associated with this Id.</returns>
    ''' <exception cref="System.Collections.Generic.KeyNotFoundException">Throws a KeyNotFoundException if no object with the requested Id was found.</exception>
    Default Public ReadOnly Property Data(ByVal id As Guid) As String
      Get
        Return m_dbase.Item(id)
      End Get
    End Property
    ''' <summary>
    ''' Positional lookup in Guid sort order, used with StateCount to walk every entry; an index
    ''' outside 0..StateCount-1 throws from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property Data(ByVal index As Integer) As String
      Get
        Return m_dbase.Values.Item(index)
      End Get
    End Property

    ''' <summary>
    ''' Gets direct access to source data for this state. Keys are Instance Guids, Values are object states.
    ''' </summary>
    Public ReadOnly Property StateData() As SortedList(Of Guid, String)
      Get
        Return m_dbase
      End Get
    End Property
#End Region

#Region " Methods - Public "
    Public Sub AddStateObject(ByVal obj As IGH_StateAwareObject, ByVal obj_id As Guid)
      ' Captures the object's state string at the moment of the call. Add throws if the Guid is
      ' already present, so each object appears at most once per snapshot.
      m_dbase.Add(obj_id, obj.SaveState)
    End Sub

    Public Sub RemoveStateObject(ByVal obj_id As Guid)
      ' A Guid that is not stored is ignored rather than treated as an error.
      If m_dbase.ContainsKey(obj_id) Then
        m_dbase.Remove(obj_id)
      End If
    End Sub

    Public Sub ClearStates()
      m_dbase.Clear()
    End Sub

    ''' <summary>
    ''' Gets data from parent object, creates a database of state strings.
    ''' </summary>
    Public Function CreateStateFromDocument(ByVal doc As GH_Document) As Integer

      Using gui_form As New GUI.GH_CreateStateDialog
        gui_form.AddAllDocumentObjects(doc)
        GH_WindowsFormUtil.CenterFormOnCursor(gui_form, True)

        ' Cancelling leaves this state's name, date and table untouched and reports -1, so callers
        ' can tell it apart from a confirmed but empty selection, which returns 0.
        If (gui_form.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK) Then
          Return -1
        End If

        Me.Name = gui_form.txtName.Text
        m_date = DateTime.Now

        ' Only entries left ticked in the dialog are captured; the cast throws for any ticked
        ' target that is not an IGH_StateAwareObject.
        For Each entry As GH_StateObjectFrontEnd In gui_form.StateList
          If entry.Include Then
            Me.AddStateObject(CType(entry.Target, IGH_StateAwareObject), entry.Target.InstanceGuid)
          End If
        Next

        ' Counts everything the table now holds, so entries added before this call are included in
        ' the result.
        Return m_dbase.Count
      End Using
    End Function
#End Region

#Region " IO "
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetString("Name", Me.Name)
      writer.SetDate("Date", Me.LastModified)

      ' The count is written first so Read knows how many indexed ID/Data pairs to fetch; the
      ' shared index i ties each Guid to its string.
      writer.SetInt32("StateCount", m_dbase.Count)
      For i As Integer = 0 To m_dbase.Count - 1
        writer.SetGuid("ID", i, m_dbase.Keys(i))
        writer.SetString("Data", i, m_dbase.Values(i))
      Next

      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      m_name = reader.GetString("Name")
      m_date = reader.GetDate("Date")

      ' The table is replaced rather than cleared, so a reference obtained earlier from StateData
      ' keeps the old contents.
      m_dbase = New SortedList(Of Guid, String)()
      Dim cnt As Integer = reader.GetInt32("StateCount")
      For i As Integer = 0 To cnt - 1
        Dim id As Guid = reader.GetGuid("ID", i)
        Dim str As String = reader.GetString("Data", i)
        ' A repeated Guid in the stream makes Add throw, ending the read.
        m_dbase.Add(id, str)
      Next

      Return True
    End Function
#End Region

  End Class

  ''' <summary>
  ''' An ordered list of snapshots owned by one document. Names are matched with ordinal,
  ''' case-sensitive comparison and the first match wins, while undo events and the index-based
  ''' methods address snapshots by list position.
  ''' </summary>
  Public Class GH_StateServer
    Inherits System.Collections.Generic.List(Of GH_State)
    Implements GH_ISerializable

#Region " Fields "
    Private m_owner As GH_Document
#End Region

#Region " Constructors "
    Public Sub New(ByVal owner As GH_Document)
      MyBase.New()
      m_owner = owner
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Names() As List(Of String)
      Get
        ' Builds a fresh list on each call in list order, so index n of the result names the
        ' snapshot at index n.
        Dim ret As List(Of String) = New List(Of String)()
        For Each item As GH_State In Me
          ret.Add(item.Name)
        Next
        Return ret
      End Get
    End Property

    ''' <summary>
    ''' Gets a reference to the parent document.
    ''' </summary>
    Public ReadOnly Property Owner() As GH_Document
      Get
        Return m_owner
      End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Creates a new set of stored state strings referencing Grasshopper objects in this document.
    ''' </summary>
    Public Function NewStateFromDocument() As GH_State
      Dim st As GH_State = New GH_State()
      ' Shows the modal dialog. A result of 0 or less covers both cancel (-1) and an empty
      ' selection; in either case nothing is recorded and Nothing is returned.
      Dim cnt As Integer = st.CreateStateFromDocument(Me.m_owner)
      If cnt <= 0 Then Return Nothing

      ' A snapshot whose name matches an existing one replaces it in place and keeps its index;
      ' e.g. saving "A" again while "A" sits at index 2 records a replace event for index 2 and
      ' overwrites that slot.
      For i As Integer = 0 To Me.Count - 1
        If st.Name.Equals(MyBase.Item(i).Name, StringComparison.Ordinal) Then
          ' The event is recorded before the slot is overwritten, while the old snapshot is still
          ' at index i.
          m_owner.UndoUtil.RecordReplaceStateEvent("State change", i, MyBase.Item(i), st)
          MyBase.Item(i) = st
          Return st
        End If
      Next
      ' Otherwise the event uses Me.Count, the index the new snapshot takes once it is appended.
      m_owner.UndoUtil.RecordAddStateEvent("Add state", Me.Count, st)
      MyBase.Add(st)
      Return st
    End Function

    Public Function RestoreState(ByVal name As String, ByRef restored_objects As Integer, ByRef missing_objects As Integer) As Boolean
      ' Both counts stay -1 when no snapshot has the requested name, separating "not found" from a
      ' restore that touched nothing.
      restored_objects = -1
      missing_objects = -1

      For i As Integer = 0 To Me.Count - 1
        Dim item As GH_State = MyBase.Item(i)
        If item.Name.Equals(name, StringComparison.Ordinal) Then
          Return RestoreState(i, restored_objects, missing_objects)
        End If
      Next

      Return False
    End Function

    Public Function RestoreState(ByVal index As Integer, ByRef restored_objects As Integer, ByRef missing_objects As Integer) As Boolean
      ' Convenience overload that always recomputes the document after restoring.
      Return RestoreState(index, True, restored_objects, missing_objects)
    End Function

    ''' <summary>
    ''' An out-of-range index throws from the List indexer. Both counts start from zero. Objects
    ''' that are absent or not IGH_StateAwareObject are counted as missing and skipped. Returns True
    ''' whenever the index is valid. No undo record is made here.
    ''' </summary>
    Public Function RestoreState(ByVal index As Integer, ByVal recompute As Boolean, ByRef restored_objects As Integer, ByRef missing_objects As Integer) As Boolean
      Dim state As GH_State = Me(index)
      restored_objects = 0
      missing_objects = 0
      ' Walks entries in Guid order, looks each id up in the owner document and hands its string
      ' to LoadState. Example: a 5-entry snapshot where one object was deleted and one is no
      ' longer state-aware gives restored 3, missing 2.
      For i As Integer = 0 To state.StateCount - 1
        Dim id As Guid = state.StateData.Keys(i)
        Dim val As String = state.StateData.Values(i)
        Dim obj As IGH_DocumentObject = m_owner.FindObject(id, False)
        If obj Is Nothing Then
          missing_objects += 1
          Continue For
        End If

        If (TypeOf obj Is IGH_StateAwareObject) = False Then
          missing_objects += 1
          Continue For
        End If

        CType(obj, IGH_StateAwareObject).LoadState(val)
        restored_objects += 1
      Next

      ' The new solution starts only after every object has loaded, so the recompute sees the
      ' whole restored state at once.
      If recompute Then
        m_owner.NewSolution(False)
      End If
      Return True
    End Function

    Public Function RemoveState(ByVal index As Integer) As Boolean
      ' Out-of-range indexes return False instead of letting RemoveAt throw.
      If index < 0 Then Return False
      If index >= Me.Count Then Return False

      ' Recorded before removal, so the undo event receives the snapshot and its former position.
      m_owner.UndoUtil.RecordRemoveStateEvent("Delete state", index, Me(index))

      Me.RemoveAt(index)

      Return True
    End Function
#End Region

#Region " IO "
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      ' With no snapshots no chunk is written. Read treats a missing "StateServer" chunk as an
      ' empty list, so both cases round-trip to the same result.
      If Me.Count = 0 Then Return True

      Dim state_chunk As GH_IWriter = writer.CreateChunk("StateServer")
      state_chunk.SetInt32("StateCount", Me.Count)

      For i As Integer = 0 To Me.Count - 1
        Dim item_chunk As GH_IWriter = state_chunk.CreateChunk("State", i)
        Me.Item(i).Write(item_chunk)
      Next

      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' Existing snapshots are dropped first, so reading always replaces the list and never merges
      ' into it.
      Me.Clear()

      Dim chnk As GH_IReader = reader.FindChunk("StateServer")
      If chnk Is Nothing Then
        Return True
      End If

      Dim nState As Integer = -1
      ' If the count field is absent, nState keeps -1 and the list stays empty.
      chnk.TryGetInt32("StateCount", nState)
      If nState <= 0 Then Return True

      For i As Integer = 0 To nState - 1
        Dim stateChunk As GH_IReader = chnk.FindChunk("State", i)
        ' Missing chunks and snapshots whose Read returns False are skipped, so the list can end
        ' up shorter than StateCount and later snapshots shift to lower indexes.
        If stateChunk IsNot Nothing Then
          Dim state As GH_State = New GH_State()
          If state.Read(stateChunk) Then
            MyBase.Add(state)
          End If
        End If
      Next
      Return True
    End Function
#End Region

  End Class

#Region " Debug Description "
  ''' <summary>
  ''' Builds a plain-text debug log in which each line is indented two spaces per open block;
  ''' CreateBlock and CloseBlock must be paired to keep braces and indentation aligned.
  ''' </summary>
  Public Class GH_DebugDescriptionWriter
    Private m_data As New Text.StringBuilder
    Private m_depth As Integer = 0

    Public ReadOnly Property Depth() As Integer
      Get
        Return m_depth
      End Get
    End Property

    Public Sub CreateBlock(ByVal name As String)
      Me.WriteLine(name)
      Me.WriteLine("{")
      m_depth += 1
    End Sub

    Public Sub CloseBlock()
      ' Extra closes at depth zero are ignored, so no stray "}" is written and the depth never
      ' goes negative.
      If Me.Depth = 0 Then Return
      ' Depth drops before the brace is written so "}" lines up with the block name; e.g. a block
      ' opened at depth 1 puts its name and "}" at two spaces and its contents at four.
      m_depth -= 1
      Me.WriteLine("}")
    End Sub

    Public Sub WriteLine()
      Me.WriteLine(String.Empty)
    End Sub

    Public Sub WriteLine(ByVal line As String)
      ' Nothing becomes an empty line so the indentation is still written.
      If line Is Nothing Then line = String.Empty
      line = New String(" "c, m_depth * 2) + line
      m_data.AppendLine(line)
    End Sub

    Public Sub WriteLine(ByVal line As String, ByVal ParamArray args() As Object)
      If line Is Nothing Then line = String.Empty
      ' A bad format string or too few arguments never escapes the logger; the unformatted text is
      ' kept with the exception message appended.
      Try
        line = String.Format(line, args)
      Catch ex As Exception
        line += "  (formatting exception: " & ex.Message & ")"
      End Try
      line = New String(" "c, m_depth * 2) + line
      m_data.AppendLine(line)
    End Sub

    Public Function CreateLog() As String
      Return m_data.ToString
    End Function

    Public Function WriteLogToFile(ByVal path As String) As Boolean
      ' Any I/O failure is swallowed and reported as False.
      Try
        IO.File.WriteAllText(path, Me.CreateLog)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
  End Class
#End Region

  ''' <summary>
  ''' A list of state tags that lays them out in a row beside a box, draws them and answers tooltip
  ''' queries for them.
  ''' </summary>
  Public Class GH_StateTagList
    Inherits List(Of IGH_StateTag)
    Implements IGH_TooltipAwareObject

    Public Sub New()
      MyBase.New()
    End Sub

    Public ReadOnly Property BoundingBox() As Rectangle
      Get
        ' An empty list yields Rectangle.Empty; otherwise the result is the union of all tag
        ' stages, as set by the last Layout or directly.
        Dim rec As Rectangle = Rectangle.Empty
        If Me.Count > 0 Then
          rec = Me.Item(0).Stage
          For i As Integer = 1 To Me.Count - 1
            rec = Rectangle.Union(rec, Me.Item(i).Stage)
          Next
        End If
        Return rec
      End Get
    End Property

    Public Sub Layout(ByVal box As Rectangle, ByVal direction As GH_StateTagLayoutDirection)
      Select Case direction
        Case GH_StateTagLayoutDirection.Left
          ' Tags are 16x16 and spaced 20 px apart, leaving 4 px gaps. Going left, the first tag
          ' ends at box.X and each later one sits further left; e.g. box.X = 100 places tags at x
          ' = 84, 64, 44.
          Dim x As Integer = box.X - 16
          ' Centres the 16 px tag on the box: for box.Y = 50 and Height = 30, y = 50 + 15 - 8 =
          ' 57, so the tag spans 57..73 around the midline at 65.
          Dim y As Integer = box.Y + (box.Height \ 2) - 8

          For i As Integer = 0 To Me.Count - 1
            Me.Item(i).Stage = New Rectangle(x, y, 16, 16)
            x -= 20
          Next

        Case GH_StateTagLayoutDirection.Right
          ' Going right, the first tag starts flush at the box's right edge and later tags step 20
          ' px outward. Any other direction value leaves the stages unchanged.
          Dim x As Integer = box.Right
          Dim y As Integer = box.Y + (box.Height \ 2) - 8

          For i As Integer = 0 To Me.Count - 1
            Me.Item(i).Stage = New Rectangle(x, y, 16, 16)
            x += 20
          Next
      End Select
    End Sub

    Public Sub RenderStateTags(ByVal G As Graphics)
      ' Nothing is drawn while the canvas zoom fade value is zero.
      If GH_Canvas.ZoomFadeLow = 0 Then Return

      For Each tag As IGH_StateTag In Me
        tag.Render(G)
      Next
    End Sub

    Public Function IsTooltipRegion(ByVal canvas_coordinate As PointF) As Boolean Implements IGH_TooltipAwareObject.IsTooltipRegion
      ' Converts to integer canvas coordinates before hit-testing against the tag stages.
      Dim pt As Point = GH_Convert.ToPoint(canvas_coordinate)

      For Each tag As IGH_StateTag In Me
        If tag.Stage.Contains(pt) Then Return True
      Next
      Return False
    End Function

    Public ReadOnly Property TooltipEnabled() As Boolean Implements IGH_TooltipAwareObject.TooltipEnabled
      Get
        Return Me.Count > 0
      End Get
    End Property

    Public Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs) Implements IGH_TooltipAwareObject.SetupTooltip
      Dim pt As Point = GH_Convert.ToPoint(canvasPoint)
      ' Every tag is checked; if stages overlap, the last tag containing the point sets the
      ' tooltip contents.
      For Each tag As IGH_StateTag In Me
        If tag.Stage.Contains(pt) = False Then Continue For
        e.Title = tag.Name
        e.Text = tag.Description
        e.Description = tag.StateDescription
        e.Icon = tag.Icon
      Next
    End Sub

  End Class

  ''' <summary>
  ''' Base for state tags: holds the stage rectangle and a per-instance state description, and gives
  ''' subclasses helpers that draw a faded rounded blank, a gradient polygon or a gradient path
  ''' inside the stage.
  ''' </summary>
  Public MustInherit Class GH_StateTag
    Implements IGH_StateTag

#Region " Private Fields "
    Private m_stage As Rectangle
    Private m_state As String
#End Region

#Region " Public Interface "
    Public MustOverride ReadOnly Property Description() As String Implements IGH_StateTag.Description
    Public MustOverride ReadOnly Property Name() As String Implements IGH_StateTag.Name
    Public MustOverride ReadOnly Property Icon() As System.Drawing.Bitmap Implements IGH_StateTag.Icon
#End Region

#Region " Constructors "
    Protected Sub New()
    End Sub
#End Region

#Region " Properties "
    Public Overridable Property Stage() As System.Drawing.Rectangle Implements IGH_StateTag.Stage
      Get
        Return m_stage
      End Get
      Set(ByVal value As System.Drawing.Rectangle)
        m_stage = value
      End Set
    End Property

    Public Property StateDescription() As String Implements IGH_StateTag.StateDescription
      Get
        Return m_state
      End Get
      Set(ByVal value As String)
        m_state = value
      End Set
    End Property
#End Region

#Region " Methods "
    Public Overridable Sub Render(ByVal graphics As Graphics) Implements IGH_StateTag.Render
      ' By default the subclass icon is scaled into the stage rectangle.
      graphics.DrawImage(Me.Icon, Me.Stage)
    End Sub

    Protected Sub RenderTagBlankIcon(ByVal graphics As Graphics)
      RenderTagBlankIcon(graphics, Nothing)
    End Sub

    ''' <summary>
    ''' Called after the blank is filled and before its outline is drawn, with the current zoom fade
    ''' value as alpha, so custom content sits beneath the border.
    ''' </summary>
    Protected Delegate Sub DrawCallback(ByVal graphics As Graphics, ByVal alpha As Double)

    Protected Sub RenderTagBlankIcon(ByVal graphics As Graphics, ByVal drawCallBack As DrawCallback)
      Dim lower As Integer = GH_Canvas.ZoomFadeLow
      ' ZoomFadeLow is used directly as an alpha channel below, so it must lie within 0..255 for
      ' Color.FromArgb.
      If lower < 5 Then Return 'Don't draw anything at very low zoom levels.

      Dim shell_outer As Rectangle = Me.Stage
      ' Shrinking width and height by one keeps the outline inside the pixel bounds; for a 16x16
      ' stage at (0,0) the outer shape becomes 13x13 at (1,1) and the inner one 11x11 at (2,2).
      shell_outer.Width -= 1
      shell_outer.Height -= 1
      shell_outer.Inflate(-1, -1)
      Dim path_outer As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(shell_outer, 2)

      shell_outer.Inflate(-1, -1)
      Dim path_inner As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(shell_outer, 1)

      Dim fill_blank As LinearGradientBrush = New LinearGradientBrush(shell_outer, Color.FromArgb(lower, 240, 240, 240), Color.FromArgb(lower, 185, 185, 185), LinearGradientMode.Vertical)
      ' The shine fades from transparent at the top to 80% of the zoom fade alpha at the bottom.
      Dim shine_brush As LinearGradientBrush = New LinearGradientBrush(shell_outer, Color.FromArgb(0, Color.White), Color.FromArgb(Convert.ToInt32((lower * 0.8)), Color.White), LinearGradientMode.Vertical)

      ' TileFlipXY mirrors the gradient past its rectangle instead of tiling it, so path edges
      ' outside the gradient bounds do not show a hard seam.
      fill_blank.WrapMode = WrapMode.TileFlipXY
      shine_brush.WrapMode = WrapMode.TileFlipXY

      Dim outline As Pen = New Pen(Color.FromArgb(lower, 50, 50, 50))
      Dim shine As Pen = New Pen(shine_brush)

      ' Fill, optional callback content, outline, then inner shine: this order keeps the border
      ' and highlight on top.
      graphics.FillPath(fill_blank, path_outer)
      If drawCallBack IsNot Nothing Then
        drawCallBack(graphics, lower)
      End If
      graphics.DrawPath(outline, path_outer)
      graphics.DrawPath(shine, path_inner)

      ' Pens, brushes and paths hold GDI+ handles and are created on every draw, so each is
      ' disposed here.
      outline.Dispose()
      shine.Dispose()
      fill_blank.Dispose()
      shine_brush.Dispose()
      path_outer.Dispose()
      path_inner.Dispose()
    End Sub

    Protected Sub RenderTagPolygonIcon(ByVal graphics As Graphics, ByVal polygon() As PointF)
      Dim upper As Integer = GH_Canvas.ZoomFadeLow
      ' The gradient runs from 20% to 80% of the zoom fade alpha, e.g. 51 to 204 at 255. Drawing
      ' is skipped once the upper alpha drops below 5, which happens at ZoomFadeLow 5 or less (5 *
      ' 0.8 = 4).
      Dim alpha_l As Integer = CInt((upper * 0.2))
      Dim alpha_u As Integer = CInt((upper * 0.8))
      If alpha_u < 5 Then
        Return 'Don't draw anything at very low zoom levels.
      End If

      Dim fill As LinearGradientBrush = New LinearGradientBrush(Me.Stage, Color.FromArgb(alpha_l, System.Drawing.Color.Black), Color.FromArgb(alpha_u, System.Drawing.Color.Black), LinearGradientMode.Vertical)
      fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillPolygon(fill, polygon)
      fill.Dispose()
    End Sub

    Protected Sub RenderFreeformIcon(ByVal graphics As Graphics, ByVal path As GraphicsPath)
      Dim upper As Integer = GH_Canvas.ZoomFadeLow
      ' Same 20%-to-80% vertical gradient and low-zoom cut-off as the polygon helper, applied to
      ' an arbitrary path.
      Dim lower As Integer = CInt((upper * 0.2))
      Dim alpha As Integer = CInt((upper * 0.8))
      If alpha < 5 Then
        Return 'Don't draw anything at very low zoom levels.
      End If

      Dim fill As LinearGradientBrush = New LinearGradientBrush(Me.Stage, Color.FromArgb(lower, Color.Black), Color.FromArgb(alpha, Color.Black), LinearGradientMode.Vertical)
      fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(fill, path)
      fill.Dispose()
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' A tag for parameters whose data is grafted, drawn as a custom shape on a blank instead of with
  ''' its bitmap.
  ''' </summary>
  Friend Class GH_StateTag_Graft
    Inherits GH_StateTag

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Graft"
      End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
      Get
        Return "Data inside this parameter is grafted"
      End Get
    End Property

    Public Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ContextMenu.Modifier_Graft_16x16
      End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides Sub Render(ByVal graphics As Graphics)
      ' top is an x position at the horizontal centre of a 16 px stage and left a y position 2.5
      ' px below the stage top; all points are offsets from these.
      Dim top As Single = Me.Stage.X + 7.5F
      Dim left As Single = Me.Stage.Top + 2.5F
      ' Nine points (indexes 0 to 8) mirrored about x = top: each point at +dx has a partner at
      ' -dx, e.g. (5,5) and (-5,5).
      Dim tag_shape(8) As PointF
      tag_shape(0) = New PointF(top + 0, left + 0)
      tag_shape(1) = New PointF(top + 5, left + 5)
      tag_shape(2) = New PointF(top + 3.5F, left + 6.5F)
      tag_shape(3) = New PointF(top + 1, left + 3.5F)
      tag_shape(4) = New PointF(top + 1, left + 10)
      tag_shape(5) = New PointF(top + -1, left + 10)
      tag_shape(6) = New PointF(top + -1, left + 3.5F)
      tag_shape(7) = New PointF(top + -3.5F, left + 6.5F)
      tag_shape(8) = New PointF(top + -5, left + 5)

      ' The blank goes down first so the polygon is painted over it.
      Me.RenderTagBlankIcon(graphics)
      Me.RenderTagPolygonIcon(graphics, tag_shape)
    End Sub
  End Class

End Namespace
