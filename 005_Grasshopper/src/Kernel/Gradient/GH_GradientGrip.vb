' Models one stop on a colour gradient. A stop is a position m_t with one colour for its left side
' and one for its right. Equal colours make a smooth stop, and differing colours make a hard break
' at that position. Grips sort by position, and an interpolating constructor and the shared Blend
' function build stops between two others. The property-grid properties clamp their input and
' raise GripChanged. Factor and the colour indexer set fields silently. Write and Read store and
' load the selection state, position and both colours.
Imports System.Drawing
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Gradient
  Public Class GH_GradientGrip
    Implements IComparable(Of GH_GradientGrip)
    Implements GH_IO.GH_ISerializable

#Region "Members"
    ''' <summary>
    ''' Raised only by the property-grid setters, so code that changes Factor or the indexer
    ''' directly gets no notification.
    ''' </summary>
    Public Event GripChanged(sender As GH_GradientGrip)

    Protected m_selected As Boolean = False
    ''' <summary>
    ''' Position along the gradient. It is clamped to 0..1 only through BlendFactor.
    ''' </summary>
    Protected m_t As Double = 0.0
    ''' <summary>
    ''' m_col0 is the colour on the left of the grip and m_col1 the colour on the right.
    ''' </summary>
    Protected m_col0 As Color = System.Drawing.Color.White
    Protected m_col1 As Color = System.Drawing.Color.Black
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(nT As Double)
      m_t = nT
    End Sub

    Public Sub New(ByVal nT As Double, ByVal nC As Color)
      m_t = nT
      m_col0 = nC
      m_col1 = nC
    End Sub

    Public Sub New(ByVal nT As Double, ByVal nC0 As Color, ByVal nC1 As Color)
      m_t = nT
      m_col0 = nC0
      m_col1 = nC1
    End Sub

    ''' <summary>
    ''' Copies position and both colours but not the selection, so a copy always starts unselected.
    ''' </summary>
    Public Sub New(nOther As GH_GradientGrip)
      m_t = nOther.m_t
      m_col0 = nOther.m_col0
      m_col1 = nOther.m_col1
    End Sub

    Public Sub New(ByVal A As GH_GradientGrip, ByVal B As GH_GradientGrip, ByVal f As Double)
      ' Linear interpolation between the two grips: factors 0.2 and 0.6 with f = 0.5 give 0.2 +
      ' 0.5 * 0.4 = 0.4.
      m_t = A.m_t + f * (B.m_t - A.m_t)
      m_col0 = Blend(A.m_col0, B.m_col0, f)
      m_col1 = Blend(A.m_col1, B.m_col1, f)
    End Sub
#End Region

#Region "IComparable"
    Public Function CompareTo(other As GH_GradientGrip) As Integer Implements IComparable(Of GH_GradientGrip).CompareTo
      ' A Nothing argument sorts before any grip, and otherwise grips order by factor, so sorting
      ' a list puts them in gradient order.
      If other Is Nothing Then Return 1
      Return m_t.CompareTo(other.m_t)
    End Function
#End Region

#Region "Properties"
    <System.ComponentModel.Browsable(False)>
    Public Property Selected As Boolean
      Get
        Return m_selected
      End Get
      Set(value As Boolean)
        m_selected = value
      End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Factor As Double
      Get
        Return m_t
      End Get
      Set(value As Double)
        m_t = value
      End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Default Public Property Color(ByVal index As Integer) As Color
      Get
        If index = 0 Then Return m_col0
        If index = 1 Then Return m_col1
        Throw New Exception("Gradient Grip color index is out of range")
      End Get
      Set(value As Color)
        If index = 0 Then m_col0 = value : Exit Property
        If index = 1 Then m_col1 = value : Exit Property
        ' Index 2 is write-only and sets both sides at once, which makes the grip smooth.
        If index = 2 Then m_col0 = value : m_col1 = value : Exit Property
        Throw New Exception("Gradient Grip color index is out of range")
      End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Smooth As Boolean
      Get
        Return (Me.m_col0 = Me.m_col1)
      End Get
    End Property
#End Region

#Region "For Property Grid"
    <System.ComponentModel.DisplayName("Factor")> _
    <System.ComponentModel.Description("Controls the distance along the gradient")> _
    Public Property BlendFactor As Double
      Get
        ' Shown to three decimals, so 0.12345 appears as 0.123 while the stored value keeps full
        ' precision.
        Return Math.Round(m_t, 3)
      End Get
      Set(value As Double)
        ' Input is clamped to 0..1: 1.2 becomes 1.0 and -0.5 becomes 0.0.
        value = Math.Max(value, 0.0)
        value = Math.Min(value, 1.0)
        ' No event is raised when the clamped value equals the current one.
        If m_t = value Then Exit Property
        m_t = value
        RaiseEvent GripChanged(Me)
      End Set
    End Property

    ''' <summary>
    ''' RefreshProperties.All makes the grid reload every property, so ColourOut shows the change
    ''' made here.
    ''' </summary>
    <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    <System.ComponentModel.DisplayName("Colour in")> _
    <System.ComponentModel.Description("Gets or sets the colour to the left of the grip")> _
    Public Property ColourIn As Color
      Get
        Return Me.m_col0
      End Get
      Set(value As Color)
        ' A smooth grip stays smooth because both sides follow the new colour. A split grip keeps
        ' its right colour.
        If (Me.Smooth) Then Me.m_col1 = value
        Me.m_col0 = value
        RaiseEvent GripChanged(Me)
      End Set
    End Property

    <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    <System.ComponentModel.DisplayName("Colour out")> _
    <System.ComponentModel.Description("Gets or sets the colour to the right of the grip")> _
    Public Property ColourOut As Color
      Get
        Return Me.m_col1
      End Get
      Set(value As Color)
        Me.m_col1 = value
        RaiseEvent GripChanged(Me)
      End Set
    End Property
#End Region

#Region "Utility Methods"
    Private Shared Function Clip255(ByVal v As Integer) As Integer
      If v < 0 Then Return 0
      If v > 255 Then Return 255
      Return v
    End Function
    Private Shared Function Clip255(ByVal v As Double) As Integer
      If (v <= 0.0) Then Return 0
      ' Values at or beyond the ends clip to 0 or 255. Values in between are converted by CType,
      ' which rounds to the nearest integer rather than truncating.
      If (v >= 255) Then Return 255
      Return CType(v, Integer)
    End Function
    Private Shared Function Clip1(ByVal v As Double) As Double
      If v < 0.0 Then Return 0.0
      If v > 1.0 Then Return 1.0
      Return v
    End Function

    Private Shared Function RGB(ByVal R As Integer, G As Integer, B As Integer) As Color
      Return System.Drawing.Color.FromArgb(Clip255(R), Clip255(G), Clip255(B))
    End Function
    Private Shared Function ARGB(ByVal A As Integer, ByVal R As Integer, G As Integer, B As Integer) As Color
      Return System.Drawing.Color.FromArgb(Clip255(A), Clip255(R), Clip255(G), Clip255(B))
    End Function
    Private Shared Function RGB(ByVal R As Double, G As Double, B As Double) As Color
      Return System.Drawing.Color.FromArgb(Clip255(R), Clip255(G), Clip255(B))
    End Function
    Private Shared Function ARGB(ByVal A As Double, ByVal R As Double, G As Double, B As Double) As Color
      Return System.Drawing.Color.FromArgb(Clip255(A), Clip255(R), Clip255(G), Clip255(B))
    End Function

    ''' <summary>
    ''' Interpolates each channel, alpha included, as A + t * (B - A), with the result clipped to
    ''' 0..255. For example, red 0 to 200 at t = 0.25 gives 50. t itself is not clamped, so values
    ''' outside 0..1 extrapolate until the clip stops them.
    ''' </summary>
    Public Shared Function Blend(ByRef A As Color, ByRef B As Color, ByRef t As Double) As Color
      Return ARGB(Convert.ToInt32(A.A) + t * (Convert.ToInt32(B.A) - A.A), Convert.ToInt32(A.R) + t * (Convert.ToInt32(B.R) - A.R), Convert.ToInt32(A.G) + t * (Convert.ToInt32(B.G) - A.G), Convert.ToInt32(A.B) + t * (Convert.ToInt32(B.B) - A.B))
    End Function
#End Region

#Region "I/O"
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetBoolean("selected", Me.m_selected)
      ' The key names here must match those in Read. Both colours share the "color" key and are
      ' told apart by index 0 and 1.
      writer.SetDouble("factor", m_t)
      writer.SetDrawingColor("color", 0, m_col0)
      writer.SetDrawingColor("color", 1, m_col1)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      m_selected = reader.GetBoolean("selected")
      m_t = reader.GetDouble("factor")
      m_col0 = reader.GetDrawingColor("color", 0)
      m_col1 = reader.GetDrawingColor("color", 1)
      Return True
    End Function
#End Region

  End Class

End Namespace
