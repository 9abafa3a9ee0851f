' Learns which object id tends to follow the last one, two or three ids fed to ExtendHistory, and
' ranks likely next ids from that. ExtendHistory turns each new id into depth 1 to 3 patterns
' whose outcome is the new id, merges them through AppendPattern into one list per depth, then
' shifts a three-slot history. SuggestEvents reads that same history back through FindPattern.
' ReduceDataset trims and simplifies the lists, WriteToDisc calls it before saving them to a
' binary chunk file, and ReadFromDisc loads that file after clearing everything. A separate shared
' helper wraps integers into a half-open range.
Imports System.Text

Namespace Grasshopper.Kernel

  Public Class GH_MarkovChain

#Region "Constructors"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Last three ids seen, with the most recent at index 0; Guid.Empty marks a slot not yet filled
    ''' since construction or Clear.
    ''' </summary>
    Private ReadOnly _history() As Guid = New Guid(0 To 2) {}
    ''' <summary>
    ''' Patterns keyed by one, two and three preceding ids respectively; AppendPattern routes each
    ''' pattern into one of these by its Depth.
    ''' </summary>
    Private _Level1 As New List(Of GH_MarkovPattern)
    Private _Level2 As New List(Of GH_MarkovPattern)
    Private _Level3 As New List(Of GH_MarkovPattern)
#End Region

#Region "Properties"
    Public ReadOnly Property Level1() As List(Of GH_MarkovPattern)
      Get
        Return _Level1
      End Get
    End Property

    Public ReadOnly Property Level2() As List(Of GH_MarkovPattern)
      Get
        Return _Level2
      End Get
    End Property

    Public ReadOnly Property Level3() As List(Of GH_MarkovPattern)
      Get
        Return _Level3
      End Get
    End Property

    Public ReadOnly Property PatternCount() As Integer
      Get
        Return Level1.Count + Level2.Count + Level3.Count
      End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Merges a pattern into the list for its depth, which must be 1 to 3. If a stored pattern
    ''' compares equal, each incoming outcome is appended to it; otherwise a new pattern built from
    ''' the argument is stored, so the caller's instance is not the one kept in the list.
    ''' </summary>
    Public Sub AppendPattern(ByVal pattern As GH_MarkovPattern)
      If (pattern Is Nothing) Then Throw New ArgumentNullException("pattern")
      If (pattern.Depth = 0) Then Throw New ArgumentException("Pattern must have a depth greater than zero")
      If (pattern.Depth > 3) Then Throw New ArgumentException("Patterns with depth > 3 are currently not supported")

      Dim level As List(Of GH_MarkovPattern) = Nothing
      Select Case pattern.Depth
        Case 1
          level = _Level1
        Case 2
          level = _Level2
        Case 3
          level = _Level3
      End Select

      ' Linear search, so the cost of appending grows with the level's size; only the first equal
      ' pattern receives the outcomes.
      For i As Integer = 0 To level.Count - 1
        Dim existing As GH_MarkovPattern = level(i)
        If (existing.CompareTo(pattern) = 0) Then
          For Each outcome As GH_MarkovOutcome In pattern.Outcomes
            level(i).AppendOutcome(outcome)
          Next
          GoTo append_exit
        End If
      Next
      level.Add(New GH_MarkovPattern(pattern))
append_exit:
    End Sub

    ''' <summary>
    ''' Records that new_id followed the current history. Patterns are only made for history slots
    ''' already filled: after a Clear, the first call stores nothing, the second stores one depth-1
    ''' pattern, the third adds a depth-2 one, and from the fourth call on all three depths are
    ''' updated.
    ''' </summary>
    Public Sub ExtendHistory(ByVal new_id As Guid)
      If (new_id = Guid.Empty) Then Throw New ArgumentException("new_id must not be an Empty Guid")

      'Update dataset
      If (Not (_history(0) = Guid.Empty)) Then
        Dim p0 As New GH_MarkovPattern(_history(0))
        p0.AppendOutcome(new_id)
        Me.AppendPattern(p0)
        If (Not (_history(1) = Guid.Empty)) Then
          ' Ids go oldest first, matching the order SuggestEvents passes to FindPattern.
          Dim p1 As New GH_MarkovPattern(_history(1), _history(0))
          p1.AppendOutcome(new_id)
          Me.AppendPattern(p1)
          If (Not (_history(2) = Guid.Empty)) Then
            Dim p2 As New GH_MarkovPattern(_history(2), _history(1), _history(0))
            p2.AppendOutcome(new_id)
            Me.AppendPattern(p2)
          End If
        End If
      End If

      'Update history
      _history(2) = _history(1)
      ' With the preceding line this shifts the history one slot older and drops the oldest id; it
      ' runs after the patterns are stored so they describe the history before new_id.
      _history(1) = _history(0)
      _history(0) = new_id
    End Sub

    ''' <summary>
    ''' Builds a readable dump of all three levels, each wrapped in braces, naming ids through the
    ''' component server.
    ''' </summary>
    Public Function Description() As String
      Dim str As New Text.StringBuilder(100000)
      str.AppendLine("Markov Chains for Level 01:")
      str.AppendLine("{")
      AppendDescription(str, _Level1)
      str.AppendLine("}")
      str.AppendLine()
      str.AppendLine("Markov Chains for Level 02:")
      str.AppendLine("{")
      AppendDescription(str, _Level2)
      str.AppendLine("}")
      str.AppendLine()
      str.AppendLine("Markov Chains for Level 03:")
      str.AppendLine("{")
      AppendDescription(str, _Level3)
      str.AppendLine("}")
      Return str.ToString()
    End Function
    ''' <summary>
    ''' Writes one line per pattern, made of its ids' names joined by arrows and ending in a colon,
    ''' then one indented line per outcome with its name and valence. An id the component server
    ''' cannot resolve gets its own "not recognized" line; for a pattern id this also stops the name
    ''' chain, so the colon line holds only the names resolved before it.
    ''' </summary>
    Private Shared Sub AppendDescription(ByVal D As StringBuilder, ByVal dbase As List(Of GH_MarkovPattern))
      For Each pattern As GH_MarkovPattern In dbase
        Dim str As String = String.Empty
        For i As Integer = 0 To pattern.Depth - 1
          Dim proxy As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(pattern.Pattern(i))
          If (proxy Is Nothing) Then
            D.AppendLine(String.Format("  {{{0}}} ID is not recognized", pattern.Pattern(i)))
            Exit For
          Else
            If str.Length = 0 Then
              str = "  " + proxy.Desc.Name
            Else
              str = str + " → " + proxy.Desc.Name
            End If
          End If
        Next
        D.AppendLine(str + ":")
        For Each outcome As GH_MarkovOutcome In pattern.Outcomes
          Dim proxy As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(outcome.Id)
          If (proxy Is Nothing) Then
            D.AppendLine(String.Format("    {{{0}}} ID is not recognized", outcome.Id))
          Else
            D.AppendLine(String.Format("    {0} ({1})", proxy.Desc.Name, outcome.Valence))
          End If
        Next
      Next

    End Sub
    ''' <summary>
    ''' Resets both the history and every learned pattern.
    ''' </summary>
    Public Sub Clear()
      _history(0) = Guid.Empty
      _history(1) = Guid.Empty
      _history(2) = Guid.Empty
      _Level1.Clear()
      _Level2.Clear()
      _Level3.Clear()
    End Sub

    ''' <summary>
    ''' Returns ids ranked by score, highest first, or Nothing when no stored pattern matches the
    ''' current history. Each outcome's valence is weighted by 1, 10 or 100 for a match on one, two
    ''' or three preceding ids and summed per id; e.g. an id with valence 3 in the depth-1 match and
    ''' 2 in the depth-2 match scores 3 + 20 = 23.
    ''' </summary>
    Public Function SuggestEvents() As Guid()
      Dim events As New SortedList(Of Guid, Long)
      Dim p1, p2, p3 As GH_MarkovPattern

      p1 = FindPattern(_history(0))
      If (Not (p1 Is Nothing)) Then MergePattern(events, p1, 1)

      ' ExtendHistory stores patterns oldest id first, so the history is looked up in that order.
      p2 = FindPattern(_history(1), _history(0))
      If (Not (p2 Is Nothing)) Then MergePattern(events, p2, 10)

      p3 = FindPattern(_history(2), _history(1), _history(0))
      If (Not (p3 Is Nothing)) Then MergePattern(events, p3, 100)

      If events.Count = 0 Then Return Nothing

      Dim gids(events.Count - 1) As Guid
      Dim vals(events.Count - 1) As Long
      For i As Integer = 0 To events.Count - 1
        gids(i) = events.Keys(i)
        vals(i) = events.Values(i)
      Next
      ' Sorting the scores ascending carries the ids along; reversing both arrays gives descending
      ' order. Ids with equal scores come out in no guaranteed order, since Array.Sort is not
      ' stable.
      Array.Sort(vals, gids)
      Array.Reverse(vals)
      Array.Reverse(gids)
      Return gids
    End Function
    ''' <summary>
    ''' Adds each outcome's valence times boost to that id's running score and creates the entry if
    ''' it is absent; an existing entry is removed and re-added with the new sum.
    ''' </summary>
    Private Sub MergePattern(ByVal events As SortedList(Of Guid, Long), ByVal pattern As GH_MarkovPattern, ByVal boost As Integer)
      For Each outcome As GH_MarkovOutcome In pattern.Outcomes
        Dim index As Integer = events.IndexOfKey(outcome.Id)
        If (index < 0) Then
          events.Add(outcome.Id, outcome.Valence * boost)
        Else
          Dim val As Long = events.Values(index)
          events.RemoveAt(index)
          events.Add(outcome.Id, val + outcome.Valence * boost)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Each overload scans its level linearly and returns the first pattern whose ids match in the
    ''' given order, or Nothing. An empty Guid from an unfilled history slot can only match a
    ''' pattern that stores it, and ExtendHistory never creates such a pattern.
    ''' </summary>
    Public Function FindPattern(ByVal id As Guid) As GH_MarkovPattern
      For i As Integer = 0 To _Level1.Count - 1
        If (_Level1(i).Pattern(0) = id) Then Return _Level1(i)
      Next
      Return Nothing
    End Function
    Public Function FindPattern(ByVal id1 As Guid, ByVal id2 As Guid) As GH_MarkovPattern
      For i As Integer = 0 To _Level2.Count - 1
        If (_Level2(i).Pattern(0) = id1) AndAlso
           (_Level2(i).Pattern(1) = id2) Then Return _Level2(i)
      Next
      Return Nothing
    End Function
    Public Function FindPattern(ByVal id1 As Guid, ByVal id2 As Guid, ByVal id3 As Guid) As GH_MarkovPattern
      For i As Integer = 0 To _Level3.Count - 1
        If (_Level3(i).Pattern(0) = id1) AndAlso
           (_Level3(i).Pattern(1) = id2) AndAlso
           (_Level3(i).Pattern(2) = id3) Then Return _Level3(i)
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Caps the three levels at 250, 500 and 750 patterns.
    ''' </summary>
    Public Sub ReduceDataset()
      ReduceDataset(Me.Level1, 250)
      ReduceDataset(Me.Level2, 500)
      ReduceDataset(Me.Level3, 750)
    End Sub
    ''' <summary>
    ''' Leaves a list below limit untouched. Otherwise the patterns are ordered by MaximumValence,
    ''' highest first (via negated keys), cut to limit, and each survivor is simplified. A list of
    ''' exactly limit patterns loses none but is still reordered and simplified. E.g. 300 depth-1
    ''' patterns keep the 250 with the highest maximum valence, with ties broken in no fixed order.
    ''' </summary>
    Private Sub ReduceDataset(ByVal list As List(Of GH_MarkovPattern), ByVal limit As Integer)
      Dim count As Integer = list.Count
      If count < limit Then Exit Sub

      'Sort patterns based on highest maximum valence
      Dim pats() As GH_MarkovPattern = list.ToArray()
      Dim keys(count - 1) As Long
      For i As Integer = 0 To count - 1
        keys(i) = -pats(i).MaximumValence
      Next
      Array.Sort(keys, pats)
      Array.Resize(pats, limit)

      'Simplify every pattern
      For Each pat As GH_MarkovPattern In pats
        pat.Simplify()
      Next

      'Put patterns back in place
      list.Clear()
      list.AddRange(pats)
    End Sub

#Region "Load/Save"
    ''' <summary>
    ''' Saves the chain to markov_database.dat in the settings folder, creating that folder if
    ''' needed. It reduces the in-memory lists first, so saving also trims the live data. Any
    ''' exception is swallowed, so a failed save is silent.
    ''' </summary>
    Public Sub WriteToDisc()
      Try
        'Before we save, fully reduce the datasets
        ReduceDataset()

        'Write out the chunk
        Dim con As New GH_IO.Serialization.GH_LooseChunk("GrasshopperMarkovDataBase")

        ' Each level chunk stores its Count followed by indexed "pattern" sub-chunks; ReadFromDisc
        ' relies on the same names and indices.
        Dim lev1 As GH_IO.Serialization.GH_IWriter = con.CreateChunk("Level1")
        lev1.SetInt32("Count", _Level1.Count)
        For i As Integer = 0 To _Level1.Count - 1
          WritePattern(lev1.CreateChunk("pattern", i), _Level1(i))
        Next

        Dim lev2 As GH_IO.Serialization.GH_IWriter = con.CreateChunk("Level2")
        lev2.SetInt32("Count", _Level2.Count)
        For i As Integer = 0 To _Level2.Count - 1
          WritePattern(lev2.CreateChunk("pattern", i), _Level2(i))
        Next

        Dim lev3 As GH_IO.Serialization.GH_IWriter = con.CreateChunk("Level3")
        lev3.SetInt32("Count", _Level3.Count)
        For i As Integer = 0 To _Level3.Count - 1
          WritePattern(lev3.CreateChunk("pattern", i), _Level3(i))
        Next

        Dim dir As String = Folders.SettingsFolder
        If (Not IO.Directory.Exists(dir)) Then IO.Directory.CreateDirectory(dir)
        Dim pth As String = IO.Path.Combine(dir, "markov_database.dat")
        Dim dat As Byte() = con.Serialize_Binary()
        IO.File.WriteAllBytes(pth, dat)

      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Stores the depth, then that many indexed ids, then the outcome count and parallel indexed
    ''' "out" ids and "val" valences; ReadPattern reads these keys back in the same shape.
    ''' </summary>
    Private Sub WritePattern(ByVal chunk As GH_IO.Serialization.GH_IWriter, ByVal pattern As GH_MarkovPattern)
      chunk.SetInt32("depth", pattern.Depth)

      For i As Integer = 0 To pattern.Depth - 1
        chunk.SetGuid("id", i, pattern.Pattern(i))
      Next

      chunk.SetInt32("count", pattern.Outcomes.Count)
      For i As Integer = 0 To pattern.Outcomes.Count - 1
        chunk.SetGuid("out", i, pattern.Outcomes(i).Id)
        chunk.SetInt64("val", i, pattern.Outcomes(i).Valence)
      Next
    End Sub

    ''' <summary>
    ''' Replaces the chain with the saved data. Clear runs first, so the history is reset too and a
    ''' missing file leaves an empty chain. Any read or parse error is swallowed, and levels filled
    ''' before the error keep the patterns loaded up to that point.
    ''' </summary>
    Public Sub ReadFromDisc()
      Try
        Clear()

        Dim pth As String = IO.Path.Combine(Folders.SettingsFolder, "markov_database.dat")
        If (Not IO.File.Exists(pth)) Then Exit Sub
        Dim dat As Byte() = IO.File.ReadAllBytes(pth)
        Dim con As New GH_IO.Serialization.GH_LooseChunk("GrasshopperMarkovDataBase")
        con.Deserialize_Binary(dat)

        Dim lev1 As GH_IO.Serialization.GH_IReader = con.FindChunk("Level1")
        If (Not lev1 Is Nothing) Then
          For i As Integer = 0 To lev1.GetInt32("Count") - 1
            Dim pattern As GH_MarkovPattern = ReadPattern(lev1, i)
            If (Not pattern Is Nothing) Then _Level1.Add(pattern)
          Next
        End If

        Dim lev2 As GH_IO.Serialization.GH_IReader = con.FindChunk("Level2")
        If (Not lev2 Is Nothing) Then
          For i As Integer = 0 To lev2.GetInt32("Count") - 1
            Dim pattern As GH_MarkovPattern = ReadPattern(lev2, i)
            If (Not pattern Is Nothing) Then _Level2.Add(pattern)
          Next
        End If

        Dim lev3 As GH_IO.Serialization.GH_IReader = con.FindChunk("Level3")
        If (Not lev3 Is Nothing) Then
          For i As Integer = 0 To lev3.GetInt32("Count") - 1
            Dim pattern As GH_MarkovPattern = ReadPattern(lev3, i)
            If (Not pattern Is Nothing) Then _Level3.Add(pattern)
          Next
        End If

      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Rebuilds one pattern from the index-th "pattern" sub-chunk. If that sub-chunk is absent,
    ''' FindChunk's Nothing makes the next call throw, which ends ReadFromDisc's load.
    ''' </summary>
    Private Function ReadPattern(ByVal D As GH_IO.Serialization.GH_IReader, ByVal index As Integer) As GH_MarkovPattern
      Dim conx As GH_IO.Serialization.GH_IReader = D.FindChunk("pattern", index)

      Dim depth As Integer = conx.GetInt32("depth")
      Dim pids As New List(Of Guid)
      For i As Integer = 0 To depth - 1
        pids.Add(conx.GetGuid("id", i))
      Next
      Dim pattern As New GH_MarkovPattern(pids.ToArray())

      For i As Integer = 0 To conx.GetInt32("count") - 1
        Dim out As Guid = conx.GetGuid("out", i)
        Dim val As Long = conx.GetInt64("val", i)
        pattern.AppendOutcome(New GH_MarkovOutcome(out, val))
      Next

      Return pattern
    End Function
#End Region

#End Region

  End Class

  ''' <summary>
  ''' Shared integer helpers; the private constructor prevents instances.
  ''' </summary>
  Public NotInheritable Class GH_MathUtil
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Wraps X into the range from 0 up to but excluding upper.
    ''' </summary>
    Public Shared Function WrapInteger(ByVal X As Integer, ByVal upper As Integer) As Integer
      Return WrapInteger(X, 0, upper)
    End Function
    ''' <summary>
    ''' Maps number into [lower, upper) by taking the fractional part of its offset measured in
    ''' range widths. E.g. with lower 0 and upper 10: 13 gives 1.3, fraction 0.3, result 3; -3 gives
    ''' -0.3, fraction 0.3, result 10 - 3 = 7; 10 or -10 are whole widths and return lower. The
    ''' Double result is converted to Integer on return, rounding to nearest.
    ''' </summary>
    Public Shared Function WrapInteger(ByVal number As Integer, ByVal lower As Integer, ByVal upper As Integer) As Integer
      If (number >= lower) AndAlso (number < upper) Then Return number

      Dim diff As Integer = (upper - lower)
      ' A zero-width range can only yield lower, and returning here avoids dividing by zero.
      If diff = 0 Then Return lower

      Dim dbl As Double = CDbl(number - lower) / CDbl(diff)
      ' Fix truncates toward zero, so frc is the size of the fraction for either sign.
      Dim frc As Double = Math.Abs(dbl - Fix(dbl))
      If (dbl < 0) Then
        If frc = 0.0 Then
          Return lower
        Else
          Return (upper - (diff * frc))
        End If
      Else
        Return (lower + (diff * frc))
      End If
    End Function
  End Class

End Namespace
