' Exposes openNURBS points, vectors and intervals, and surface UV references, to a property grid
' by wrapping each object in a class whose public properties read and write its parts. Each
' wrapper keeps the wrapped object in a protected field and rounds values it reads to 12 decimals.
' After each write it calls OnChanged on EH_WrapperBase, which passes the wrapper to the delegate
' given at construction. A paired ExpandableObjectConverter lets the grid expand each wrapper into
' its parts while showing a fixed label and refusing text conversion. EH_OnPlaneModifier holds
' shared routines that replace one axis of a plane and rebuild the other two.
Imports System.ComponentModel
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Utility

Public MustInherit Class EH_WrapperBase
  ''' <summary>
  ''' Listener that OnChanged calls. It stays Nothing when the parameterless base constructor is
  ''' used, so edits still apply but notify no one.
  ''' </summary>
  Private m_event As EH_WrapperChanged
  Protected Sub New()
  End Sub
  Protected Sub New(ByVal wrapper_delegate As EH_WrapperChanged)
    m_event = wrapper_delegate
  End Sub

  ''' <summary>
  ''' Triggers event calls.
  ''' </summary>
  Protected Sub OnChanged()
    ' With no delegate there is nothing to notify, so the call quietly does nothing.
    If m_event Is Nothing Then Return
    Call m_event(Me)
  End Sub
End Class
#Region "On3dPoint"
''' <summary>
''' The converter makes the grid show "3D Point" on the collapsed row and list X, Y and Z beneath
''' it.
''' </summary>
<TypeConverter(GetType(EH_On3dPoint_Wrapper_TypeConverter))> _
<Description("3D Point")> _
Public Class EH_On3dPoint_Wrapper
  Inherits EH_WrapperBase
  ''' <summary>
  ''' May be Nothing. Getters then report NaN, and the first setter replaces it with a new point at
  ''' the origin.
  ''' </summary>
  Protected m_point As On3dPoint
  ''' <summary>
  ''' No listener is supplied here, so edits through this wrapper are never reported.
  ''' </summary>
  Public Sub New(ByRef pt As On3dPoint)
    m_point = pt
  End Sub
  Public Sub New(ByRef pt As On3dPoint, ByVal wrapperdelegate As EH_WrapperChanged)
    MyBase.New(wrapperdelegate)
    m_point = pt
  End Sub

  ''' <summary>
  ''' RefreshProperties.All makes the grid reread every property after an edit, so rows that depend
  ''' on this value update too.
  ''' </summary>
  <RefreshProperties(RefreshProperties.All), Description("X-coordinate of point")> <Category("Coordinates")> Public Property X As Double
    Get
      If m_point Is Nothing Then Return Double.NaN
      ' Rounding to 12 decimals hides floating noise in the grid: 0.1 + 0.2, stored as
      ' 0.30000000000000004, shows as 0.3. The stored value keeps full precision.
      Return Math.Round(m_point.x, 12)
    End Get
    Set(value As Double)
      ' If the wrapper holds Nothing, a fresh origin point is created, so setting X = 5 yields (5,
      ' 0, 0). The caller must then read InternalPoint to reach that new object.
      If m_point Is Nothing Then m_point = New On3dPoint(0, 0, 0)
      ' Set writes all three coordinates, so Y and Z are read back from the point to keep them
      ' unchanged.
      m_point.Set(value, m_point.y, m_point.z)
      ' Notifies after the change, so the listener already sees the new value.
      Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("Y-coordinate of point")> <Category("Coordinates")> Public Property Y As Double
    Get
      If m_point Is Nothing Then Return Double.NaN
      Return Math.Round(m_point.y, 12)
    End Get
    Set(value As Double)
      If m_point Is Nothing Then m_point = New On3dPoint(0, 0, 0)
      m_point.Set(m_point.x, value, m_point.z)
      Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("Z-coordinate of point")> <Category("Coordinates")> Public Property Z As Double
    Get
      If m_point Is Nothing Then Return Double.NaN
      Return Math.Round(m_point.z, 12)
    End Get
    Set(value As Double)
      If m_point Is Nothing Then m_point = New On3dPoint(0, 0, 0)
      m_point.Set(m_point.x, m_point.y, value)
      Call OnChanged()
    End Set
  End Property

  ''' <summary>
  ''' Returns the current point. This is a different object from the one passed in if a setter had
  ''' to create it.
  ''' </summary>
  Public Function InternalPoint() As RMA.OpenNURBS.On3dPoint
    Return m_point
  End Function

End Class

Public Class EH_On3dPoint_Wrapper_TypeConverter
  Inherits ExpandableObjectConverter
  ''' <summary>
  ''' Returning False keeps the grid from accepting typed text for the whole object, so it can only
  ''' be edited through its parts.
  ''' </summary>
  Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
    Return False
  End Function
  Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
    Return False
  End Function
  ''' <summary>
  ''' Returns the fixed label whatever the value or destination type.
  ''' </summary>
  Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
    Return "3D Point"
  End Function
End Class
#End Region
#Region "On3dVector"
<TypeConverter(GetType(EH_On3dVector_Wrapper_TypeConverter))> _
<Description("3D Vector")> _
Public Class EH_On3dVector_Wrapper
  Inherits EH_WrapperBase
  ''' <summary>
  ''' Same rules as the point field: Nothing reads as NaN, and the first setter replaces it with a
  ''' zero vector.
  ''' </summary>
  Protected m_vector As On3dVector
  Public Sub New(ByRef vec As On3dVector)
    m_vector = vec
  End Sub
  Public Sub New(ByRef vec As On3dVector, ByVal wrapperdelegate As EH_WrapperChanged)
    MyBase.New(wrapperdelegate)
    m_vector = vec
  End Sub

#Region "Components"
  <RefreshProperties(RefreshProperties.All), Description("X-component of vector")> <Category("Components")> Public Property X As Double
    Get
      If m_vector Is Nothing Then Return Double.NaN
      Return Math.Round(m_vector.x, 12)
    End Get
    Set(value As Double)
      If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
      m_vector.Set(value, m_vector.y, m_vector.z)
      Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("Y-component of vector")> <Category("Components")> Public Property Y As Double
    Get
      If m_vector Is Nothing Then Return Double.NaN
      Return Math.Round(m_vector.y, 12)
    End Get
    Set(value As Double)
      If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
      m_vector.Set(m_vector.x, value, m_vector.z)
      Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("Z-component of vector")> <Category("Components")> Public Property Z As Double
    Get
      If m_vector Is Nothing Then Return Double.NaN
      Return Math.Round(m_vector.z, 12)
    End Get
    Set(value As Double)
      If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
      m_vector.Set(m_vector.x, m_vector.y, value)
      Call OnChanged()
    End Set
  End Property
#End Region
#Region "Properties"
  ''' <summary>
  ''' Text rather than a number so the unit symbol from EH_Format.RhinoUnitSymbol can be appended to
  ''' the length rounded to 12 decimals. It is read-only because it follows from X, Y and Z.
  ''' </summary>
  <Category("Properties"), Description("Magnitude (length) of vector")> Public ReadOnly Property Length As String
    Get
      If m_vector Is Nothing Then Return String.Format("{0}", Double.NaN)
      Return String.Format("{0}{1}", Math.Round(m_vector.Length(), 12), EH_Format.RhinoUnitSymbol())
    End Get
  End Property
  ''' <summary>
  ''' Gives "Yes" or "No" from On3dVector.IsTiny, or "No vector" when nothing is wrapped.
  ''' </summary>
  <Category("Properties"), Description("True if a vector is dangerously short")> Public ReadOnly Property Tiny As String
    Get
      If m_vector Is Nothing Then Return "No vector"
      If m_vector.IsTiny() Then Return "Yes"
      Return "No"
    End Get
  End Property
#End Region
  ''' <summary>
  ''' May return a new zero-based vector rather than the one passed in, if a setter created it.
  ''' </summary>
  Public Function InternalVector() As RMA.OpenNURBS.On3dVector
    Return m_vector
  End Function

End Class

Public Class EH_On3dVector_Wrapper_TypeConverter
  Inherits System.ComponentModel.ExpandableObjectConverter

  Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
    Return False
  End Function

  Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
    Return False
  End Function

  Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
    Return "3D Vector"
  End Function
End Class
#End Region
#Region "OnInterval"
<Description("Interval")> _
<TypeConverter(GetType(EH_OnInterval_Wrapper_TypeConverter))> _
Public Class EH_OnInterval_Wrapper
  Inherits EH_WrapperBase
  ''' <summary>
  ''' A is m_t(0), the start, and B is m_t(1), the end. A Nothing interval becomes (0, 0) on the
  ''' first write.
  ''' </summary>
  Protected m_interval As OnInterval
  Public Sub New(ByRef interval As OnInterval)
    m_interval = interval
  End Sub
  Public Sub New(ByRef interval As OnInterval, ByVal wrapperdelegate As EH_WrapperChanged)
    MyBase.New(wrapperdelegate)
    m_interval = interval
  End Sub

#Region "Domain"
  <RefreshProperties(RefreshProperties.All), Description("Start of interval")> <Category("Domain")> Public Property A As Double
    Get
      If m_interval Is Nothing Then Return Double.NaN
      Return Math.Round(m_interval.m_t(0), 12)
    End Get
    Set(value As Double)
      If m_interval Is Nothing Then m_interval = New OnInterval(0, 0)
      ' Set takes both ends, so the current end is passed back unchanged and only the start moves.
      m_interval.Set(value, m_interval.m_t(1)) : Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("End of interval")> <Category("Domain")> Public Property B As Double
    Get
      If m_interval Is Nothing Then Return Double.NaN
      Return Math.Round(m_interval.m_t(1), 12)
    End Get
    Set(value As Double)
      If m_interval Is Nothing Then m_interval = New OnInterval(0, 0)
      m_interval.Set(m_interval.m_t(0), value) : Call OnChanged()
    End Set
  End Property
#End Region
#Region "Properties"
  <Category("Properties"), Description("Length (size) of interval")> Public ReadOnly Property Length As String
    Get
      If m_interval Is Nothing Then Return String.Format("{0}", Double.NaN)
      ' Length is end minus start and can be negative. Unlike the vector length, it carries no
      ' unit symbol.
      Return String.Format("{0}", Math.Round(m_interval.Length(), 12))
    End Get
  End Property
  <Category("Properties"), Description("True if interval is decreasing")> Public ReadOnly Property Decreasing As String
    Get
      If m_interval Is Nothing Then Return "No interval"
      If m_interval.IsDecreasing() Then Return "Yes"
      Return "No"
    End Get
  End Property
  <Category("Properties"), Description("True if an interval is empty (unset)")> Public ReadOnly Property Empty As String
    Get
      If m_interval Is Nothing Then Return "No interval"
      If m_interval.IsEmptySet() Then Return "Yes"
      Return "No"
    End Get
  End Property
  <Category("Properties"), Description("True if an interval is dangerously small")> Public ReadOnly Property Tiny As String
    Get
      If m_interval Is Nothing Then Return "No interval"
      ' Compared by magnitude so decreasing intervals are judged too. A = 5, B = 3 gives length
      ' -2, Decreasing "Yes" and Tiny "No"; A = B gives Tiny "Yes".
      If Math.Abs(m_interval.Length()) < OnUtil.On_ZERO_TOLERANCE Then Return "Yes"
      Return "No"
    End Get
  End Property
#End Region
  Public Function InternalInterval() As RMA.OpenNURBS.OnInterval
    Return m_interval
  End Function

End Class

Public Class EH_OnInterval_Wrapper_TypeConverter
  Inherits System.ComponentModel.ExpandableObjectConverter

  Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
    Return False
  End Function

  Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
    ' The label reads "Domain", while the class description says "Interval".
    Return "Domain"
  End Function

  Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
    Return False
  End Function

End Class
#End Region
#Region "UV Reference"
<TypeConverter(GetType(EH_PointRefUV_Wrapper_TypeConverter))> _
<Description("UV Reference")> _
Public Class EH_PointRefUV_Wrapper
  Inherits EH_WrapperBase

  ''' <summary>
  ''' m_RefParam(0) and m_RefParam(1) hold U and V. The wrapper touches the type and index only when
  ''' it has to create the object.
  ''' </summary>
  Protected m_ref As Kernel.Types.EH_PointRefData

  Public Sub New(ByRef ref As Kernel.Types.EH_PointRefData)
    m_ref = ref
  End Sub
  Public Sub New(ByRef ref As Kernel.Types.EH_PointRefData, ByVal wrapperdelegate As EH_WrapperChanged)
    MyBase.New(wrapperdelegate)
    m_ref = ref
  End Sub

  <RefreshProperties(RefreshProperties.All), Description("Surface U domain ratio")> <Category("Coordinates")> Public Property U As Double
    Get
      If m_ref Is Nothing Then Return Double.NaN
      Return Math.Round(m_ref.m_RefParam(0), 12)
    End Get
    Set(value As Double)
      ' A Nothing reference is replaced by a srf_param reference with both parameters 0 and index
      ' -1 before the edit, so setting U = 0.5 there leaves (0.5, 0).
      If m_ref Is Nothing Then
        m_ref = New Kernel.Types.EH_PointRefData
        m_ref.m_RefType = Kernel.Types.EH_PointRefType.srf_param
        m_ref.m_RefParam(0) = 0 : m_ref.m_RefParam(1) = 0
        m_ref.m_RefIndex = -1
      End If
      ' Only the U entry changes. An existing reference keeps its type and index even if they are
      ' not srf_param.
      m_ref.m_RefParam(0) = value : Call OnChanged()
    End Set
  End Property

  <RefreshProperties(RefreshProperties.All), Description("Surface V domain ratio")> <Category("Coordinates")> Public Property V As Double
    Get
      If m_ref Is Nothing Then Return Double.NaN
      Return Math.Round(m_ref.m_RefParam(1), 12)
    End Get
    Set(value As Double)
      If m_ref Is Nothing Then
        m_ref = New Kernel.Types.EH_PointRefData
        m_ref.m_RefType = Kernel.Types.EH_PointRefType.srf_param
        m_ref.m_RefParam(0) = 0 : m_ref.m_RefParam(1) = 0
        m_ref.m_RefIndex = -1
      End If
      ' Same creation rule as U. Only the V entry is written, so creating through V leaves U at 0.
      m_ref.m_RefParam(1) = value : Call OnChanged()
    End Set
  End Property
  ''' <summary>
  ''' Returns the reference, which is a new object if a setter created it.
  ''' </summary>
  Public Function InternalRefence() As Kernel.Types.EH_PointRefData
    Return m_ref
  End Function

End Class

Public Class EH_PointRefUV_Wrapper_TypeConverter
  Inherits System.ComponentModel.ExpandableObjectConverter

  Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
    Return False
  End Function
  Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
    Return False
  End Function
  Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
    Return "Surface Reference"
  End Function


End Class
#End Region
''' <summary>
''' MustInherit together with a private constructor means no instance can exist, so only the shared
''' routines are used.
''' </summary>
Public MustInherit Class EH_OnPlaneModifier
  Private Sub New()
  End Sub
  ''' <summary>
  ''' With P on the world XY plane and x_axis = (0, 2, 0): yax = (0, 0, 1) × (0, 2, 0) = (-2, 0, 0)
  ''' and zax = (0, 2, 0) × (-2, 0, 0) = (0, 0, 4). After unitizing, the axes are (0, 1, 0), (-1, 0,
  ''' 0) and (0, 0, 1).
  ''' </summary>
  Public Shared Sub Set_X(ByVal P As RMA.OpenNURBS.OnPlane, ByVal x_axis As RMA.OpenNURBS.On3dVector)
    ' yax must come first because zax is built from it. If x_axis is parallel to P.zaxis, this
    ' product is the zero vector and no perpendicular axis can be derived.
    Dim yax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(P.zaxis, x_axis)
    Dim zax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(x_axis, yax)
    ' Unitize works on x_axis itself, so the vector passed in is changed too, and the plane then
    ' takes that same object as its axis.
    x_axis.Unitize() : yax.Unitize() : zax.Unitize()
    P.xaxis = x_axis : P.yaxis = yax : P.zaxis = zax
    ' Recomputes the plane equation from the new axes. Without it, the equation would still follow
    ' the old z axis.
    P.UpdateEquation()
  End Sub
  Public Shared Sub Set_Y(ByVal P As RMA.OpenNURBS.OnPlane, ByVal y_axis As RMA.OpenNURBS.On3dVector)
    ' Mirrors Set_X: x comes from the new y and the old z, then z from x and y, keeping the x, y,
    ' z order right-handed.
    Dim xax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(y_axis, P.zaxis)
    Dim zax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(xax, y_axis)
    xax.Unitize() : y_axis.Unitize() : zax.Unitize()
    P.xaxis = xax : P.yaxis = y_axis : P.zaxis = zax
    P.UpdateEquation()
  End Sub
  Public Shared Sub Set_Z(ByVal P As RMA.OpenNURBS.OnPlane, ByVal z_axis As RMA.OpenNURBS.On3dVector)
    ' The old y axis serves as the reference here: x = old y × z, then y = z × x. A z_axis
    ' parallel to the old y axis gives a zero x axis.
    Dim xax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(P.yaxis, z_axis)
    Dim yax As RMA.OpenNURBS.On3dVector = RMA.OpenNURBS.OnUtil.ON_CrossProduct(z_axis, xax)
    xax.Unitize() : yax.Unitize() : z_axis.Unitize()
    P.xaxis = xax : P.yaxis = yax : P.zaxis = z_axis
    P.UpdateEquation()
  End Sub
End Class
End Namespace
