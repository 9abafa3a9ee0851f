' Stores a colour gradient as a list of grips ordered by GH_Grip comparison, each grip holding a
' parameter plus a left and right colour, and evaluates, draws, edits and serializes it. Colours
' between grips come from blending the right colour of one grip with the left colour of the next,
' either linearly or with a cosine ease. Mouse editing shares the drag fields and expects
' MouseDown first, then any number of MouseMove calls, then MouseUp or MouseDragAbort. Every
' change raises GradientChanged or SelectionChanged and then the matching IGradient event. The
' IGradient members translate grips to and from ColorStop arrays and keep presets and the default
' gradient on GH_GradientControl.
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Rhino.Display
Imports Rhino.UI.Interfaces
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Gradient
''' <summary>
''' Represents a custom made gradient curve.
''' </summary>
Public Class GH_Gradient
  Implements GH_IO.GH_ISerializable, IGradient

#Region "fields"
  ''' <summary>
  ''' List of all the grips in this, sorted by parameter.
  ''' </summary>
  Private m_grips As New List(Of GH_Grip)(5)

  ''' <summary>
  ''' Gets or sets whether this gradient is locked for users.
  ''' A locked gradient cannot be modified (by user input).
  ''' </summary>
  Private m_locked As Boolean = False

  ''' <summary>
  ''' Gets or sets whether this gradient is defined as a linear function.
  ''' </summary>
  Private m_linear As Boolean = Instances.Settings.GetValue("Gradient:LinearDefault", False)

  ''' <summary>
  ''' Drag phase shared by the mouse handlers. None applies outside a press. Drag applies while a
  ''' grip follows the cursor. Delete applies while the dragged grip has been taken out of m_grips
  ''' but is still held in m_dragGrip so it can be reinserted.
  ''' </summary>
  Private m_dragMode As DragMode = DragMode.None
  ''' <summary>
  ''' Screen X of the cursor at mouse-down. MouseMove sets it to Int32.MinValue once the cursor has
  ''' travelled at least 4 pixels horizontally, and that value marks the drag threshold as passed.
  ''' </summary>
  Private m_dragStartX As Integer
  Private m_dragStartY As Integer
  ''' <summary>
  ''' The live grip being dragged. It is the same instance that is stored in m_grips, except in
  ''' Delete mode, when it has been removed from the list.
  ''' </summary>
  Private m_dragGrip As GH_Grip
  ''' <summary>
  ''' Copy of the dragged grip taken at mouse-down so that MouseDragAbort can restore it. It is
  ''' Nothing when the grip was created by this press, and in that case an abort removes the grip.
  ''' </summary>
  Private m_dragGripCache As GH_Grip
#End Region

#Region "events"
  Private Enum DragMode
    None = 0
    Drag = 1
    Delete = 2
  End Enum

  ''' <summary>
  ''' The args flag is False for final changes and True for intermediate ones sent during drags or
  ''' colour picking.
  ''' </summary>
  Public Event GradientChanged(sender As Object, e As GH_GradientChangedEventArgs)
  Public Event SelectionChanged(sender As Object, e As GH_GradientChangedEventArgs)

  ''' <summary>
  ''' These private events satisfy the IGradient interface. Every On... method raises them right
  ''' after the public event, with EventArgs.Empty because the interface events carry no gradient
  ''' data.
  ''' </summary>
  Private Event RhinoUiGradientChanged As EventHandler Implements IGradient.GradientChanged
  Private Event RhinoUiSelectionChanged As EventHandler Implements IGradient.SelectionChanged

  ''' <summary>
  ''' Send a gradient changed event.
  ''' </summary>
  Public Sub OnGradientChanged()
    RaiseEvent GradientChanged(Me, New GH_GradientChangedEventArgs(Me, False))
    RaiseEvent RhinoUiGradientChanged(Me, EventArgs.Empty)
  End Sub
  ''' <summary>
  ''' Flags the change as intermediate. Drags and the colour picker use it, and MouseUp later sends
  ''' the final non-intermediate event.
  ''' </summary>
  Public Sub OnGradientChangedIntermediate()
    RaiseEvent GradientChanged(Me, New GH_GradientChangedEventArgs(Me, True))
    RaiseEvent RhinoUiGradientChanged(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' Send a selection changed event.
  ''' </summary>
  Public Sub OnSelectionChanged()
    RaiseEvent SelectionChanged(Me, New GH_GradientChangedEventArgs(Me, False))
    RaiseEvent RhinoUiSelectionChanged(Me, EventArgs.Empty)
  End Sub
#End Region

#Region "default constructors"
  ''' <summary>
  ''' Creates a new Gradient object.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Duplicates another gradient.
  ''' </summary>
  ''' <param name="other">Other gradient to copy</param>
  Public Sub New(other As GH_Gradient)
    ' A new GH_Grip is built from each source grip, so the two gradients never share grip objects.
    ' AddGrip keeps the order and raises events, but a freshly constructed gradient has no
    ' listeners yet.
    m_locked = other.m_locked
    m_linear = other.m_linear

    For Each grip As GH_Grip In other.m_grips
      AddGrip(New GH_Grip(grip))
    Next
  End Sub

  ''' <summary>
  ''' Creates a new Gradient object from parameter/color pairs.
  ''' </summary>
  Public Sub New(parameters As IEnumerable(Of Double), colours As IEnumerable(Of Color))
    If (parameters Is Nothing) Then Throw New ArgumentNullException("parameters")
    If (colours Is Nothing) Then Throw New ArgumentNullException("colours")

    ' Both sequences are materialised once so their counts can be compared and they can be
    ' indexed. Mismatched lengths throw before any grip is added.
    Dim t_stops As New List(Of Double)(parameters)
    Dim c_stops As New List(Of Color)(colours)
    If (t_stops.Count <> c_stops.Count) Then
      Throw New InvalidOperationException("parameter and colour collections must be of equal size")
    End If

    ' Each pair goes through AddGrip, which re-sorts whenever a parameter falls below the current
    ' last grip, so the input pairs need not be ordered.
    For i As Integer = 0 To t_stops.Count - 1
      AddGrip(t_stops(i), c_stops(i))
    Next
  End Sub
#End Region

#Region "IGradient interface"
  ''' <summary>
  ''' Rebuilds the grips from colour stops and is the inverse of IGradient_GetColorStops. Two
  ''' consecutive stops whose positions differ by at most 1e-6 fold into one grip with separate left
  ''' and right colours; for example, (0.5, red) and (0.5000005, blue) give one grip at 0.5 with red
  ''' on the left and blue on the right. m_grips is filled directly without sorting, so the stop
  ''' order is kept as given.
  ''' </summary>
  Private Sub IGradient_SetColorStops(stops As IEnumerable(Of ColorStop)) Implements IGradient.SetColorStops
    m_grips.Clear()

    Dim stop_array As New List(Of ColorStop)(stops)

    For i As Integer = 0 To stop_array.Count - 1
      Dim stop_i = stop_array(i)
      Dim grip As New GH_Grip(stop_i.Position, stop_i.Color)

      If (i < stop_array.Count - 1) Then
        If (Rhino.RhinoMath.EpsilonEquals(grip.Parameter, stop_array(i + 1).Position, 1.0E-6)) Then
          ' Advancing the loop variable inside the body consumes the partner stop so it does not
          ' become a grip of its own. Only pairs merge: a third coincident stop starts a new grip.
          i += 1 ' Skip next stop
          ' Create a gradient grip
          grip.ColourRight = stop_array(i).Color
        End If
      End If

      m_grips.Add(grip)
    Next

    OnGradientChanged()
  End Sub

  ''' <summary>
  ''' A grip whose two colours are equal yields one stop. Otherwise it yields two stops one epsilon
  ''' apart, carrying the left and then the right colour; for example, a split grip at 0.4 gives
  ''' stops at 0.4 and 0.400001.
  ''' </summary>
  Private Function IGradient_GetColorStops() As ColorStop() Implements IGradient.GetColorStops
    Dim stops As New List(Of ColorStop)

    For Each grip As GH_Grip In m_grips
      Dim grip_t = grip.Parameter
      Const epsilon = 0.000001
      If (grip.ColourLeft <> grip.ColourRight) Then
        ' For a split grip at 1.0 the pair is shifted down to 0.999999 and 1.0, so the second stop
        ' never lies above 1.
        If (grip_t = 1.0) Then
          grip_t -= epsilon
        End If

        stops.Add(New ColorStop(grip.ColourLeft, grip_t))
        stops.Add(New ColorStop(grip.ColourRight, grip_t + epsilon))
      Else
        stops.Add(New ColorStop(grip.ColourLeft, grip.Parameter))
      End If
    Next

    Return stops.ToArray()
  End Function

  ''' <summary>
  ''' Each preset is exported through its own GetColorStops, so split grips in presets also become
  ''' stop pairs. A missing preset list yields an empty array.
  ''' </summary>
  Private Function IGradient_GetPresets() As ColorStop()() Implements IGradient.GetPresets
    Dim presets = GH_GradientControl.GradientPresets

    Dim all_presets As New List(Of ColorStop())
    If (presets IsNot Nothing) Then
      For Each preset In presets
        Dim ghpreset = DirectCast(preset, IGradient)

        all_presets.Add(ghpreset.GetColorStops())
      Next
    End If

    Return all_presets.ToArray()
  End Function

  ''' <summary>
  ''' Appends a copy of this gradient, so later edits here do not alter the preset. The list is
  ''' assigned back so that a newly created list is also stored.
  ''' </summary>
  Private Sub IGradient_AddCurrentAsPreset() Implements IGradient.AddCurrentAsPreset
    Dim presets = GH_GradientControl.GradientPresets
    If (presets Is Nothing) Then presets = New List(Of GH_Gradient)

    presets.Add(New GH_Gradient(Me))

    GH_GradientControl.GradientPresets = presets
  End Sub

  Private Sub IGradient_DeletePreset(index As Integer) Implements IGradient.DeletePreset
    Dim presets = GH_GradientControl.GradientPresets
    ' A missing list or an out-of-range index is ignored without any event.
    If (presets IsNot Nothing AndAlso index >= 0 AndAlso index < presets.Count) Then
      presets.RemoveAt(index)
      GH_GradientControl.GradientPresets = presets
    End If
  End Sub

  ''' <summary>
  ''' Builds a fresh gradient from the stops using the same pair merging as SetColorStops and stores
  ''' it as the control's default. This instance is not modified.
  ''' </summary>
  Private Sub IGradient_SetDefault(stops As IEnumerable(Of ColorStop)) Implements IGradient.SetDefault
    Dim gh_gradient As New GH_Gradient()
    DirectCast(gh_gradient, IGradient).SetColorStops(stops)
    GH_GradientControl.DefaultGradient = gh_gradient
  End Sub
#End Region

#Region "properties"
  ''' <summary>
  ''' Gets the amount of grips currently defined in this gradient.
  ''' </summary>
  Public ReadOnly Property GripCount As Integer
    Get
      Return m_grips.Count
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets a particular grip in this gradient.
  ''' </summary>
  ''' <param name="index">Index of grip, must be a nonnegative integer smaller than GripCount</param>
  ''' <returns>GradientGrip instance</returns>
  Default Public Property Grip(index As Integer) As GH_Grip
    Get
      If (index < 0) Then Throw New IndexOutOfRangeException("Index must be larger than or equal to zero")
      If (index >= GripCount) Then Throw New IndexOutOfRangeException("index must be smaller than GripCount")

      Return m_grips(index)
    End Get
    Set(value As GH_Grip)
      If (index < 0) Then Throw New IndexOutOfRangeException("Index must be larger than or equal to zero")
      If (index >= GripCount) Then Throw New IndexOutOfRangeException("index must be smaller than GripCount")

      ' Assigning Nothing removes the grip at index, raising SelectionChanged first when it was
      ' selected and then GradientChanged.
      If (value Is Nothing) Then
        Dim sel = m_grips(index).Selected
        m_grips.RemoveAt(index)

        If (sel) Then OnSelectionChanged()
        OnGradientChanged()
      Else
        ' A selected replacement clears every other selection first, so at most one grip stays
        ' selected. The replacement is stored at index without re-sorting and without
        ' GradientChanged.
        If (value.Selected) Then
          ' Invalidate all selected grips.
          For Each grip As GH_Grip In m_grips
            grip.Selected = False
          Next
        End If

        m_grips(index) = value

        If (value.Selected) Then OnSelectionChanged()
      End If
    End Set
  End Property

  Private ReadOnly Property FirstGrip() As GH_Grip
    Get
      ' Throws on an empty list. AddGrip reads LastGrip only after checking GripCount.
      Return m_grips(0)
    End Get
  End Property

  Private ReadOnly Property LastGrip() As GH_Grip
    Get
      Return m_grips(GripCount - 1)
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets whether this gradient is locked for users.
  ''' A locked gradient cannot be modified (by user input).
  ''' </summary>
  Public Property Locked() As Boolean
    Get
      Return m_locked
    End Get
    Set(value As Boolean)
      ' Assigning the current value returns early, so re-locking does not touch the selection.
      If (m_locked = value) Then
        Return
      End If

      m_locked = value

      ' Locking clears the selection through SelectedGrip, which raises SelectionChanged if a grip
      ' was selected. Locked gradients draw no grips and ignore mouse input.
      If (m_locked) Then
        SelectedGrip = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets whether the gradient is defined with linear interpolation.
  ''' </summary>
  Public Property Linear() As Boolean
    Get
      Return m_linear
    End Get
    Set(value As Boolean)
      ' Changing the interpolation changes every colour ColourAt returns between grips, so
      ' GradientChanged is raised. Assigning the same value raises nothing.
      If (m_linear = value) Then
        Return
      End If

      m_linear = value

      OnGradientChanged()
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the currently selected grip.
  ''' </summary>
  Public Property SelectedGrip() As GH_Grip
    Get
      ' Returns the first selected grip in list order. The add and set paths clear other
      ' selections, so normally at most one grip is selected.
      For Each grip As GH_Grip In m_grips
        If (grip.Selected) Then
          Return grip
        End If
      Next
      ' Fall through, no grips were selected.
      Return Nothing
    End Get
    Set(value As GH_Grip)
      Dim sel = False

      ' A grip that is not in this gradient is treated like Nothing, so assigning a foreign grip
      ' clears the selection instead of selecting it.
      If (value Is Nothing OrElse Not m_grips.Contains(value)) Then
        ' Deselect _all_ grips.
        For i As Integer = 0 To GripCount - 1
          If (m_grips(i).Selected) Then
            sel = True
            m_grips(i).Selected = False
          End If
        Next
      Else
        ' Grips are matched by reference. sel becomes True only when some grip's state actually
        ' flips, so reselecting the current grip raises no event.
        For Each grip As GH_Grip In m_grips
          If (grip Is value) Then
            If (Not grip.Selected) Then
              grip.Selected = True
              sel = True
            End If
          Else
            If (grip.Selected) Then
              grip.Selected = False
              sel = True
            End If
          End If
        Next
      End If

      If (sel) Then OnSelectionChanged()
    End Set
  End Property
#End Region

#Region "grip functions"
  ''' <summary>
  ''' Insert a new grip at a specific parameter.
  ''' The color is factored from the left and right side of the gradient.
  ''' </summary>
  ''' <param name="t">Parameter of grip in the [0.0, 1.0] closed interval.</param>
  ''' <returns>New grip</returns>
  Public Function AddGrip(t As Double) As GH_Grip
    ' The colour is derived from the neighbouring grips, and the new grip gets the same colour on
    ' both sides. The blend fraction s is the linear fraction even when m_linear is False, so on a
    ' smooth gradient the new grip's colour can differ from ColourAt(t).
    Dim grip As New GH_Grip()
    grip.Parameter = t

    ' Retrieve left and right colours.
    Dim left As Integer = NearestGrip(t, GH_GripSide.Left)
    Dim right As Integer = NearestGrip(t, GH_GripSide.Right)

    ' With no grips the new grip is white. With grips on only one side it copies the facing colour
    ' of that neighbour, so the look beyond the end stays unchanged.
    If (left < 0) Then
      If (right < 0) Then
        grip.ColourLeft = Color.White
        grip.ColourRight = Color.White
      Else
        grip.ColourLeft = m_grips(right).ColourLeft
        grip.ColourRight = m_grips(right).ColourLeft
      End If
    Else
      If (right < 0) Then
        grip.ColourLeft = m_grips(left).ColourRight
        grip.ColourRight = m_grips(left).ColourRight
      Else
        Dim delta_t As Double = m_grips(right).Parameter - m_grips(left).Parameter

        ' A zero span happens when both searches return the same grip, or grips that coincide at
        ' t. The midpoint blend avoids dividing by zero.
        If (delta_t = 0.0) Then
          grip.ColourLeft = GH_Grip.Blend(m_grips(left).ColourRight, m_grips(right).ColourLeft, 0.5)
          grip.ColourRight = grip.ColourLeft
        Else
          ' Example: left grip at 0.2 and right grip at 0.6 with t = 0.3 give s = 0.1 / 0.4 =
          ' 0.25, the blend factor between the left grip's right colour and the right grip's left
          ' colour.
          Dim s As Double = (t - m_grips(left).Parameter) / delta_t
          grip.ColourLeft = GH_Grip.Blend(m_grips(left).ColourRight, m_grips(right).ColourLeft, s)
          grip.ColourRight = grip.ColourLeft
        End If
      End If
    End If

    AddGrip(grip)
    Return grip
  End Function

  ''' <summary>
  ''' Insert a new grip at a given parameter with a defined colour.
  ''' </summary>
  ''' <param name="t">Parameter</param>
  ''' <param name="c">Colour</param>
  ''' <returns>New grip</returns>
  Public Function AddGrip(t As Double, c As Color) As GH_Grip
    Dim grip As New GH_Grip(t, c)
    AddGrip(grip)
    Return grip
  End Function

  ''' <summary>
  ''' Insert a new grip at a given parameter with two defined colours.
  ''' </summary>
  ''' <param name="t">Parameter</param>
  ''' <param name="c0">Colour left</param>
  ''' <param name="c1">Colour right</param>
  ''' <returns>New grip</returns>
  Public Function AddGrip(t As Double, c0 As Color, c1 As Color) As GH_Grip
    Dim grip As New GH_Grip(t, c0, c1)
    AddGrip(grip)
    Return grip
  End Function

  ''' <summary>
  ''' Insert a new grip object.
  ''' </summary>
  ''' <param name="grip"></param>
  Public Sub AddGrip(grip As GH_Grip)
    ' The list is re-sorted only when the new grip compares below the current last grip. Appending
    ' in ascending order, as the constructors and presets do, skips the sort.
    If (grip Is Nothing) Then Throw New ArgumentNullException("grip")

    Dim sort = False
    If (GripCount > 0) Then
      If (LastGrip.CompareTo(grip) > 0) Then sort = True
    End If

    ' A selected incoming grip takes over the selection, so all existing selections are cleared
    ' before it is added.
    If (grip.Selected) Then
      For i As Integer = 0 To GripCount - 1
        m_grips(i).Selected = False
      Next
    End If

    m_grips.Add(grip)
    If (sort) Then m_grips.Sort()

    If (grip.Selected) Then OnSelectionChanged()
    OnGradientChanged()
  End Sub

  ''' <summary>
  ''' Remove a grip identified by index.
  ''' </summary>
  ''' <param name="index">Index of grip to remove</param>
  Public Sub RemoveGrip(index As Integer)
    If (index < 0) Then Throw New IndexOutOfRangeException("index")
    If (index >= GripCount) Then Throw New IndexOutOfRangeException("index")

    ' The selection state is read before removal so that SelectionChanged is sent only when the
    ' selected grip disappears.
    Dim was_selected = m_grips(index).Selected
    m_grips.RemoveAt(index)

    If (was_selected) Then OnSelectionChanged()
    OnGradientChanged()
  End Sub

  ''' <summary>
  ''' Remove a grip identified by reference.
  ''' </summary>
  ''' <param name="grip">Grip to remove. Missing grips will be ignored</param>
  Public Sub RemoveGrip(grip As GH_Grip)
    ' The grip is located by IndexOf. A grip that is not present is ignored and raises no event.
    Dim index = m_grips.IndexOf(grip)
    If (index >= 0) Then
      RemoveGrip(index)
    End If
  End Sub

  ''' <summary>
  ''' Remaps all defined grips such that the first is at t=0.0 and the last at t=1.0
  ''' </summary>
  Public Sub NormalizeGrips()
    ' Rescales the parameters linearly so the lowest becomes 0 and the highest 1; for example,
    ' 0.2, 0.5 and 0.6 become 0, 0.75 and 1. Relative order is unchanged, so no re-sort is needed,
    ' and no event is raised here.
    If (GripCount = 0) Then Return
    If (GripCount = 1) Then
      ' A single grip has no range to stretch, so it is centred.
      m_grips(0).Parameter = 0.5
      Return
    End If

    ' Find maximum range.
    Dim min_t As Double = Double.MaxValue
    Dim max_t As Double = Double.MinValue
    For Each grip As GH_Grip In m_grips
      min_t = Math.Min(min_t, grip.Parameter)
      max_t = Math.Max(max_t, grip.Parameter)
    Next

    ' A zero spread would divide by zero in the mapping below, so every grip is centred instead.
    If (Math.Abs(max_t - min_t) < 1.0E-256) Then
      ' Maximum range is zero - this is only possible if all grips have the same parameter.
      For Each grip As GH_Grip In m_grips
        grip.Parameter = 0.5
      Next
    Else
      ' Lets map each grip to the range [0.0, 1.0]
      For Each grip As GH_Grip In m_grips
        grip.Parameter = (grip.Parameter - min_t) / (max_t - min_t)
      Next
    End If
  End Sub
#End Region

#Region "IO functions"
  ''' <summary>
  ''' Gets the visibility region for a new-grip button.
  ''' </summary>
  ''' <param name="destination"></param>
  ''' <returns></returns>
  Public Shared Function NewGripRegion(destination As RectangleF) As RectangleF
    ' Returns a 10 by 10 square inset 3 units from the top-left corner of the destination.
    ' MouseDown tests it to create grips, and RenderGripsHelper draws the add icon at that corner.
    NewGripRegion = destination
    NewGripRegion.Width = 10.0F
    NewGripRegion.Height = 10.0F
    NewGripRegion.X += 3.0F
    NewGripRegion.Y += 3.0F
  End Function

  ''' <summary>
  ''' Gets the visibility region for a delete-grip button.
  ''' </summary>
  ''' <param name="destination"></param>
  ''' <returns></returns>
  Public Shared Function DeleteGripRegion(destination As RectangleF) As RectangleF
    DeleteGripRegion = destination
    DeleteGripRegion.Width = 10.0F
    DeleteGripRegion.Height = 10.0F
    ' Mirrors the new-grip square at the top-right corner: Right minus 13 leaves the 10-wide
    ' square 3 units from the right edge. Dragging a grip into it removes the grip.
    DeleteGripRegion.X = destination.Right - 13.0F
    DeleteGripRegion.Y += 3.0F
  End Function

  ''' <summary>
  ''' Perform mouse-down algorithm, including new-grip creation.
  ''' </summary>
  ''' <returns>True if event was handled, false otherwise</returns>
  Public Function MouseDown(dest As RectangleF, pt As PointF) As Boolean
    ' The public entry allows creating grips through the new-grip square. The IGradient entry
    ' below does not, matching IGradient_Draw, which draws no add icon.
    Return MouseDownHelper(dest, pt, True)
  End Function
  Private Function IGradient_MouseDown(dest As RectangleF, pt As PointF) As Boolean Implements IGradient.MouseDown
    Return MouseDownHelper(dest, pt, False)
  End Function
  Private Function MouseDownHelper(dest As RectangleF, pt As PointF, allowNewGrips As Boolean) As Boolean
    ' Drag state is reset on every press, even when locked, so nothing from an earlier drag
    ' carries over. The start X comes from Cursor.Position in screen pixels, not from pt, so the
    ' MouseMove threshold does not depend on zoom.
    m_dragMode = DragMode.None
    m_dragStartX = Cursor.Position.X
    m_dragStartY = Cursor.Position.Y
    m_dragGripCache = Nothing
    m_dragGrip = Nothing

    If (Locked) Then
      Return False
    End If

    If (allowNewGrips) Then

      ' A new grip gets a random colour with each component in 0..254 and parameter 0. It starts
      ' selected and in Drag mode with no cache, so an abort removes it. It is inserted directly,
      ' so only an intermediate change is sent until MouseUp.
      If (NewGripRegion(dest).Contains(pt)) Then
        Dim rnd As New Random()
        m_dragGrip = New GH_Grip(0.0, Color.FromArgb(rnd.Next(255), rnd.Next(255), rnd.Next(255)))
        m_dragGrip.Selected = True

        m_dragMode = DragMode.Drag

        ' Add new grip to gradient
        m_grips.Add(m_dragGrip)
        m_grips.Sort()

        OnSelectionChanged()
        OnGradientChangedIntermediate()

        Return True
      End If
    End If
    If (GripCount = 0) Then Return False

    ' Only a grip whose centre lies within 10 units of the press can be picked.
    Dim i = NearestGrip(dest, pt, 10)
    ' A press away from every grip clears the selection and reports the event as unhandled.
    If (i < 0) Then
      SelectedGrip = Nothing

      Return False
    End If
    ' The copy keeps the pre-drag parameter and colours for MouseDragAbort, while m_dragGrip
    ' refers to the live instance that MouseMove edits.
    m_dragGripCache = New GH_Grip(Grip(i))
    m_dragGrip = Grip(i)
    m_dragMode = DragMode.Drag
    SelectedGrip = m_grips(i)

    Return True
  End Function
  ''' <summary>
  ''' Perform mouse-move algorithm.
  ''' </summary>
  ''' <returns>True if event was handled, false otherwise</returns>
  Public Function MouseMove(dest As RectangleF, pt As PointF) As Boolean
    If (Locked) Then
      ' Locked gradients cannot be modified.
      Return False
    End If

    If (m_dragMode = DragMode.None) Then
      ' No drag mode set - so this means nothing needs to happen.
      Return False
    End If

    If (m_dragGrip Is Nothing) Then
      ' No drag grip - this is an invalid situation.
      Return False
    End If

    ' Moves are ignored until the cursor has moved 4 pixels horizontally from the press, so a
    ' plain click does not nudge a grip. After that, MinValue disables the check for the rest of
    ' the drag. Only X is compared.
    If (m_dragStartX <> Int32.MinValue) Then
      Const threshold = 4

      If (Math.Abs(m_dragStartX - Cursor.Position.X) < threshold) Then
        Return False
      Else
        m_dragStartX = Int32.MinValue
      End If
    End If

    ' The tolerance box extends 200 units sideways and 50 units vertically beyond dest; for
    ' example, dest from X 0 with width 300 accepts X from -200 to 500. Leaving the box or
    ' entering the delete square pulls the grip out.
    Dim reg_clamp = RectangleF.Inflate(dest, 200.0F, 50.0F)

    Select Case (m_dragMode)
      Case DragMode.Drag
        Dim reg_delete = DeleteGripRegion(dest)
        If (reg_delete.Contains(pt) OrElse Not reg_clamp.Contains(pt)) Then
          m_grips.Remove(m_dragGrip)
          m_dragMode = DragMode.Delete

          OnGradientChangedIntermediate()

          Return True
        End If

        ' Cursor X maps to a clamped parameter; for example, dest X 10 and width 200 with pt.X 60
        ' give t = 0.25.
        Dim t As Double = (pt.X - dest.X) / dest.Width
        If (t < 0.0) Then t = 0.0
        If (t > 1.0) Then t = 1.0

        ' Moving a grip past a neighbour changes the order that ColourAt and rendering depend on,
        ' so the list is re-sorted after each change.
        If (m_dragGrip.Parameter <> t) Then
          m_dragGrip.Parameter = t

          m_grips.Sort()
          OnGradientChangedIntermediate()
        End If

        Return True

      ' While the cursor stays in the delete square or outside the box, nothing happens. Moving
      ' back in reinserts the same grip, selected, at the cursor parameter and resumes Drag mode.
      Case DragMode.Delete
        Dim reg_delete = DeleteGripRegion(dest)
        If (reg_delete.Contains(pt) OrElse Not reg_clamp.Contains(pt)) Then
          Return False
        End If

        Dim t As Double = (pt.X - dest.X) / dest.Width
        If (t < 0.0) Then t = 0.0
        If (t > 1.0) Then t = 1.0

        For Each grip As GH_Grip In m_grips
          grip.Selected = False
        Next
        m_dragGrip.Parameter = t
        m_dragGrip.Selected = True
        m_dragMode = DragMode.Drag
        m_grips.Add(m_dragGrip)
        m_grips.Sort()

        OnSelectionChanged()
        OnGradientChangedIntermediate()

        Return True

    End Select

    Return False
  End Function
  ''' <summary>
  ''' Perform mouse-up algorithm.
  ''' </summary>
  ''' <returns>True if event was handled, false otherwise</returns>
  Public Function MouseUp(dest As RectangleF, pt As PointF, deselect As Boolean) As Boolean
    ' A locked gradient returns False without clearing the drag fields.
    If (Locked) Then
      ' Locked gradients cannot be modified.
      Return False
    End If

    ' Deselect grip if we clicked outside of any grip.
    If (deselect) Then SelectedGrip = Nothing

    ' Process drag mode.
    Select Case (m_dragMode)
      Case DragMode.Drag

        ' Sends the final non-intermediate change, so listeners that skip intermediate events see
        ' the result. After a Delete-mode release the grip stays removed.
        OnGradientChanged()

      Case DragMode.Delete

        OnGradientChanged()

    End Select
    ' All drag state is cleared here, and the method returns True even when no drag was active.
    m_dragMode = DragMode.None
    m_dragGripCache = Nothing
    m_dragGrip = Nothing
    m_dragStartX = 0
    m_dragStartY = 0

    Return True
  End Function
  ''' <summary>
  ''' Abort drag operation and revert all changes.
  ''' </summary>
  ''' <returns></returns>
  Public Function MouseDragAbort() As Boolean
    If (m_dragMode = DragMode.None) Then
      Return False
    End If

    ' With no cache the grip was created by this press and is simply removed. Otherwise the live
    ' grip is swapped for the pre-drag copy, which restores its parameter, colours and selection.
    ' In Delete mode the live grip is already out of the list, so Remove finds nothing and only
    ' the copy is added back.
    If (m_dragGripCache Is Nothing) Then
      m_grips.Remove(m_dragGrip)
    Else
      m_grips.Remove(m_dragGrip)
      m_grips.Add(m_dragGripCache)
      m_grips.Sort()
    End If

    ' Both events are raised unconditionally, because the selection and the gradient may both have
    ' changed during the drag.
    OnSelectionChanged()
    OnGradientChanged()

    m_dragMode = DragMode.None
    m_dragGripCache = Nothing
    m_dragGrip = Nothing
    m_dragStartX = 0
    m_dragStartY = 0

    Return True
  End Function

#End Region

#Region "gui functions"
  ''' <summary>
  ''' Displays a context-menu-type colour-picker for the given grip.
  ''' </summary>
  ''' <param name="grip">Grip</param>
  Public Sub DisplayGripColourPicker(grip As GH_Grip)
    ' Opens a drop-down colour picker at the cursor that edits the given grip directly.
    Dim picker As New GH_GradientGripColourPicker(Me, grip)
    picker.Show()
  End Sub

  ''' <summary>
  ''' Display a Gradient Editor form.
  ''' </summary>
  Public Sub DisplayGradientEditor()
    ' The editor works on a copy, so cancelling leaves this gradient untouched. On OK the locked
    ' flag and new copies of the edited grips are taken back, while m_linear keeps its previous
    ' value.
    Dim dialog As New GH_GradientEditor()
    dialog.Gradient = New GH_Gradient(Me)

    GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
    Dim dr = dialog.ShowDialog(Instances.DocumentEditor)
    If (dr = DialogResult.OK) Then
      m_locked = dialog.Gradient.m_locked

      m_grips.Clear()
      For Each grip As GH_Grip In dialog.Gradient.m_grips
        m_grips.Add(New GH_Grip(grip))
      Next

      m_grips.Sort()

      OnSelectionChanged()
      OnGradientChanged()
    End If
    ' Forms shown with ShowDialog are not disposed when they close, so the dialog is disposed
    ' explicitly.
    dialog.Dispose()
  End Sub

#End Region

#Region "util"
  ''' <summary>
  ''' Find out which grip is closest at a given (screen) position.
  ''' Grips are identified by their center point.
  ''' </summary>
  ''' <param name="dest"></param>
  ''' <param name="pt"></param>
  ''' <param name="maxRadius"></param>
  ''' <returns>Index of closest grip or -1 if no grip was within radius</returns>
  Public Function NearestGrip(dest As RectangleF, pt As PointF, maxRadius As Double) As Integer
    ' Picks the grip nearest in parameter to pt's X, then accepts it only if its centre on the
    ' vertical middle of dest lies within maxRadius of pt. Example: dest X 0, width 200, height 20
    ' and a grip at 0.5 give a centre at (100, 10); pt (106, 18) gives 36 + 64 = 100, which is not
    ' above 10 squared, so the grip is hit.
    If (GripCount = 0) Then
      Return -1
    End If

    ' A width of 1 or less is rejected, which also keeps the division below away from zero.
    If (dest.Width <= 1.0F) Then
      Return -1
    End If

    Dim t As Double = (pt.X - dest.X) / dest.Width
    Dim n = NearestGrip(t)

    If (n < 0) Then
      Return -1
    End If

    Dim x1 As Double = dest.X + m_grips(n).Parameter * dest.Width
    Dim y1 As Double = dest.Top + 0.5 * dest.Height

    ' Squared distances are compared, so no square root is needed.
    Dim d = Math.Pow(x1 - pt.X, 2.0) + Math.Pow(y1 - pt.Y, 2.0)
    Dim r = Math.Pow(maxRadius, 2.0)

    If (d > r) Then
      Return -1
    End If

    Return n
  End Function

  ''' <summary>
  ''' Finds the grip that is closest to a given parameter.
  ''' </summary>
  ''' <param name="t"></param>
  ''' <returns></returns>
  Public Function NearestGrip(t As Double) As Integer
    If (GripCount = 0) Then
      Return -1
    End If

    ' A lone grip is returned however far it is from t.
    If (GripCount = 1) Then
      Return 0
    End If

    Dim td, tmin As Double
    Dim rc As Integer
    tmin = Double.MaxValue
    rc = -1

    ' Linear scan. The strict comparison keeps the lower index when two grips are equally close.
    For i As Integer = 0 To GripCount - 1
      td = Math.Abs(m_grips(i).Parameter - t)
      If (td < tmin) Then
        tmin = td
        rc = i
      End If
    Next

    Return rc
  End Function

  ''' <summary>
  ''' Find out which grip is closest at a given relative position on a given
  ''' Side of that grip.
  ''' </summary>
  ''' <param name="t"></param>
  ''' <param name="side"></param>
  ''' <returns></returns>
  Public Function NearestGrip(t As Double, side As GH_GripSide) As Integer
    ' Left considers only grips at or before t and Right only grips at or after t, taking the
    ' smallest gap. The result is -1 when none qualify, including on an empty gradient. Example:
    ' grips at 0.2, 0.5 and 0.8 with t = 0.6 give Left 1 and Right 2.
    Dim tmin = Double.MaxValue
    Dim rc = -1

    Select Case (side)
      Case GH_GripSide.Both
        Return NearestGrip(t)

      Case GH_GripSide.Left
        For i As Integer = 0 To GripCount - 1
          If (m_grips(i).Parameter <= t) Then
            Dim td = t - m_grips(i).Parameter
            If (td < tmin) Then
              tmin = td
              rc = i
            End If
          End If
        Next

      Case GH_GripSide.Right
        For i As Integer = 0 To GripCount - 1
          If (m_grips(i).Parameter >= t) Then
            Dim td = m_grips(i).Parameter - t
            If (td < tmin) Then
              tmin = td
              rc = i
            End If
          End If
        Next

    End Select

    Return rc
  End Function

  ''' <summary>
  ''' Computes the colour of the gradient at a given parameter.
  ''' </summary>
  ''' <param name="t">Parameter in the [0.0, 1.0] closed interval</param>
  ''' <returns>Colour at the requested position, or White if the gradient has no grips</returns>
  Public Function ColourAt(t As Double) As Color
    Dim l = m_grips.Count - 1

    If (l < 0) Then
      Return Color.White
    End If

    ' Outside the grip range the end colours extend flat: the first grip's left colour before it
    ' and the last grip's right colour after it.
    If (t <= m_grips(0).Parameter) Then
      Return m_grips(0).ColourLeft
    End If
    If (t >= m_grips(l).Parameter) Then
      Return m_grips(l).ColourRight
    End If

    ' Finds the first grip at or beyond t. Because the list is sorted and t lies strictly above
    ' the first grip, tw0 < t <= tw1 here, so the denominator is positive.
    For g As Integer = 0 To l - 1
      If (m_grips(g + 1).Parameter >= t) Then
        Dim tw0 As Double = m_grips(g + 0).Parameter
        Dim tw1 As Double = m_grips(g + 1).Parameter

        Dim s0 As Double = (t - tw0) / (tw1 - tw0)

        If Not m_linear Then
          ' Cosine easing maps the fraction s0 to 0.5 - 0.5 cos(pi s0), which keeps 0, 0.5 and 1
          ' fixed but flattens the ends; for example, 0.25 becomes about 0.146, so colours change
          ' slowly near each grip.
          s0 = (-0.5 * System.Math.Cos(s0 * System.Math.PI)) + 0.5
        End If

        Return GH_Grip.Blend(m_grips(g + 0).ColourRight, m_grips(g + 1).ColourLeft, s0)
      End If
    Next

    ' Reached only when no comparison above succeeds, for example when t is NaN.
    Return Color.White
  End Function
#End Region

#Region "graphical functions"
  ''' <summary>
  ''' Get the rectangle corresponding to the gradient block between
  ''' relative parameters t0 and t1 measured relative to the gradient area.
  ''' </summary>
  Private Function GradientBlock(dest As RectangleF, t0 As Double, t1 As Double) As RectangleF
    If (dest.Width <= 0.0F) Then
      Return dest
    End If

    ' Parameters map linearly onto dest; for example, dest X 10 and width 200 with t0 0.25 and t1
    ' 0.5 give a block from X 60 to 110 over the full height.
    Dim aX As Single = dest.X + Convert.ToSingle(t0) * dest.Width
    Dim bX As Single = dest.X + Convert.ToSingle(t1) * dest.Width

    Return RectangleF.FromLTRB(aX, dest.Top, bX, dest.Bottom)
  End Function

  ''' <summary>
  ''' Robust ratio to screen point function.
  ''' </summary>
  Private Function GripPoint(grip As GH_Grip, dest As RectangleF) As PointF
    ' The grip centre sits on the vertical middle of dest at the parameter's fraction of the full
    ' width.
    Dim x As Single = Convert.ToSingle(dest.X + grip.Parameter * dest.Width)
    Dim y As Single = 0.5F * (dest.Top + dest.Bottom)

    Return New PointF(x, y)
  End Function
  ''' <summary>
  ''' Robust ratio to screen distance function.
  ''' </summary>
  Private Function DistanceTo(grip As GH_Grip, dest As RectangleF, pt As PointF) As Double
    ' Euclidean distance between the grip centre and pt, computed in single precision.
    Dim v1 As PointF = GripPoint(grip, dest)

    Dim a As Single = v1.X - pt.X
    Dim b As Single = v1.Y - pt.Y

    Return Convert.ToSingle(Math.Sqrt((a * a) + (b * b)))
  End Function
#End Region

  ''' <summary>
  ''' Draws the grips on screen.
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="dest"></param>
  Private Sub IGradient_Draw(g As Graphics, dest As RectangleF) Implements IGradient.Draw
    ' Draws the background, then the colours, then the grips without the add icon, because the
    ' IGradient mouse path cannot create grips.
    Render_Background(g, dest)
    Render_Gradient(g, dest)

    RenderGripsHelper(g, dest, False)
  End Sub

  ''' <summary>
  ''' Renders the background for a Gradient
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="dest"></param>
  Public Sub Render_Background(g As Graphics, dest As RectangleF)
    If (dest.Width <= 0.0F) Then Return
    If (dest.Height <= 0.0F) Then Return

    Dim hb As HatchBrush
    ' The checkerboard sits behind the colour fill, so transparency in grip colours shows against
    ' it.
    hb = New HatchBrush(HatchStyle.LargeCheckerBoard, Color.FromArgb(255, 255, 255), Color.FromArgb(240, 240, 240))
    g.FillRectangle(hb, dest)
    hb.Dispose()
  End Sub
  ''' <summary>
  ''' Renders the colour gradient.
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="dest"></param>
  Public Sub Render_Gradient(g As Graphics, dest As RectangleF)
    If (dest.Width <= 0.0F) Then Return
    If (dest.Height <= 0.0F) Then Return

    Dim l As Integer = GripCount - 1

    If (l >= 0) Then
      Dim mode0 = g.SmoothingMode
      ' Smoothing is turned off so adjacent blocks meet without anti-aliased seams. The previous
      ' mode is restored after the fill.
      g.SmoothingMode = SmoothingMode.None

      ' Fills before the first grip with its left colour, matching the flat extension in ColourAt.
      If (m_grips(0).Parameter > 0.0) Then
        Dim rc = GradientBlock(dest, 0.0, m_grips(0).Parameter)
        Using sb As New SolidBrush(m_grips(0).ColourLeft)
          g.FillRectangle(sb, rc)
        End Using
      End If

      For i As Integer = 0 To l - 1
        ' Render gradient from grip i to grip i + 1
        Dim tw0 As Double = m_grips(i + 0).Parameter
        Dim tw1 As Double = m_grips(i + 1).Parameter

        ' Coincident grips make a zero-width segment, which is skipped. The hard edge between
        ' their left and right colours comes from the neighbouring fills meeting at the same X.
        If (tw1 <= tw0) Then Continue For

        Dim rc = GradientBlock(dest, tw0, tw1)
        If (rc.IsEmpty) Then Continue For

        If (m_linear) Then
          Dim gb As New LinearGradientBrush(rc, m_grips(i + 0).ColourRight, _
                                                m_grips(i + 1).ColourLeft, _
                                                LinearGradientMode.Horizontal)
          ' TileFlipXY reflects the brush at its edges, so pixels rounded just outside the block
          ' take the nearest end colour rather than wrapping to the opposite one.
          gb.WrapMode = WrapMode.TileFlipXY
          g.FillRectangle(gb, rc)
          gb.Dispose()
        Else
          ' The brush spans twice the block width with a bell shape peaking at 0.5, so across the
          ' drawn first half the colour rises from the first colour to the second along an eased
          ' curve, roughly matching the cosine blend in ColourAt.
          Dim rcx As RectangleF = rc
          rcx.Width *= 2.0F
          Dim gb As New LinearGradientBrush(rcx, m_grips(i + 0).ColourRight, _
                                                 m_grips(i + 1).ColourLeft, _
                                                 LinearGradientMode.Horizontal)
          gb.WrapMode = WrapMode.TileFlipXY
          gb.SetSigmaBellShape(0.5F)
          g.FillRectangle(gb, rc)
          gb.Dispose()
        End If
      Next

      ' Fills after the last grip with its right colour, matching ColourAt.
      If (m_grips(l).Parameter < 1.0) Then
        Dim rc = GradientBlock(dest, m_grips(l).Parameter, 1.0)
        Using sb As New SolidBrush(m_grips(l).ColourRight)
          g.FillRectangle(sb, rc)
        End Using
      End If

      g.SmoothingMode = mode0
    End If
  End Sub

  ''' <summary>
  ''' Renders the grips.
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="dest"></param>
  Public Sub Render_Grips(g As Graphics, dest As RectangleF)
    ' The public path draws the add-grip icon as well, to pair with the public MouseDown that can
    ' create grips.
    RenderGripsHelper(g, dest, True)
  End Sub

  Private Sub RenderGripsHelper(g As Graphics, dest As RectangleF, drawGripIcon As Boolean)
    ' Render grips.
    If (dest.Width <= 0.0F) Then Return
    If (dest.Height <= 0.0F) Then Return

    ' Integer Y of the horizontal guide line that all grips sit on.
    Dim yc As Integer = Convert.ToInt32(0.5 * (dest.Top + dest.Bottom))

    If (Not m_locked) Then
      ' Draw new-grip button.
      If (drawGripIcon) Then
        ' The add icon is drawn at the top-left corner of dest, where NewGripRegion places the
        ' clickable square, and the image is disposed right after drawing.
        Dim iconImage = My.Resources.Res_GUI.Gradient_AddGrip_16x16
        Dim dx As Integer = Convert.ToInt32(dest.X)
        Dim dy As Integer = Convert.ToInt32(dest.Y)

        Dim dw As Integer = iconImage.Width
        Dim dh As Integer = iconImage.Height

        g.DrawImage(iconImage, dx, dy, dw, dh)
        iconImage.Dispose()
      End If
    End If

    g.SmoothingMode = SmoothingMode.None
    ' Elements(0) is the horizontal scale of the graphics transform. At a scale of 0.5 or less the
    ' dark and light guide lines are skipped; above that their alpha comes from
    ' GH_GraphicsUtil.BlendInteger over the 0.5..1.0 scale range, up to 100 and 120.
    If (g.Transform.Elements(0) > 0.5F) Then
      Dim dark_alpha = GH_GraphicsUtil.BlendInteger(0.5, 1.0, 0, 100, g.Transform.Elements(0))
      Dim light_alpha = GH_GraphicsUtil.BlendInteger(0.5, 1.0, 0, 120, g.Transform.Elements(0))

      Dim dark As New Pen(Color.FromArgb(dark_alpha, Color.Black), 1.0F)
      Dim light As New Pen(Color.FromArgb(light_alpha, Color.White), 1.0F)

      g.DrawLine(dark, dest.Left + 1.0F, yc - 1, dest.Right - 1.0F, yc - 1)
      g.DrawLine(light, dest.Left + 1.0F, yc + 1, dest.Right - 1.0F, yc + 1)

      dark.Dispose()
      light.Dispose()
    End If

    ' A faint shadow line is drawn at every zoom level, even when the gradient is locked.
    Dim shadow As New Pen(Color.FromArgb(25, Color.Black), 1.0F)
    g.DrawLine(shadow, dest.Left, yc, dest.Right, yc)
    shadow.Dispose()

    ' Grips appear only on unlocked gradients. Black discs are drawn in one pass and white centres
    ' in a second, so no neighbour's black outline covers a white centre. A selected grip is drawn
    ' larger, at 12 and 8 units instead of 8 and 4.
    If (Not m_locked) Then
      g.SmoothingMode = SmoothingMode.HighQuality

      For Each grip As GH_Grip In m_grips
        ' Positions use width minus 1, so a grip at t = 1 lands on the last pixel column rather
        ' than just past it.
        Dim xc As Integer = Convert.ToInt32(dest.X + grip.Parameter * (dest.Width - 1.0F))

        If (grip.Selected) Then
          g.FillEllipse(Brushes.Black, xc - 6, yc - 6, 12, 12)
        Else
          g.FillEllipse(Brushes.Black, xc - 4, yc - 4, 8, 8)
        End If
      Next

      For Each grip As GH_Grip In m_grips
        Dim xc As Integer = Convert.ToInt32(dest.X + grip.Parameter * (dest.Width - 1.0F))

        If (grip.Selected) Then
          g.FillEllipse(Brushes.White, xc - 4, yc - 4, 8, 8)
        Else
          g.FillEllipse(Brushes.White, xc - 2, yc - 2, 4, 4)
        End If
      Next

      For Each grip As GH_Grip In m_grips
        If (grip.Selected) Then
          Dim xc As Integer = Convert.ToInt32(dest.X + grip.Parameter * (dest.Width - 1.0F))
          ' Shows the parameter as a whole percentage; for example, 0.256 gives "26%".
          Dim txt = String.Format("{0:0}%", grip.Parameter * 100.0)

          GH_GraphicsUtil.RenderBalloonTag(g, txt, GH_FontServer.Small, New Point(xc, yc), dest)
        End If
      Next
    End If
  End Sub

#Region "I/O functions"
  ''' <summary>
  ''' Each grip goes into a chunk named "Grip" with its list index, and Read looks chunks up by the
  ''' same name and index range.
  ''' </summary>
  Public Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    writer.SetBoolean("Locked", m_locked)
    writer.SetBoolean("Linear", m_linear)
    writer.SetInt32("GripCount", m_grips.Count)

    For i As Integer = 0 To m_grips.Count - 1
      Dim g_writer As GH_IWriter = writer.CreateChunk("Grip", i)
      m_grips(i).Write(g_writer)
    Next

    Return True
  End Function

  ''' <summary>
  ''' Locked and Linear are assigned to the fields directly, so the property side effects of
  ''' clearing the selection and raising an event do not run.
  ''' </summary>
  Public Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
    m_locked = reader.GetBoolean("Locked")
    m_linear = reader.GetBoolean("Linear")
    m_grips.Clear()

    Dim c As Integer = reader.GetInt32("GripCount")
    For i As Integer = 0 To c - 1
      Dim g_reader As GH_IReader = reader.FindChunk("Grip", i)
      ' A missing grip chunk logs an error and is skipped, so the remaining grips still load.
      If g_reader Is Nothing Then
        reader.AddMessage("Gradient Grip chunk missing at: " & i, GH_Message_Type.error)
        Continue For
      End If

      Dim gr As New GH_Grip()
      gr.Read(g_reader)
      ' AddGrip re-sorts if stored grips are out of order and raises events for each grip added.
      AddGrip(gr)
    Next

    Return True
  End Function

#End Region

#Region "preset gradients"

  ''' <summary>
  ''' Each preset function builds a new instance on every call, adding grips in ascending order so
  ''' AddGrip never needs to re-sort.
  ''' </summary>
  Public Shared Function SoGay() As GH_Gradient
    SoGay = New GH_Gradient()
    SoGay.AddGrip(0.15, Color.FromArgb(255, 130, 160))
    SoGay.AddGrip(0.85, Color.FromArgb(220, 0, 40))
  End Function

  Public Shared Function GreyScale() As GH_Gradient
    GreyScale = New GH_Gradient()
    GreyScale.AddGrip(0.0, Color.White)
    GreyScale.AddGrip(1.0, Color.Black)
  End Function

  Public Shared Function Traffic() As GH_Gradient
    Traffic = New GH_Gradient()
    Traffic.AddGrip(0.0, Color.Green)
    Traffic.AddGrip(0.5, Color.Yellow)
    Traffic.AddGrip(1.0, Color.Red)
  End Function

  Public Shared Function Spectrum() As GH_Gradient
    Spectrum = New GH_Gradient()
    Spectrum.AddGrip(0.0, Color.FromArgb(243, 57, 0))
    Spectrum.AddGrip(0.1, Color.FromArgb(236, 27, 60))
    Spectrum.AddGrip(0.2, Color.FromArgb(210, 0, 118))
    Spectrum.AddGrip(0.3, Color.FromArgb(103, 0, 120))
    Spectrum.AddGrip(0.4, Color.FromArgb(39, 72, 161))
    Spectrum.AddGrip(0.5, Color.FromArgb(1, 192, 229))
    Spectrum.AddGrip(0.6, Color.FromArgb(18, 178, 90))
    Spectrum.AddGrip(0.7, Color.FromArgb(79, 186, 8))
    Spectrum.AddGrip(0.8, Color.FromArgb(220, 237, 32))
    Spectrum.AddGrip(0.9, Color.FromArgb(247, 159, 20))
    Spectrum.AddGrip(1.0, Color.FromArgb(243, 57, 0))
  End Function

  Public Shared Function Zebra() As GH_Gradient
    Zebra = New GH_Gradient()
    ' Every grip has different left and right colours, so each one is a hard edge and the spans
    ' between grips are solid bands. For example, white lies before 0.1, black between 0.1 and
    ' 0.2, and black again after 0.9.
    Zebra.AddGrip(0.1, Color.White, Color.Black)
    Zebra.AddGrip(0.2, Color.Black, Color.White)
    Zebra.AddGrip(0.3, Color.White, Color.Black)
    Zebra.AddGrip(0.4, Color.Black, Color.White)
    Zebra.AddGrip(0.5, Color.White, Color.Black)
    Zebra.AddGrip(0.6, Color.Black, Color.White)
    Zebra.AddGrip(0.7, Color.White, Color.Black)
    Zebra.AddGrip(0.8, Color.Black, Color.White)
    Zebra.AddGrip(0.9, Color.White, Color.Black)
  End Function

  Public Shared Function EarthlyBrown() As GH_Gradient
    EarthlyBrown = New GH_Gradient()
    EarthlyBrown.AddGrip(0.0, Color.FromArgb(80, 55, 25))
    EarthlyBrown.AddGrip(0.5, Color.FromArgb(159, 65, 29))
    EarthlyBrown.AddGrip(1.0, Color.FromArgb(174, 166, 129))
  End Function

  Public Shared Function Heat() As GH_Gradient
    Heat = New GH_Gradient()
    Heat.AddGrip(0.0, Color.FromArgb(234, 38, 0))
    Heat.AddGrip(0.25, Color.FromArgb(234, 126, 0))
    Heat.AddGrip(0.5, Color.FromArgb(254, 244, 84))
    Heat.AddGrip(0.75, Color.FromArgb(173, 203, 249))
    Heat.AddGrip(1.0, Color.FromArgb(75, 107, 169))
  End Function

  Public Shared Function Forest() As GH_Gradient
    Forest = New GH_Gradient()
    Forest.AddGrip(0.0, Color.FromArgb(0, 98, 0))
    Forest.AddGrip(0.25, Color.FromArgb(81, 175, 17))
    Forest.AddGrip(0.5, Color.FromArgb(159, 198, 146))
    Forest.AddGrip(0.75, Color.FromArgb(170, 235, 41))
    Forest.AddGrip(1.0, Color.FromArgb(221, 255, 53))
  End Function

  Friend Shared Function Turbo() As GH_Gradient
    ' The object initializer sets Locked and Linear before any grip exists, so users cannot edit
    ' this preset and it interpolates linearly. In Visual Basic the / operator divides as Double,
    ' so the 35 grips sit evenly at k/34 from 0 to 1.
    Turbo = New GH_Gradient() With {
      .Locked = True,
      .Linear = True
      }
    Turbo.AddGrip(0, Color.FromArgb(48, 18, 59))
    Turbo.AddGrip(1 / 34, Color.FromArgb(56, 40, 112))
    Turbo.AddGrip(2 / 34, Color.FromArgb(63, 62, 156))
    Turbo.AddGrip(3 / 34, Color.FromArgb(68, 82, 193))
    Turbo.AddGrip(4 / 34, Color.FromArgb(70, 102, 221))
    Turbo.AddGrip(5 / 34, Color.FromArgb(71, 122, 241))
    Turbo.AddGrip(6 / 34, Color.FromArgb(69, 140, 253))
    Turbo.AddGrip(7 / 34, Color.FromArgb(60, 159, 253))
    Turbo.AddGrip(8 / 34, Color.FromArgb(47, 178, 244))
    Turbo.AddGrip(9 / 34, Color.FromArgb(34, 196, 227))
    Turbo.AddGrip(10 / 34, Color.FromArgb(26, 212, 208))
    Turbo.AddGrip(11 / 34, Color.FromArgb(25, 225, 188))
    Turbo.AddGrip(12 / 34, Color.FromArgb(34, 235, 170))
    Turbo.AddGrip(13 / 34, Color.FromArgb(55, 244, 146))
    Turbo.AddGrip(14 / 34, Color.FromArgb(82, 250, 122))
    Turbo.AddGrip(15 / 34, Color.FromArgb(111, 254, 96))
    Turbo.AddGrip(16 / 34, Color.FromArgb(139, 255, 75))
    Turbo.AddGrip(17 / 34, Color.FromArgb(163, 252, 60))
    Turbo.AddGrip(18 / 34, Color.FromArgb(183, 247, 53))
    Turbo.AddGrip(19 / 34, Color.FromArgb(202, 238, 52))
    Turbo.AddGrip(20 / 34, Color.FromArgb(219, 226, 54))
    Turbo.AddGrip(21 / 34, Color.FromArgb(234, 212, 57))
    Turbo.AddGrip(22 / 34, Color.FromArgb(245, 197, 58))
    Turbo.AddGrip(23 / 34, Color.FromArgb(252, 180, 54))
    Turbo.AddGrip(24 / 34, Color.FromArgb(254, 161, 48))
    Turbo.AddGrip(25 / 34, Color.FromArgb(253, 139, 38))
    Turbo.AddGrip(26 / 34, Color.FromArgb(249, 117, 29))
    Turbo.AddGrip(27 / 34, Color.FromArgb(241, 94, 19))
    Turbo.AddGrip(28 / 34, Color.FromArgb(232, 75, 12))
    Turbo.AddGrip(29 / 34, Color.FromArgb(220, 60, 7))
    Turbo.AddGrip(30 / 34, Color.FromArgb(206, 45, 4))
    Turbo.AddGrip(31 / 34, Color.FromArgb(189, 32, 2))
    Turbo.AddGrip(32 / 34, Color.FromArgb(169, 22, 1))
    Turbo.AddGrip(33 / 34, Color.FromArgb(147, 12, 1))
    Turbo.AddGrip(1, Color.FromArgb(122, 4, 3))
  End Function

#End Region

#Region "gradient events"

  ''' <summary>
  ''' Represents a quick and dirty grip colour picker.
  ''' </summary>
  Private Class GH_GradientGripColourPicker
    ''' <summary>
    ''' The picker edits the given grip in place and reports each change through the owning
    ''' gradient.
    ''' </summary>
    Protected m_gradient As GH_Gradient
    Protected m_grip As GH_Grip

    Public Sub New(gradient As GH_Gradient, grip As GH_Grip)
      m_gradient = gradient
      m_grip = grip
    End Sub

    Public Sub Show()
      ' Nothing is shown when the gradient is missing or the grip reports itself invalid.
      If (m_gradient Is Nothing) OrElse Not m_grip.IsValid Then
        Return
      End If

      Dim picker As New GH_ColourPicker()
      picker.AllowNumericInput = False
      ' The picker starts from the grip's left colour.
      picker.Colour = m_grip.ColourLeft
      picker.BackColor = SystemColors.Window
      picker.Width = Global_Proc.UiAdjust(200)
      picker.Height = picker.DesiredHeight
      AddHandler picker.ColourChanged, AddressOf Picker_ColourChanged

      Dim menu As New ToolStripDropDownMenu()
      menu.Width = Global_Proc.UiAdjust(200)

      ' The picker is hosted as a custom item of a drop-down menu, which is shown at the screen
      ' cursor.
      GH_DocumentObject.Menu_AppendCustomItem(menu, picker, AddressOf Menu_ColourPickerKeyDown, True, Global_Proc.UiAdjust(210), True)

      menu.Show(Cursor.Position)
    End Sub

    Private Sub Picker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
      ' Both sides receive the picked colour, so a split grip becomes a single colour. Only an
      ' intermediate change is sent.
      m_grip.ColourLeft = e.Colour
      m_grip.ColourRight = e.Colour
      m_gradient.OnGradientChangedIntermediate()
    End Sub

    Private Sub Menu_ColourPickerKeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Cancel
        Case Keys.Return
      End Select
    End Sub
  End Class

#End Region

End Class
End Namespace
