' Provides shared comparers that sort and match Rhino render contents by name, by child slot or by
' their settings. NameNoSuffix ignores a trailing counter such as "(1)" on child contents, and
' ChildSlotName orders children by slot. NoIdentity compares type, fields and the whole child
' tree, and Default adds name, notes and tags on top of it. The tree comparison uses ChildSlotName
' to line up children and RenderFieldComparer.Value to match field values.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Render.Fields

Namespace Grasshopper.Rhinoceros.Render
  Friend MustInherit Class RenderContentComparer
    Implements IComparer(Of RenderContent), IEqualityComparer(Of RenderContent)

    Public MustOverride Function Compare(x As RenderContent, y As RenderContent) As Integer Implements IComparer(Of RenderContent).Compare
    Public MustOverride Overloads Function Equals(x As RenderContent, y As RenderContent) As Boolean Implements IEqualityComparer(Of RenderContent).Equals
    Public MustOverride Overloads Function GetHashCode(obj As RenderContent) As Integer Implements IEqualityComparer(Of RenderContent).GetHashCode

    Protected Sub New()
    End Sub

    Private NotInheritable Class NameNoSuffixComparer
      Inherits RenderContentComparer

      ''' <summary>
      ''' Only contents with a parent lose a suffix; a top-level name comes back unchanged. Null
      ''' content gives Nothing and a null name gives an empty string.
      ''' </summary>
      Friend Shared Function NoNameSuffix(content As RenderContent) As String
        If content Is Nothing Then Return Nothing
        Dim s = content.Name
        If s Is Nothing Then Return String.Empty
        If content.Parent IsNot Nothing Then

          ' Test for some of the automatically generated names to avoid that a comparison "matcap" is no longer
          ' an equality to "matcap(1)".
          For i = s.Length - 1 To 0 Step -1
            ' Scans backwards: the last character must be ")", the ones before it digits, and the
            ' first non-digit "(". Example: "matcap (12)" reaches "(" at index 7 and returns
            ' "matcap", "matcap()" also returns "matcap", and "matcap 2" is kept because it does
            ' not end in ")".
            If i = s.Length - 1 AndAlso s(i) <> ")"c Then Exit For
            If i <> s.Length - 1 AndAlso Not Char.IsDigit(s(i)) Then
              If s(i) <> "("c Then Exit For
              Return s.Substring(0, i).TrimEnd
            End If
          Next

        End If
        Return s
      End Function

      Public Overrides Function Compare(x As RenderContent, y As RenderContent) As Integer
        Return StringComparer.OrdinalIgnoreCase.Compare(NoNameSuffix(x), NoNameSuffix(y))
      End Function

      Public Overrides Function Equals(x As RenderContent, y As RenderContent) As Boolean
        Return StringComparer.OrdinalIgnoreCase.Equals(NoNameSuffix(x), NoNameSuffix(y))
      End Function

      Public Overrides Function GetHashCode(obj As RenderContent) As Integer
        If obj Is Nothing Then Return 0
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(NoNameSuffix(obj))
      End Function

    End Class

    Private NotInheritable Class ChildSlotNameComparer
      Inherits RenderContentComparer

      Public Overrides Function Compare(x As RenderContent, y As RenderContent) As Integer
        Return StringComparer.OrdinalIgnoreCase.Compare(x?.ChildSlotName, y?.ChildSlotName)
      End Function

      Public Overrides Function Equals(x As RenderContent, y As RenderContent) As Boolean
        Return StringComparer.OrdinalIgnoreCase.Equals(x?.ChildSlotName, y?.ChildSlotName)
      End Function

      Public Overrides Function GetHashCode(obj As RenderContent) As Integer
        If obj Is Nothing Then Return 0
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.ChildSlotName)
      End Function

    End Class

    ''' <summary>
    ''' Names starting with ".gh-" or "pbr-show-ui", in any case, are skipped by NoIdentity's
    ''' equality, so these fields never make two contents differ.
    ''' </summary>
    Friend Shared Function IsRenderField(renderField As Field) As Boolean
      Dim fieldName = renderField.Name
      If fieldName.StartsWith(".gh-", StringComparison.OrdinalIgnoreCase) Then Return False
      If fieldName.StartsWith("pbr-show-ui", StringComparison.OrdinalIgnoreCase) Then Return False

      Return True
    End Function

    Private Class NoIdentityComparer
      Inherits RenderContentComparer

      ''' <summary>
      ''' Ranks contents for sorting: null 0, material 1, texture 2, environment 3. Any other
      ''' content type gets Integer.MinValue and so sorts before null.
      ''' </summary>
      Private Shared Function ContentType(content As RenderContent) As Integer
        If content Is Nothing Then
          Return 0
        Else
          If TypeOf content Is RenderMaterial Then Return 1
          If TypeOf content Is RenderTexture Then Return 2
          If TypeOf content Is RenderEnvironment Then Return 3
        End If

        Return Integer.MinValue
      End Function

      Public Overrides Function Compare(x As RenderContent, y As RenderContent) As Integer
        Dim c = ContentType(x).CompareTo(ContentType(y))
        ' A nonzero result converts to True, so only a tie on type falls through to the
        ' suffix-free name.
        If c Then Return c
        Return NameNoSuffix.Compare(x, y)
      End Function

      Public Overrides Function Equals(x As RenderContent, y As RenderContent) As Boolean
        If ReferenceEquals(x, y) Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        If x.TypeId <> y.TypeId Then Return False

        Dim fieldsX = x.Fields
        Dim fieldsY = y.Fields

        ' Only the fields of x are enumerated. Each is looked up by name in y, and a field missing
        ' from y yields Nothing, which the value comparer treats as unequal.
        For Each fieldX In x.Fields
          If Not IsRenderField(fieldX) Then Continue For
          Dim fieldY = fieldsY.GetField(fieldX.Name)

          If Not RenderFieldComparer.Value.Equals(fieldX, fieldY) Then
            Return False
          End If
        Next

        Dim childsX = GetChilds(x).ToArray()
        Dim childsY = GetChilds(y).ToArray()

        ' Both child lists are sorted by slot name so they can be paired by position; differing
        ' counts end the test early.
        If childsX.Length <> childsY.Length Then Return False

        Array.Sort(childsX, ChildSlotName)
        Array.Sort(childsY, ChildSlotName)

        Return childsX.Zip(childsY, Function(L, R) (L, R)).
          All(Function(child)
                ' For each pair, the slot names, ChildSlotOn values and slot amounts must match
                ' before the children are compared recursively through Equals. Equals is
                ' overridable, so DefaultComparer also applies its name, notes and tags checks to
                ' every child.
                If Not ChildSlotName.Equals(child.Item1, child.Item2) Then Return False

                Dim slotX = x.ChildSlotOn(child.Item1.ChildSlotName)
                Dim slotY = y.ChildSlotOn(child.Item2.ChildSlotName)
                If Not Object.Equals(slotX, slotY) Then Return False

                Dim amountX = ModelRenderContent.ChildSlotAmount(x, child.Item1.ChildSlotName)
                Dim amountY = ModelRenderContent.ChildSlotAmount(y, child.Item2.ChildSlotName)
                If amountX <> amountY Then Return False

                Return Equals(child.Item1, child.Item2)
              End Function)
      End Function

      Public Overrides Function GetHashCode(obj As RenderContent) As Integer
        ' Only the type rank and TypeId feed the hash, so field values and children never affect
        ' it.
        Return ContentType(obj).GetHashCode Xor If(obj Is Nothing, 0, obj.TypeId.GetHashCode)
      End Function

    End Class

    Private NotInheritable Class DefaultComparer
      Inherits NoIdentityComparer

      Public Overrides Function Compare(x As RenderContent, y As RenderContent) As Integer
        Dim c = MyBase.Compare(x, y)
        If c Then Return c
        Return NameNoSuffix.Compare(x, y)
      End Function

      Public Overrides Function Equals(x As RenderContent, y As RenderContent) As Boolean
        ' Name, notes and tags are compared without case. The name ignores a trailing counter, so
        ' a child named "Wood (2)" equals "wood".
        If Not MyBase.Equals(x, y) Then Return False
        If Not NameNoSuffix.Equals(x, y) Then Return False
        If Not StringComparer.OrdinalIgnoreCase.Equals(x.Notes, y.Notes) Then Return False
        If Not StringComparer.OrdinalIgnoreCase.Equals(x.Tags, y.Tags) Then Return False
        Return True
      End Function

      Public Overrides Function GetHashCode(obj As RenderContent) As Integer

        ' Adds the suffix-free name hash, which agrees with the name check in Equals.
        Return MyBase.GetHashCode(obj) Xor NameNoSuffix.GetHashCode(obj)
      End Function
    End Class

    ''' <summary>
    ''' Walks the children lazily from FirstChild along NextSibling until Nothing; content itself
    ''' must not be Nothing.
    ''' </summary>
    Friend Shared Iterator Function GetChilds(content As RenderContent) As IEnumerable(Of RenderContent)

      Dim child = content.FirstChild
      If child Is Nothing Then Return
      Yield child
      Do
        Dim sibling = child.NextSibling
        If sibling Is Nothing Then Return
        Yield sibling
        child = sibling
      Loop
    End Function

    ''' <summary>
    ''' Single shared instances; NameNoSuffix and ChildSlotName are also used inside the other
    ''' comparers.
    ''' </summary>
    Public Shared ReadOnly NameNoSuffix As RenderContentComparer = New NameNoSuffixComparer
    Public Shared ReadOnly ChildSlotName As RenderContentComparer = New ChildSlotNameComparer
    Public Shared ReadOnly NoIdentity As RenderContentComparer = New NoIdentityComparer
    Public Shared ReadOnly [Default] As RenderContentComparer = New DefaultComparer

  End Class
End Namespace
