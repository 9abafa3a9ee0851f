' Reflection helpers that build readable text summaries of an object's type and list the
' namespaces an assembly exports. The _CS overloads forward to the _VB ones, so both give the same
' VB-style text. With one argument, ReflectType lists distinct method names. With a method name,
' it lists the full signature of each matching overload. Both namespace functions return distinct
' names in the order the exported types first yield them.
Option Strict On

Imports Rhino
Imports Rhino.Geometry
Imports System.Text

Namespace Grasshopper.Kernel
  Public Module GH_ScriptComponentUtilities
    Public Function ReflectType_CS(ByVal obj As Object) As String
      Return ReflectType_VB(obj)
    End Function
    Public Function ReflectType_CS(ByVal obj As Object, ByVal method_name As String) As String
      Return ReflectType_VB(obj, method_name)
    End Function

    ''' <summary>
    ''' For an object of type Foo with methods Bar and Baz, this returns "Foo{", then "  methods:
    ''' 'Bar', ", then "  'Baz'" and finally "}", each on its own line.
    ''' </summary>
    Public Function ReflectType_VB(ByVal obj As Object) As String
      If obj Is Nothing Then Return "null-object"

      Dim sb As New System.Text.StringBuilder
      sb.Append(obj.GetType.Name & "{" & Environment.NewLine)

      ' Enumerate methods
      Dim methods() As System.Reflection.MethodInfo = obj.GetType.GetMethods()
      If methods Is Nothing Then
        sb.Append("  this type exports no methods…")
      Else
        sb.Append("  methods: ")

        Dim method_list As New List(Of String)(methods.Length)
        For Each method As System.Reflection.MethodInfo In methods
          If method.IsPrivate Then Continue For

          Dim tpl As String = String.Format("  '{0}'", method.Name)
          ' Overloads share a name, so two Add overloads produce a single 'Add' entry.
          If Not method_list.Contains(tpl) Then
            method_list.Add(tpl)
          End If
        Next

        sb.Append(String.Join(", " & Environment.NewLine, method_list.ToArray))
      End If

      sb.Append(Environment.NewLine & "}")
      Return sb.ToString
    End Function
    Public Function ReflectType_VB(ByVal obj As Object, ByVal method_name As String) As String
      If obj Is Nothing Then Return "null-object"
      ' A null or empty name gives an empty string rather than a header with braces.
      If String.IsNullOrEmpty(method_name) Then Return String.Empty

      Const comp As StringComparison = StringComparison.OrdinalIgnoreCase

      Dim sb As New StringBuilder
      sb.AppendFormat("{0}.{1} {{", obj.GetType.Name, method_name)
      sb.Append(Environment.NewLine)

      ' Enumerate methods
      Dim meths() As System.Reflection.MethodInfo = obj.GetType.GetMethods
      If meths Is Nothing Then
        sb.Append("  this type exports no methods…")
      Else
        Dim sig_list As New List(Of String)(meths.Length)
        For Each m As System.Reflection.MethodInfo In meths
          If m.IsPrivate Then Continue For
          ' The match ignores case, so "tostring" selects ToString, while the header shows the
          ' name as it was passed in.
          If m.Name.Equals(method_name, comp) = False Then Continue For

          Dim s As String = String.Format("  {0}(", m.Name)
          Dim p() As System.Reflection.ParameterInfo = m.GetParameters
          If p IsNot Nothing Then
            Dim x As New List(Of String)
            For Each pp As System.Reflection.ParameterInfo In p
              Dim k As String = If(pp.IsOptional, "Optional ", String.Empty)
              ' Only parameters flagged IsOut are printed as ByRef; every other parameter is
              ' printed as ByVal.
              Dim y As String = If(pp.IsOut, "ByRef ", "ByVal ")
              ' Type names are the runtime names, so an optional Integer named count prints as
              ' "Optional ByVal count As Int32".
              x.Add(String.Format("{0}{1}{2} As {3}", k, y, pp.Name, pp.ParameterType.Name))
            Next

            s &= String.Join(", ", x.ToArray)
          End If
          s &= String.Format(") As {0}", m.ReturnType.Name)

          sig_list.Add(s)
        Next

        ' When no overload matches, the list is empty and only the header line and the closing
        ' brace remain.
        sb.Append(String.Join(", " & Environment.NewLine, sig_list.ToArray))
      End If

      sb.Append(Environment.NewLine & "}")
      Return sb.ToString
    End Function

    ''' <summary>
    ''' Each visible exported type with a non-empty namespace contributes that namespace once. Types
    ''' in the global namespace are skipped.
    ''' </summary>
    Public Function FindAllNameSpaces(ByVal asm As Reflection.Assembly) As List(Of String)
      If asm Is Nothing Then Throw New ArgumentNullException("asm")

      Dim tt() As Type = asm.GetExportedTypes
      Dim vv As New List(Of String)
      If tt Is Nothing Then Return vv

      For Each t As Type In tt
        If t.IsVisible = False Then Continue For
        ' This check admits classes (delegates included), interfaces, enums and structs.
        If t.IsEnum OrElse t.IsClass OrElse t.IsInterface OrElse t.IsValueType Then
          Dim ns As String = t.Namespace
          If ns Is Nothing OrElse ns.Length = 0 Then Continue For
          If vv.Contains(ns) Then Continue For

          vv.Add(ns)
        End If
      Next

      Return vv
    End Function
    Public Function FindTopLevelNameSpaces(ByVal asm As Reflection.Assembly) As List(Of String)
      If asm Is Nothing Then Throw New ArgumentNullException("asm")

      Dim tt() As Type = asm.GetExportedTypes
      Dim vv As New List(Of String)
      If tt Is Nothing Then Return vv

      For Each t As Type In tt
        If t.IsVisible = False Then Continue For
        If t.IsEnum OrElse t.IsClass OrElse t.IsInterface OrElse t.IsValueType Then
          Dim ns As String = t.Namespace
          If ns Is Nothing OrElse ns.Length = 0 Then Continue For
          ' Only the first segment is kept, so "Rhino.Geometry.Collections" becomes "Rhino"; a
          ' namespace without a dot is kept whole.
          If ns.Contains(".") Then
            ns = ns.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)(0)
          End If
          If vv.Contains(ns) Then Continue For
          vv.Add(ns)
        End If
      Next

      Return vv
    End Function
  End Module
End Namespace
