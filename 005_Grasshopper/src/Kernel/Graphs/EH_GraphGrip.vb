Imports System.Drawing

Namespace Grasshopper.Kernel.Graphs
  ''' <summary>
  ''' Contains draggable points.
  ''' </summary>
  Public Class EH_GraphGrip
    ''' <summary>
    ''' X location
    ''' </summary>
    Protected m_x As Double

    ''' <summary>
    ''' Y location
    ''' </summary>
    Protected m_y As Double

    ''' <summary>
    ''' Arbitrary assigned index for tracking reasons.
    ''' </summary>
    Protected m_i As Integer

    ''' <summary>
    ''' Points can be constrained to the unit domain. 
    ''' If you don't know what this is, don't worry, things should work
    ''' without you even noticing. If you really want
    ''' you can set this any way you like, as long as you take proper
    ''' care of the translation methods to respect your constraint
    ''' requirements.
    ''' </summary>
    Protected m_c As EH_GripConstraint = EH_GripConstraint.none

    ''' <summary>
    ''' Signifies that the grip has moved.
    ''' </summary>
    ''' <param name="sender">Used to track the source of events.</param>
    ''' <param name="bIntermediate">Denotes whether the change is intermediate.</param>
    Public Event GripChanged(ByVal sender As EH_GraphGrip, ByVal bIntermediate As Boolean)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new Grip
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new Grip
    ''' </summary>
    ''' <param name="nX">Initial X location</param>
    ''' <param name="nY">Initial Y location</param>
    Public Sub New(ByVal nX As Double, ByVal nY As Double)
      m_x = nX
      m_y = nY
    End Sub
    ''' <summary>
    ''' Initializes a new Grip
    ''' </summary>
    ''' <param name="nX">Initial X location</param>
    ''' <param name="nY">Initial Y location</param>
    ''' <param name="nConstraint">Initial Constraint</param>
    Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nConstraint As EH_GripConstraint)
      m_x = nX
      m_y = nY
      m_c = nConstraint
    End Sub
    ''' <summary>
    ''' Initializes a new Grip
    ''' </summary>
    ''' <param name="nOther">Initializer</param>
    Public Sub New(ByVal nOther As EH_GraphGrip)
      ' Copies position, index and constraint. Handlers attached to GripChanged on nOther are not
      ' carried over to the new grip.
      m_x = nOther.m_x
      m_y = nOther.m_y
      m_i = nOther.m_i
      m_c = nOther.m_c
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fires the GripChanged event.
    ''' </summary>
    ''' <param name="bIntermediate">Should be True if the event firing is part of an intermediate sequence of messages.</param>
    Public Sub OnGripChanged(ByVal bIntermediate As Boolean)
      ' This is the only place GripChanged is raised. The property setters, SetIndex and
      ' LimitToUnitDomain never raise it, so callers must call this after moving a grip.
      RaiseEvent GripChanged(Me, bIntermediate)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Sets the internal index value. DO NOT USE unless you know exactly what you are doing.
    ''' </summary>
    ''' <param name="nIndex">New index value.</param>
    Public Sub SetIndex(ByVal nIndex As Integer)
      ' Index takes part in equality, so changing it makes a grip unequal to an otherwise
      ' identical one.
      m_i = nIndex
    End Sub
    ''' <summary>
    ''' Gets the internal index value.
    ''' </summary>
    ReadOnly Property Index As Integer
      Get
        Return m_i
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the X location of this grip.
    ''' </summary>
    ''' <remarks>Using this property to make many changes directly might not notify parent Graph.</remarks>
    Property X() As Double
      Get
        Return m_x
      End Get
      Set(ByVal value As Double)
        m_x = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Y location of this grip.
    ''' </summary>
    ''' <remarks>Using this property to make many changes directly might not notify parent Graph.</remarks>
    Property Y() As Double
      Get
        Return m_y
      End Get
      Set(ByVal value As Double)
        m_y = value
      End Set
    End Property
    ''' <summary>
    ''' Gets the coordinates of this grip.
    ''' </summary>
    ReadOnly Property Point As PointF
      Get
        ' Narrowing to Single drops precision, so grips that differ only beyond single precision
        ' give the same PointF.
        Dim P As New PointF(System.Convert.ToSingle(m_x), System.Convert.ToSingle(m_y))
        Return P
      End Get
    End Property
    ''' <summary>
    ''' Limits the coordinates of this grip to the unit domain [0, 1] x [0, 1]
    ''' </summary>
    ''' <param name="bLimitX">If True, limits X coordinate to unit domain</param>
    ''' <param name="bLimitY">If True, limits Y coordinate to unit domain</param>
    Public Sub LimitToUnitDomain(ByVal bLimitX As Boolean, ByVal bLimitY As Boolean)
      ' Ignores m_c and raises no event. Math.Max and Math.Min return NaN for a NaN coordinate, so
      ' a NaN stays unclamped.
      If bLimitX Then
        m_x = Math.Max(m_x, 0.0)
        m_x = Math.Min(m_x, 1.0)
      End If
      If bLimitY Then
        m_y = Math.Max(m_y, 0.0)
        m_y = Math.Min(m_y, 1.0)
      End If
    End Sub

    ''' <summary>
    ''' Gets or sets this grip's constraint type.
    ''' </summary>
    Property Constraint() As EH_GripConstraint
      Get
        Return m_c
      End Get
      Set(ByVal value As EH_GripConstraint)
        m_c = value
      End Set
    End Property

#End Region

#Region "Equality"
    ''' <summary>
    ''' Compares two grips.
    ''' </summary>
    ''' <param name="A">Left operand.</param>
    ''' <param name="B">Right operand.</param>
    ''' <returns>True if the grips are at the same Index and location and have the same constraint.</returns>
    Overloads Shared Operator =(ByVal A As EH_GraphGrip, ByVal B As EH_GraphGrip) As Boolean
      ' Is Nothing compares references, which avoids recursing into this operator. Two Nothing
      ' operands count as equal.
      If A Is Nothing Then
        If B Is Nothing Then Return True
        Return False
      End If
      If B Is Nothing Then Return False

      ' Coordinates are compared exactly, with no tolerance, and NaN never equals NaN.
      If A.m_x <> B.m_x Then Return False
      If A.m_y <> B.m_y Then Return False
      If A.m_i <> B.m_i Then Return False
      If A.m_c <> B.m_c Then Return False

      Return True
    End Operator

    ''' <summary>
    ''' Compares two grips.
    ''' </summary>
    ''' <param name="A">Left operand.</param>
    ''' <param name="B">Right operand.</param>
    ''' <returns>True if the grips are either at a different Index or location or have a different constraint.</returns>
    Overloads Shared Operator <>(ByVal A As EH_GraphGrip, ByVal B As EH_GraphGrip) As Boolean
      ' Defined through =, so Nothing operands are handled the same way.
      Return (Not A = B)
    End Operator

#End Region

  End Class
End Namespace
