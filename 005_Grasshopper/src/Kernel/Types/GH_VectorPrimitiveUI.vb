' Lets a property grid edit a vector's X, Y, Z and length as strings in invariant culture. Each
' setter copies Source's vector, parses the text and, only on success, changes that one part,
' records the accepted text, stores a new GH_Vector in CurrentGoo and expires the solution. Text
' that does not parse is dropped silently. A bad length is reported through a runtime error and
' also leaves the value unchanged.
Imports System.ComponentModel
Imports Grasshopper.GUI

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Vector
    Inherits GH_Goo(Of Vector3d)
    Implements IGH_QuickCast
#Region "UI Bindings"

    Public Class GH_VectorProxy
      Inherits GH_GooProxy(Of GH_Vector)

      ''' <summary>
      ''' Holds the invariant-culture text of the last accepted X. Its Y, Z and length counterparts
      ''' below work the same way, and all four start as zero in Construct.
      ''' </summary>
      Private m_lastValidX As String
      Private m_lastValidY As String
      Private m_lastValidZ As String
      Private m_lastValidL As String

      Public Overrides Sub Construct()
        MyBase.Construct()

        ' Invariant culture keeps the decimal separator a point whatever the system locale is, and
        ' the getters and setters use the same culture.
        Dim pref As IFormatProvider = GH_ComponentParamServer.InvariantCulture()
        m_lastValidX = 0.0.ToString(pref)
        m_lastValidY = 0.0.ToString(pref)
        m_lastValidZ = 0.0.ToString(pref)
        m_lastValidL = 0.0.ToString(pref)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function
      ''' <summary>
      ''' Shows the length of the current Source.
      ''' </summary>
      Public Overrides Function ToString() As String
        Return Length
      End Function


      <Category("Geometry")> _
      <Description("X-component")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property X() As String
        Get
          Return Source.X.ToString(GH_ComponentParamServer.InvariantCulture)
        End Get
        Set(ByVal value As String)
          ' Vector3d is a structure, so this is a copy, and Source is changed only through the new
          ' goo assigned below.
          Dim newVector As Vector3d = Source.Value
          Dim val As Double = 0.0

          ' NumberStyles.Any also accepts thousands separators, currency symbols and exponents, so
          ' "1e3" sets X to 1000.
          If Double.TryParse(value, Globalization.NumberStyles.Any, GH_ComponentParamServer.InvariantCulture, val) Then
            newVector.X = val
            m_lastValidX = (val).ToString(GH_ComponentParamServer.InvariantCulture)
            CurrentGoo = New GH_Vector(newVector)
            ExpireSolution()
          End If
        End Set
      End Property

      <Category("Geometry")> _
      <Description("Y-component")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Y() As String
        Get
          Return Source.Y.ToString(GH_ComponentParamServer.InvariantCulture)
        End Get
        Set(ByVal value As String)
          Dim newVector As Vector3d = Source.Value
          Dim val As Double = 0.0

          If Double.TryParse(value, Globalization.NumberStyles.Any, GH_ComponentParamServer.InvariantCulture, val) Then
            newVector.Y = val
            m_lastValidY = (val).ToString(GH_ComponentParamServer.InvariantCulture)
            CurrentGoo = New GH_Vector(newVector)
            ExpireSolution()
          End If
        End Set
      End Property

      <Category("Geometry")> _
      <Description("Z-component")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Z() As String
        Get
          Return Source.Z.ToString(GH_ComponentParamServer.InvariantCulture)
        End Get
        Set(ByVal value As String)
          Dim newVector As Vector3d = Source.Value
          Dim val As Double = 0.0

          If Double.TryParse(value, Globalization.NumberStyles.Any, GH_ComponentParamServer.InvariantCulture, val) Then
            newVector.Z = val
            m_lastValidZ = (val).ToString(GH_ComponentParamServer.InvariantCulture)
            CurrentGoo = New GH_Vector(newVector)
            ExpireSolution()
          End If
        End Set
      End Property

      <Category("Properties")> _
      <Description("Length of vector")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Length() As String
        Get
          Return Source.Length.ToString(GH_ComponentParamServer.InvariantCulture)
        End Get
        Set(ByVal value As String)
          Dim newVector As Vector3d = Source.Value
          Dim val As Double = 0.0

          If Double.TryParse(value, Globalization.NumberStyles.Any, GH_ComponentParamServer.InvariantCulture, val) Then
            ' A length at or below RhinoMath.SqrtEpsilon is rejected with a runtime error, and the
            ' vector stays as it was.
            If val <= RhinoMath.SqrtEpsilon Then
              AddRuntimeError("Length must be larger than " & RhinoMath.SqrtEpsilon)
              Exit Property
            End If
            ' Unitize fails for a zero vector, which has no direction to scale along, so the
            ' setter stops here.
            If Not newVector.Unitize() Then
              AddRuntimeError("Cannot set the length of a zero vector")
              Exit Property
            End If
            ' The unit vector is scaled to the requested length. For example, (3, 4, 0) with
            ' length 10 unitizes to (0.6, 0.8, 0) and becomes (6, 8, 0).
            newVector = val * newVector
            m_lastValidL = val.ToString(GH_ComponentParamServer.InvariantCulture)
            CurrentGoo = New GH_Vector(newVector)
            ExpireSolution()
          End If
        End Set
      End Property

    End Class

#End Region
  End Class
End Namespace
