' Wraps any object, including Nothing, as goo so it can be passed to script functions as a
' parameter. Duplicate and DuplicateValue both try to copy the wrapped value. Goo is copied
' through its own Duplicate. Other values are copied through a one-argument constructor called by
' reflection, and when no copy can be made, the same reference is shared. ConvertData runs the
' value through a type hint.
Imports System
Imports System.Drawing

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints
Imports RMA.OpenNURBS
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Types
  Public Class GH_ScriptVariable : Inherits GH_Goo
    Protected m_value As Object = Nothing
    Public Sub New()
    End Sub
    Public Sub New(ByVal data As Object)
      m_value = data
    End Sub
    ''' <summary>
    ''' Tries three things in order: goo duplication, then a constructor taking the value itself,
    ''' then sharing the original reference. Any exception from the constructor attempt is
    ''' swallowed, so the method falls through to sharing.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Dim dupe As New GH_ScriptVariable
      If m_value Is Nothing Then
        Return dupe
      End If
      If TypeOf m_value Is IGH_Goo Then
        dupe.m_value = DirectCast(m_value, IGH_Goo).Duplicate
        Return dupe
      End If
      Dim t As Type = m_value.GetType

      Try : Dim rc As Object = Activator.CreateInstance(t, New Object() {m_value})
        If rc IsNot Nothing Then
          dupe.m_value = rc
          Return dupe
        End If
      Catch ex As Exception
      End Try

      dupe.m_value = m_value
      Return dupe
    End Function
    Public Property Value() As Object
      Get
        Return m_value
      End Get
      Set(ByVal value As Object)
        m_value = value
      End Set
    End Property
    ''' <summary>
    ''' Tries known OpenNURBS types first: points, vectors, curves and surfaces. Then it searches
    ''' public constructors for a copy-style overload. If nothing works, it returns the original
    ''' object, so the result may not be a separate copy.
    ''' </summary>
    Public ReadOnly Property DuplicateValue() As Object
      Get
        If m_value Is Nothing Then Return Nothing
        If TypeOf m_value Is IGH_Goo Then
          Return DirectCast(m_value, IGH_Goo).Duplicate
        End If
        If TypeOf m_value Is IOn3dPoint Then
          Return New On3dPoint(DirectCast(m_value, IOn3dPoint))
        End If
        If TypeOf m_value Is IOn3dVector Then
          Return New On3dVector(DirectCast(m_value, IOn3dVector))
        End If
        If TypeOf m_value Is IOnCurve Then
          Return DirectCast(m_value, IOnCurve).DuplicateCurve()
        End If
        If TypeOf m_value Is IOnSurface Then
          Return DirectCast(m_value, IOnSurface).DuplicateSurface()
        End If

        Dim t As Type = m_value.GetType
        ' Abstract types, and types with no public constructors, go straight to returning the
        ' original reference.
        If t.IsAbstract Then GoTo HardHat
        Dim ctrs() As Reflection.ConstructorInfo = t.GetConstructors
        If ctrs Is Nothing Then GoTo HardHat
        If ctrs.Length = 0 Then GoTo HardHat

        For c As Integer = 0 To ctrs.Length - 1
          If Not ctrs(c).IsPublic Then Continue For
          Dim prms() As Reflection.ParameterInfo = ctrs(c).GetParameters
          If prms Is Nothing Then Continue For
          If prms.Length <> 1 Then Continue For
          Dim pt As Type = prms(0).ParameterType
          ' Only a single parameter that can accept the value's own type counts as a copy
          ' constructor. New(other As Same) qualifies; New(count As Integer) does not.
          If Not pt.IsAssignableFrom(t) Then Continue For

          Try : Dim rc As Object = Activator.CreateInstance(t, New Object() {m_value})
            If rc IsNot Nothing Then
              Return rc
            End If
          Catch ex As Exception
          End Try
        Next

HardHat:
        Return m_value
      End Get
    End Property
    ''' <summary>
    ''' Accepts any source, Nothing included, and always reports success.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      m_value = source
      Return True
    End Function
    Public Function ConvertData() As Boolean
      Return ConvertData(New GH_DefaultHint)
    End Function
    ''' <summary>
    ''' m_value is passed as both source and target, so the hint's converted result is meant to land
    ''' in the same field. The return value is the hint's success flag.
    ''' </summary>
    Public Function ConvertData(ByVal hint As IGH_TypeHint) As Boolean
      Return hint.Cast(m_value, m_value)
    End Function
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then
        Return "Empty variable"
      End If
      ' Reports only the type name of the wrapped value, such as "On3dPoint", never the value
      ' itself.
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
#Region "I/O"
#End Region
  End Class
End Namespace
