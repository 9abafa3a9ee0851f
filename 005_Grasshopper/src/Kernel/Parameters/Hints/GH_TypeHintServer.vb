Imports System.Reflection

Namespace Grasshopper.Kernel.Parameters.Hints
  ''' <summary>
  ''' Knows every type hint: those of this assembly and of the loaded libraries, found by
  ''' reflection the first time they are asked for.
  ''' </summary>
  Public NotInheritable Class GH_TypeHintServer
    Private Sub New()
    End Sub

    Private Shared m_hints As List(Of IGH_TypeHint)

    ''' <summary>
    ''' Gets all hints with a parameterless constructor, in the order their assemblies load.
    ''' </summary>
    Public Shared ReadOnly Property TypeHints As List(Of IGH_TypeHint)
      Get
        If m_hints Is Nothing Then
          m_hints = New List(Of IGH_TypeHint)
          For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If asm.IsDynamic Then Continue For
            Dim types As Type()
            Try
              types = asm.GetExportedTypes()
            Catch ex As Exception
              Continue For
            End Try
            For Each t As Type In types
              If t.IsAbstract OrElse t.IsInterface OrElse Not GetType(IGH_TypeHint).IsAssignableFrom(t) Then Continue For
              If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
              m_hints.Add(DirectCast(Activator.CreateInstance(t), IGH_TypeHint))
            Next
          Next
        End If
        Return m_hints
      End Get
    End Property

    ''' <summary>
    ''' The hint with the type name (case ignored), or Nothing.
    ''' </summary>
    Public Shared Function FindHintByName(ByVal name As String) As IGH_TypeHint
      If String.IsNullOrEmpty(name) Then Return Nothing
      Return TypeHints.Find(Function(h) String.Equals(h.TypeName, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The hint with the id, or Nothing.
    ''' </summary>
    Public Shared Function FindHintByID(ByVal id As Guid) As IGH_TypeHint
      Return TypeHints.Find(Function(h) h.HintID = id)
    End Function
  End Class

  ''' <summary>
  ''' Marks a separator between groups of hints in the type hint menu; it casts nothing.
  ''' </summary>
  Public Class GH_HintSeparator
    Implements IGH_TypeHint

    Public ReadOnly Property TypeName As String Implements IGH_TypeHint.TypeName
      Get
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property HintID As Guid Implements IGH_TypeHint.HintID
      Get
        Return Guid.Empty
      End Get
    End Property
    Public Function Cast(ByVal data As Object, ByRef target As Object) As Boolean Implements IGH_TypeHint.Cast
      Return False
    End Function
  End Class
End Namespace
