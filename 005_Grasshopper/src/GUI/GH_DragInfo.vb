Namespace Grasshopper.GUI

Public Class GH_DragInfo

  ''' <summary>The drag region</summary>
  Private m_region As Rectangle = Rectangle.Empty

  ''' <summary>Drag constraint</summary>
  Private m_constraint As GH_Constraint = GH_Constraint.None

  ''' <summary>Canvas bounds at start of drag</summary>
  Private m_box_0 As Rectangle

  ''' <summary>Canvas bounds after drag</summary>
  Private m_box_1 As Rectangle

  ''' <summary>Canvas pivot pt at start of drag</summary>
  Private m_pt_0 As Point

  ''' <summary>Canvas pivot pt after drag</summary>
  Private m_pt_1 As Point

  ''' <summary>
  ''' Creates a new drag information object.
  ''' </summary>
  ''' <param name="drag_point">Mouse location at start of drag.</param>
  ''' <param name="initial_shape">Initial item bounds.</param>
  Public Sub New(ByVal drag_point As Point, ByVal initial_shape As Rectangle)
    m_pt_0 = drag_point
    m_pt_1 = drag_point
    m_box_0 = initial_shape
    m_box_1 = initial_shape
  End Sub

  ''' <summary>
  ''' Gets or sets the Drag region.
  ''' </summary>
  Public Property Region As Rectangle
    Get
      Return m_region
    End Get
    Set(ByVal value As Rectangle)
      m_region = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the Drag constraint.
  ''' </summary>
  Public Property Constraint As GH_Constraint
    Get
      Return m_constraint
    End Get
    Set(ByVal value As GH_Constraint)
      m_constraint = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the initial box in canvas space.
  ''' </summary>
  Public ReadOnly Property Box_Start As Rectangle
    Get
      Return m_box_0
    End Get
  End Property

  ''' <summary>
  ''' Gets the non-constrained, non-clampd box in canvas space.
  ''' </summary>
  Public ReadOnly Property Box_Drag As Rectangle
    Get
      ' Holds the box after the last Drag call, with the constraint and region clamping applied.
      Return m_box_1
    End Get
  End Property

  ''' <summary>
  ''' Gets the original canvas pivot point.
  ''' </summary>
  Public ReadOnly Property Point_Start As Point
    Get
      Return m_pt_0
    End Get
  End Property

  ''' <summary>
  ''' Gets the non-constrained, non-clamped pivot point.
  ''' </summary>
  Public ReadOnly Property Point_Drag As Point
    Get
      ' Holds the raw mouse point, without constraint or clamping.
      Return m_pt_1
    End Get
  End Property

  ''' <summary>
  ''' Update item position.
  ''' </summary>
  ''' <param name="new_point">New canvas mouse position.</param>
  Public Sub Drag(ByVal new_point As Point)

    'Store drag point
    m_pt_1 = new_point

    'Calculate delta movements
    Dim dX As Integer = (m_pt_1.X - m_pt_0.X)
    Dim dY As Integer = (m_pt_1.Y - m_pt_0.Y)

    'Apply constraints
    If m_constraint = GH_Constraint.Horizontal Then dY = 0
    If m_constraint = GH_Constraint.Vertical Then dX = 0

    'Update drag box
    m_box_1 = m_box_0
    m_box_1.Offset(dX, dY)

    'Clamp drag box to drag region
    If (Not m_region.IsEmpty) Then
      m_box_1.X = Math.Max(m_box_1.X, m_region.X)
      m_box_1.Y = Math.Max(m_box_1.Y, m_region.Y)

      ' Min runs after Max, so a box larger than the region is aligned to the right or bottom
      ' edge, e.g. region X 0 width 100, box width 150 gives X = -50.
      m_box_1.X = Math.Min(m_box_1.X, m_region.Right - m_box_1.Width)
      m_box_1.Y = Math.Min(m_box_1.Y, m_region.Bottom - m_box_1.Height)
    End If

  End Sub

End Class

End Namespace
