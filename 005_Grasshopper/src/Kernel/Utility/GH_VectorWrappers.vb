' Exposes a Vector3d to a property grid as editable X, Y and Z rows plus read-only Length and Tiny
' rows. The wrapper keeps its own copy of the vector, since Vector3d is a structure; each setter
' changes that copy and passes the wrapper and the new vector to the delegate, and InternalVector
' returns the current copy. The type converter shows it as an expandable row labeled 3D Vector
' that cannot be typed into.
Imports Rhino.Geometry
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Utility

  <TypeConverter(GetType(GH_Vector3d_Wrapper_TypeConverter))> _
  <Description("3D Vector")> _
  Public Class GH_Vector3d_Wrapper

#Region "Members"

    Private m_delegate As GH_Vector3dWrapperDelegate
    Private m_vector As Vector3d

#End Region

#Region "construction"

    ''' <summary>
    ''' ByRef is only read; later edits reach the owner through the delegate, not through the
    ''' caller's variable.
    ''' </summary>
    Public Sub New(ByRef vec As Vector3d, ByVal wrapperdelegate As GH_Vector3dWrapperDelegate)
      m_delegate = wrapperdelegate
      m_vector = vec
    End Sub

#End Region

#Region "callbacks"

    ''' <summary>
    ''' With no delegate, edits stay inside the wrapper.
    ''' </summary>
    Private Sub OnChanged()
      If (m_delegate Is Nothing) Then
        Return
      End If
      m_delegate(Me, m_vector)
    End Sub

#End Region

#Region "properties"

    ''' <summary>
    ''' RefreshProperties.All makes the grid reread every row after an edit, so Length and Tiny
    ''' follow component changes.
    ''' </summary>
    <Description("X-component of vector")> _
    <Category("Components")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property X() As Double
      Get
        ' Rounded to 12 decimals only for display; the stored component keeps full precision.
        Return Math.Round(m_vector.X, 12)
      End Get
      Set(ByVal d_x As Double)
        m_vector.X = d_x
        OnChanged()
      End Set
    End Property

    <Description("Y-component of vector")> _
    <Category("Components")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property Y() As Double
      Get
        Return Math.Round(m_vector.Y, 12)
      End Get
      Set(ByVal d_y As Double)
        m_vector.Y = d_y
        OnChanged()
      End Set
    End Property

    <Description("Z-component of vector")> _
    <Category("Components")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property Z() As Double
      Get
        Return Math.Round(m_vector.Z, 12)
      End Get
      Set(ByVal d_z As Double)
        m_vector.Z = d_z
        OnChanged()
      End Set
    End Property

    <Description("Magnitude (length) of vector")> _
    <Category("Properties")> _
    Public ReadOnly Property Length() As String
      Get
        If Not m_vector.IsValid Then
          Return "Invalid vector"
        End If
        ' The rounded length is followed by the document's unit symbol, so a vector (3, 4, 0)
        ' shows 5 plus that symbol.
        Return String.Format("{0}{1}", Math.Round(m_vector.Length, 12), GH_Format.RhinoUnitSymbol())
      End Get
    End Property

    <Description("True if a vector is dangerously short")> _
    <Category("Properties")> _
    Public ReadOnly Property Tiny() As String
      Get
        If Not m_vector.IsValid Then
          Return "Invalid vector"
        End If
        ' A valid vector is reported as tiny when its length is below Rhino's zero tolerance,
        ' which includes the zero vector.
        If m_vector.Length < Rhino.RhinoMath.ZeroTolerance Then
          Return "Yes"
        End If
        Return "No"
      End Get
    End Property

#End Region

#Region "methods"

    Public Function InternalVector() As Vector3d
      Return m_vector
    End Function

#End Region

  End Class
  Public Class GH_Vector3d_Wrapper_TypeConverter
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Refusing conversions keeps the row from being edited as text; ConvertTo returns the fixed
    ''' label whatever the value.
    ''' </summary>
    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
      Return False
    End Function
    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
      Return False
    End Function
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
      Return "3D Vector"
    End Function

  End Class
End Namespace
