' Wraps an arbitrary object as a script parameter value. Value reads and writes it raw, CastFrom
' accepts anything, and ConvertData passes it through a type hint. Duplicate and DuplicateValue
' copy with different strategies: both forward IEH_Goo values to their own Duplicate. Beyond that,
' DuplicateValue copies OpenNURBS points, vectors, curves and surfaces explicitly and tries
' reflection only when a suitable public one-argument constructor exists. When no copy can be
' made, the same reference is handed back.
Imports System.Reflection
Imports RMA
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Types

  Public Class EH_ScriptVariable
    Inherits EH_Goo

    ''' <summary>
    ''' vbNullString marks "no value"; Duplicate, DuplicateValue and ToString test for it first.
    ''' </summary>
    Protected m_value As Object = vbNullString
    Public Sub New()
    End Sub
    Public Sub New(ByVal data As Object)
      m_value = data
    End Sub

    Public Overrides Function Duplicate() As IEH_Goo
      Dim ci As Type = Nothing
      Dim rc As New EH_ScriptVariable
      If m_value Is vbNullString Then Return rc
      If TypeOf (m_value) Is IEH_Goo Then
        rc.m_value = CType(m_value, IEH_Goo).Duplicate
        Return rc
      End If

      ci = m_value.GetType
      Try
        ' CreateInstance looks for a constructor taking m_value as its sole argument; if none fits
        ' it throws, the exception is swallowed, and the code falls back to sharing.
        Dim dt As Object = Activator.CreateInstance(ci, m_value)
        If dt IsNot Nothing Then
          rc.m_value = dt
          Return rc
        End If
      Catch dd As Exception
      End Try
      ' Fallback shares the original object, so changes to a mutable value show through both
      ' variables.
      rc.m_value = m_value
      Return rc
    End Function

    Public Property Value() As Object
      Get
        Return m_value
      End Get
      Set(ByVal v As Object)
        m_value = v
      End Set
    End Property
    Public ReadOnly Property DuplicateValue() As Object
      Get
        If m_value Is vbNullString Then Return vbNullString
        If TypeOf (m_value) Is IEH_Goo Then Return CType(m_value, IEH_Goo).Duplicate
        ' Points and vectors are rebuilt through their constructors; curves and surfaces use their
        ' own duplicate methods.
        If TypeOf (m_value) Is OpenNURBS.IOn3dPoint Then Return New OpenNURBS.On3dPoint(CType(m_value, OpenNURBS.IOn3dPoint))
        If TypeOf (m_value) Is OpenNURBS.IOn3dVector Then Return New OpenNURBS.On3dVector(CType(m_value, OpenNURBS.IOn3dVector))
        If TypeOf (m_value) Is OpenNURBS.IOnCurve Then Return CType(m_value, OpenNURBS.IOnCurve).DuplicateCurve
        If TypeOf (m_value) Is OpenNURBS.IOnSurface Then Return CType(m_value, OpenNURBS.IOnSurface).DuplicateSurface
        Dim ci As Type = m_value.GetType
        If ci.IsAbstract Then Return m_value
        Dim ctors() As ConstructorInfo = ci.GetConstructors()
        If ctors Is Nothing OrElse ctors.Length = 0 Then Return m_value
        For c As Integer = 0 To ctors.Length - 1
          If Not ctors(c).IsPublic Then Continue For
          Dim ppi() As ParameterInfo = ctors(c).GetParameters()
          If ppi Is Nothing OrElse ppi.Length <> 1 Then Continue For
          Dim pty As Type = ppi(0).ParameterType
          ' The constructor's parameter must accept the value's own type, e.g. New(Object) or
          ' New(SameType); this only gates the call, and CreateInstance still picks the overload
          ' itself.
          If Not pty.IsAssignableFrom(ci) Then Continue For
          Try
            Dim dt As Object = Activator.CreateInstance(ci, m_value)
            If dt IsNot Nothing Then Return dt
          Catch
          End Try
        Next
        Return m_value
      End Get
    End Property
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Stores any source, including Nothing, and always reports success.
      m_value = source
      Return True
    End Function

    Public Function ConvertData() As Boolean
      ' Uses the default hint.
      Return ConvertData(New Kernel.Parameters.Hints.EH_DefaultHint)
    End Function
    Public Function ConvertData(ByVal hint As Parameters.IEH_TypeHint) As Boolean
      ' m_value is passed as both source and target argument, and the hint's Boolean result is
      ' returned.
      Return hint.Cast(m_value, m_value)
    End Function

    Public Overrides Function ToString() As String
      If m_value Is vbNullString Then Return "Empty variable"
      ' Reports the runtime type name, e.g. "Double" for a boxed Double.
      Return m_value.GetType.Name
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a script function parameter"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Variable"
      End Get
    End Property


  End Class

End Namespace
