' Parses path masks such as "{A;B}(i)" into per-element path expressions and an optional item
' expression, then uses a source and target pair to move data between trees. Each source branch
' whose depth matches the source mask binds its path numbers, and optionally each item's position,
' to the source names as expression variables. The target mask's expressions are then evaluated
' into a new path and, optionally, an insertion index. GH_Lexer holds the parsed mask and its
' replace methods drive EvaluatePath, while GH_LexerCombo only pairs a source lexer with a target
' lexer.
Option Strict On

Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Represents a case independant container class for branch addressing.
  ''' </summary>
  Partial Public Class GH_Lexer

    ''' <summary>
    ''' Expression text for each path element, in order; never Nothing because both constructors
    ''' create it, and it stays empty when no mask is given or parsing fails.
    ''' </summary>
    Private ReadOnly _path As List(Of String)
    ''' <summary>
    ''' Expression text of the item part, or Nothing when the mask has none; being ReadOnly, it is
    ''' filled only through ParseMask's ByRef argument during construction.
    ''' </summary>
    Private ReadOnly _item As String
    ''' <summary>
    ''' The mask exactly as passed, before whitespace stripping; Nothing after the parameterless
    ''' constructor.
    ''' </summary>
    Private _Mask As String

#Region "Construction"
    ''' <summary>
    ''' Initializes a new lexer.
    ''' </summary>
    Public Sub New()
      _path = New List(Of String)
      Return
    End Sub

    ''' <summary>
    ''' Initializes a new lexer.
    ''' </summary>
    ''' <param name="mask"></param>
    Public Sub New(mask As String)

      _path = New List(Of String)

      _Mask = mask

      ' The parse result is not checked, so a malformed mask yields a lexer with an empty path and
      ' no item, which the replace methods treat as nothing to do.
      ParseMask(mask, _path, _item)

      Return
    End Sub

    ''' <summary>
    ''' Returns False and leaves path and item untouched when the mask is Nothing, shorter than two
    ''' characters after cleanup, empty inside its delimiters, or has an item part that does not
    ''' split into exactly two pieces. For "{ A ; B } [ i ]" the trace is "{A;B}[i]", then
    ''' "{A;B}(i)", then "A;B}(i", then "A;B|i", giving path A and B and item i.
    ''' </summary>
    Private Shared Function ParseMask(mask As String, ByRef path As List(Of String), ByRef item As String) As Boolean

      If (mask Is Nothing) Then Return False
      mask = mask.Trim
      ' All whitespace is removed anywhere in the mask, not just at the ends, so expressions
      ' cannot depend on spaces.
      mask = mask.Replace(" ", String.Empty)
      mask = mask.Replace(vbTab, String.Empty)
      mask = mask.Replace(vbCr, String.Empty)
      mask = mask.Replace(vbLf, String.Empty)
      ' Square brackets are accepted as item delimiters by folding them into parentheses.
      mask = mask.Replace("[", "(")
      mask = mask.Replace("]", ")")
      If (mask.Length < 2) Then Return False

      ' Drops the first and last characters without checking which characters they are.
      mask = mask.Substring(1, mask.Length - 2)
      If (mask.Length = 0) Then Return False

      ' The "}(" pair is the only boundary between path and item, so a mask without it is read as
      ' path only.
      mask = mask.Replace("}(", "|")

      Dim thePath As String()
      Dim theItem As String()
      If (mask.Contains("|")) Then
        ' Because empty entries are removed, a mask such as "{A}()" yields one piece and fails the
        ' count check.
        theItem = mask.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        If (theItem Is Nothing) Then Return False
        If (theItem.Length <> 2) Then Return False

        item = theItem(1)
        ' Split keeps empty entries here, so "{A;;B}" produces three path elements, the middle one
        ' empty.
        thePath = theItem(0).Split(";"c)
      Else
        thePath = mask.Split(";"c)
      End If

      If (thePath Is Nothing) Then Return False
      If (thePath.Length = 0) Then Return False
      path.AddRange(thePath)

      Return True
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the actual mask used to initialize this lexer.
    ''' </summary>
    Public ReadOnly Property Mask As String
      Get
        Return _Mask
      End Get
    End Property

    ''' <summary>
    ''' Gets the item structure of this lexer.
    ''' This method returns Nothing if the Lexer was not initialized with an item.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Item As String
      Get
        Return _item
      End Get
    End Property

    ''' <summary>
    ''' Gets the path structure of this lexer.
    ''' The returned list may be empty, but will never be null.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Path As List(Of String)
      Get
        Return _path
      End Get
    End Property

    ''' <summary>
    ''' Test if this lexer contains an item.
    ''' </summary>
    ''' <returns>True if this lexer contains an item part, False otherwise.</returns>
    Public ReadOnly Property IsItem As Boolean
      Get
        ' An empty item string counts the same as no item.
        If (_item Is Nothing) Then Return False
        If (_item.Length = 0) Then Return False

        Return True
      End Get
    End Property

    ''' <summary>
    ''' Tests if this lexer contains a path part.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsPath As Boolean
      Get
        If (_path.Count = 0) Then Return False
        Return True
      End Get
    End Property

#End Region

#Region "Utility"

    ''' <summary>
    ''' Writes index only when this lexer has an item part, so callers preset index and can detect
    ''' that it was left unchanged. Each expression result is converted to an integer: booleans
    ''' become 1 or 0, strings go through GH_Convert.ToInt32_Secondary, and doubles go through
    ''' Convert.ToInt32, which rounds halves to even (2.5 gives 2, 3.5 gives 4). path is assigned
    ''' only after every element converts. Any failed conversion or exception returns False.
    ''' </summary>
    Public Function EvaluatePath(evaluator As GH_ExpressionParser, ByRef path As GH_Path, ByRef index As Integer) As Boolean
      Dim value As GH_Variant
      Dim temp As Integer

      Try

        If (IsItem) Then
          value = evaluator.Evaluate(_item)
          If (value.Type = GH_VariantType.unknown) Then Return False
          If (value.Type = GH_VariantType.int) Then
            index = value._Int
          ElseIf (value.Type = GH_VariantType.double) Then
            index = Convert.ToInt32(value._Double)
          ElseIf (value.Type = GH_VariantType.bool) Then
            If (value._Bool) Then index = 1 Else index = 0
          ElseIf (value.Type = GH_VariantType.string) Then
            If (Not GH_Convert.ToInt32_Secondary(value._String, index)) Then Return False
          Else
            Return False
          End If
        End If


        ' With an empty _path this builds a zero-length GH_Path, which every caller discards.
        Dim ints As Integer() = New Integer(_path.Count - 1) {}
        For i As Integer = 0 To _path.Count - 1
          value = evaluator.Evaluate(_path(i))
          If (value.Type = GH_VariantType.unknown) Then Return False
          If (value.Type = GH_VariantType.int) Then
            ints(i) = value._Int
          ElseIf (value.Type = GH_VariantType.double) Then
            ints(i) = Convert.ToInt32(value._Double)
          ElseIf (value.Type = GH_VariantType.bool) Then
            If (value._Bool) Then ints(i) = 1 Else ints(i) = 0
          ElseIf (value.Type = GH_VariantType.string) Then
            If (GH_Convert.ToInt32_Secondary(value._String, temp)) Then ints(i) = temp Else Return False
          Else
            Return False
          End If
        Next

        path = New GH_Path(ints)

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' The items of a branch as a typed list; items of another type become Nothing.
    ''' </summary>
    Private Shared Function ToListOfT(Of T As IGH_Goo)(ByVal list As IList) As List(Of T)
      ' Keeping a Nothing placeholder preserves the count and positions, so item_count and item
      ' indices still match the input branch.
      Dim rc As New List(Of T)(list.Count)
      For Each item As Object In list
        If TypeOf item Is T Then rc.Add(DirectCast(item, T)) Else rc.Add(Nothing)
      Next
      Return rc
    End Function
    ''' <summary>
    ''' Does nothing if either lexer lacks a path part. Output is appended into structure_out, so
    ''' existing content is kept.
    ''' </summary>
    Public Shared Sub PerformLexicalReplace(Of T As IGH_Goo)(source As GH_Lexer, target As GH_Lexer, structure_in As IGH_Structure, structure_out As GH_Structure(Of T))

      If (source.Path.Count = 0) Then Return
      If (target.Path.Count = 0) Then Return

      ' When neither mask has an item part, whole branches are moved at once with no per-item
      ' evaluation.
      If (Not source.IsItem AndAlso Not target.IsItem) Then
        For i As Integer = 0 To structure_in.PathCount - 1
          Dim pth As GH_Path = structure_in.Path(i)
          ' Only branches whose depth equals the number of source path names are mapped; all
          ' others are skipped.
          If (pth.Length <> source.Path.Count) Then Continue For

          Dim lst As System.Collections.IList = structure_in.Branch(i)
          Dim gep As New GH_ExpressionParser
          For j As Integer = 0 To pth.Length - 1
            ' For source "{A;B}" and branch {0;3}, this binds A=0 and B=3, so target "{B;A}"
            ' evaluates to {3;0}.
            gep.AddVariable(source._path(j), pth(j))
          Next
          gep.AddVariable("path_index", i)
          gep.AddVariable("path_count", structure_in.PathCount)
          gep.AddVariable("item_count", lst.Count)

          Dim targetPath As GH_Path = Nothing
          ' The index result is discarded here because the target has no item part.
          If (target.EvaluatePath(gep, targetPath, 0)) Then
            If (targetPath IsNot Nothing) Then
              If (targetPath.Length <> 0) Then
                ' Appending means several source branches that map to one target path are
                ' concatenated in input order.
                structure_out.AppendRange(ToListOfT(Of T)(lst), targetPath)
              End If
            End If
          End If
        Next
      Else
        For i As Integer = 0 To structure_in.PathCount - 1
          Dim pth As GH_Path = structure_in.Path(i)
          If (pth.Length <> source.Path.Count) Then Continue For

          Dim lst As List(Of T) = ToListOfT(Of T)(structure_in.Branch(i))
          Dim gep As New GH_ExpressionParser
          For j As Integer = 0 To pth.Length - 1
            gep.AddVariable(source._path(j), pth(j))
          Next
          gep.AddVariable("path_index", i)
          gep.AddVariable("path_count", structure_in.PathCount)
          gep.AddVariable("item_count", lst.Count)

          ' An empty branch still creates its target path via EnsurePath, so empty branches
          ' survive the mapping. The item variable is bound to 0 so that target expressions using
          ' it can still evaluate.
          If (lst.Count = 0) Then
            Dim index As Integer = -1
            Dim targetPath As GH_Path = Nothing
            If (source.IsItem) Then gep.AddVariable(source._item, 0)
            If (target.EvaluatePath(gep, targetPath, index)) Then
              If (targetPath IsNot Nothing) Then
                If (targetPath.Length <> 0) Then
                  structure_out.EnsurePath(targetPath)
                End If
              End If
            End If
          Else
            For q As Integer = 0 To lst.Count - 1
              ' The item variable is bound to the position q of the current item.
              If (source.IsItem) Then gep.AddVariable(source._item, q)

              ' Integer.MaxValue survives when the target has no item part, so the index check
              ' below passes and Append is used.
              Dim index As Integer = Integer.MaxValue
              Dim targetPath As GH_Path = Nothing
              If (target.EvaluatePath(gep, targetPath, index)) Then
                If (targetPath IsNot Nothing) Then
                  If (targetPath.Length <> 0) Then
                    ' A negative evaluated index drops the item.
                    If (index >= 0) Then
                      If (target.IsItem) Then
                        ' With source "{A}(i)" and target "{i}(A)", item 1 of branch {2} goes to
                        ' branch {1} at index 2, which transposes the tree.
                        structure_out.Insert(lst(q), targetPath, index)
                      Else
                        structure_out.Append(lst(q), targetPath)
                      End If
                    End If
                  End If
                End If
              End If
            Next
          End If
        Next
      End If

    End Sub
    ''' <summary>
    ''' Uses the same variable binding as the structure overload but always works item by item, so
    ''' branches of the right depth that hold no items add nothing to tree_out.
    ''' </summary>
    Public Shared Sub PerformLexicalReplace(Of T)(source As GH_Lexer, target As GH_Lexer, tree_in As DataTree(Of T), tree_out As DataTree(Of T))

      If (source.Path.Count = 0) Then Return
      If (target.Path.Count = 0) Then Return

      For i As Integer = 0 To tree_in.Paths.Count - 1
        Dim pth As GH_Path = tree_in.Path(i)
        Dim lst As System.Collections.IList = tree_in.Branch(i)
        If (pth.Length <> source.Path.Count) Then Continue For

        Dim gep As New GH_ExpressionParser
        For j As Integer = 0 To pth.Length - 1
          gep.AddVariable(source._path(j), pth(j))
        Next
        gep.AddVariable("path_index", i)
        gep.AddVariable("path_count", tree_in.Paths.Count)
        gep.AddVariable("item_count", lst.Count)

        For q As Integer = 0 To lst.Count - 1
          If (source.IsItem) Then gep.AddVariable(source._item, q)

          Dim index As Integer = Integer.MaxValue
          Dim targetPath As GH_Path = Nothing
          If (target.EvaluatePath(gep, targetPath, index)) Then
            If (targetPath IsNot Nothing) Then
              If (targetPath.Length <> 0) Then
                If (index >= 0) Then
                  Dim value As T = Nothing
                  ' Nothing items become the default value of T instead of going through CType.
                  If (lst(q) IsNot Nothing) Then value = CType(lst(q), T)

                  If (target.IsItem) Then
                    tree_out.Insert(value, targetPath, index)
                  Else
                    ' Without an item part on the target, items are appended in input order.
                    tree_out.Add(value, targetPath)
                  End If
                End If
              End If
            End If
          End If
        Next

      Next

    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Contains 2 lexer instances. Specifically designed as a serializable wrapper.
  ''' </summary>
  Public Class GH_LexerCombo

#Region "Construction"
    ''' <summary>
    ''' Initializes a new lexer combo wrapper with default content.
    ''' </summary>
    Public Sub New()
      ' Leaves Source and Target as Nothing until they are assigned.
      Return
    End Sub

    ''' <summary>
    ''' Initializes a new lexer combo wrapper.
    ''' </summary>
    ''' <param name="n_source"></param>
    ''' <param name="n_target"></param>
    Public Sub New(n_source As GH_Lexer, n_target As GH_Lexer)
      m_source = n_source
      m_target = n_target
    End Sub

    ''' <summary>
    ''' Initializes a new lexer combo wrapper.
    ''' </summary>
    ''' <param name="n_source"></param>
    ''' <param name="n_target"></param>
    Public Sub New(n_source As String, n_target As String)
      ' Both masks are parsed at once, so an invalid mask gives a lexer with an empty path rather
      ' than an error.
      Me.New(New GH_Lexer(n_source), New GH_Lexer(n_target))
    End Sub
#End Region

#Region " Properties "

    Dim m_source As GH_Lexer
    Dim m_target As GH_Lexer

    Public Property Source As GH_Lexer
      Get
        Return m_source
      End Get
      Set(value As GH_Lexer)
        m_source = value
      End Set
    End Property

    Public Property Target As GH_Lexer
      Get
        Return m_target
      End Get
      Set(value As GH_Lexer)
        m_target = value
      End Set
    End Property

#End Region

  End Class

End Namespace
