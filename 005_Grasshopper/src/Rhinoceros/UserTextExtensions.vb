' Converts user-text values between the form stored on Rhino objects and the form handed back to
' callers, writes whole key/value sets onto a document, object attributes, geometry, table entries
' and viewports, and reads one stored value back as a typed object. ToInternalValue stores blank
' values as CommonObject.EmptyUserString, and ToExternalValue maps that sentinel back to an empty
' string. The document, attribute, geometry and table-entry overloads of SetUserStrings first
' clear the existing strings, so the new set replaces the old one instead of merging with it.
' TryGetObject optionally evaluates text fields against a document, then tries a fixed chain of
' parsers that ends with Color_TryParse and then with the raw string.
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Display
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros
  Friend Module UserTextExtensions

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
    <System.Runtime.CompilerServices.Extension>
    Friend Function ToInternalValue(value As String) As String
      ' Trimming first means whitespace-only text counts as empty, and the null-conditional keeps
      ' Nothing as Nothing; "   ", "" and Nothing are all stored as the sentinel.
      value = value?.Trim()
      Return If(String.IsNullOrEmpty(value), CommonObject.EmptyUserString, value)
    End Function
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
    Friend Function ToExternalValue(value As String) As String
      ' Every value other than the sentinel comes back trimmed, so " a " is returned as "a".
      value = value?.Trim()
      Return If(value = CommonObject.EmptyUserString, String.Empty, value)
    End Function
    ''' <summary>
    ''' Escape a string such that it can be used as a string literal including quotes.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Friend Function ToStringLiteral(input As String) As String
      ' The input length is only a starting capacity, because escapes can only make the output
      ' longer; a Nothing input throws here.
      Dim literal As New Text.StringBuilder(input.Length)
      literal.Append("""")
      For Each c As Char In input

        ' The quote, the backslash and the common control characters get C-style escapes, so the
        ' three characters a, a quote and a tab come out as "a\"\t" with surrounding quotes.
        Select Case c
          Case """"c : literal.Append("\""")
          Case vbNullChar : literal.Append("\0")
          Case ChrW(7) : literal.Append("\a")
          Case ChrW(8) : literal.Append("\b")
          Case ChrW(12) : literal.Append("\f")
          Case vbLf : literal.Append("\n")
          Case vbCr : literal.Append("\r")
          Case vbTab : literal.Append("\t")
          Case ChrW(11) : literal.Append("\v")
          Case "\"c : literal.Append("\\")
          Case Else
            ' Other control characters become \x plus lowercase hex, using two digits up to 255
            ' and four digits above that; ChrW(27) becomes \x1b.
            If Char.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.Control Then
              literal.Append(c)
            Else
              literal.Append("\x")
              Dim i As UInt16 = Convert.ToUInt16(c)
              If i <= 255US Then
                literal.Append(i.ToString("x2"))
              Else
                literal.Append(i.ToString("x4"))
              End If
            End If
        End Select
      Next
      literal.Append("""")
      Return literal.ToString()
    End Function

    <System.Runtime.CompilerServices.Extension>
    Friend Sub SetUserStrings(document As Rhino.RhinoDoc, items As IEnumerable(Of KeyValuePair(Of String, String)))
      Dim table As StringTable = document.Strings
      Dim count As Integer = table.Count
      ' Keys are deleted from the last index down to the first, so each deletion only removes
      ' entries that the loop has already visited and the remaining indices stay valid.
      For i As Integer = count - 1 To 0 Step -1
        Dim key As String = table.GetKey(i)
        table.Delete(key)
      Next
      For Each kvp As KeyValuePair(Of String, String) In items
        ' Keys are written unchanged, but values go through ToInternalValue, so a blank value is
        ' stored as the sentinel and the key is kept.
        table.SetString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(attributes As ObjectAttributes, items As IEnumerable(Of KeyValuePair(Of String, String)))
      ' All existing strings are cleared first, so keys that are missing from items do not survive
      ' the update.
      attributes.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        attributes.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(geometry As GeometryBase, items As IEnumerable(Of KeyValuePair(Of String, String)))
      geometry.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        geometry.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(component As InstanceDefinitionGeometry, items As IEnumerable(Of KeyValuePair(Of String, String)))
      component.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        component.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(component As Layer, items As IEnumerable(Of KeyValuePair(Of String, String)))
      component.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        component.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(component As Linetype, items As IEnumerable(Of KeyValuePair(Of String, String)))
      component.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        component.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(component As HatchPattern, items As IEnumerable(Of KeyValuePair(Of String, String)))
      component.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        component.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(component As DimensionStyle, items As IEnumerable(Of KeyValuePair(Of String, String)))
      component.DeleteAllUserStrings()
      For Each kvp As KeyValuePair(Of String, String) In items
        component.SetUserString(kvp.Key, ToInternalValue(kvp.Value))
      Next
    End Sub

    Friend Sub SetUserStrings(viewport As RhinoViewport, items As ModelUserText)
      ' The pairs are converted lazily through Select, so ToInternalValue runs only when the
      ' viewport enumerates them.
      viewport.SetUserStrings(items.Select(Function(pair) New KeyValuePair(Of String, String)(pair.Key, ToInternalValue(pair.Value))), True)
    End Sub

    Friend Function TryGetObject(
      userText As IReadOnlyDictionary(Of String, String),
      key As String,
      ByRef value As Object,
      Optional doc As Rhino.RhinoDoc = Nothing
    ) As Boolean
      ' value is Nothing on every False return; True comes with value Nothing when the key exists
      ' but its stored text is Nothing.
      value = Nothing
      If userText Is Nothing Then Return False

      Dim formattedValue As String = Nothing
      If Not userText.TryGetValue(key, formattedValue) Then Return False

      If formattedValue IsNot Nothing Then

        Dim result As String = Nothing
        If doc IsNot Nothing Then
          ' When a document is given, the trimmed text is run through text-field formatting; if
          ' formatting fails, the original untrimmed text is parsed instead.
          If TextFields.TryFormat(formattedValue.Trim(), doc, result) Then
            formattedValue = result
          End If
        End If

        Dim boolean_result As Boolean
        ' The parse order decides the type: "true" becomes a Boolean, "42" becomes an Integer,
        ' "42.5" or "3000000000" (too large for Integer) becomes a Double, and only after those
        ' does a Guid get a chance.
        If Boolean.TryParse(formattedValue, boolean_result) Then
          value = boolean_result
        Else
          Dim int_result As Integer
          If Integer.TryParse(formattedValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, int_result) Then
            value = int_result
          Else
            Dim double_result As Double
            If Double.TryParse(formattedValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, double_result) Then
              value = double_result
            Else
              Dim guid_result As Guid
              If Guid.TryParse(formattedValue, guid_result) Then
                value = guid_result
              Else
                Dim dateResult As DateTime
                ' Only exact layouts match: yyyy-MM-dd gives a pure date, HH:mm:ss or HH:mm gives
                ' a pure time, and the sortable "s" pattern keeps the full DateTime.
                If DateTime.TryParseExact(formattedValue, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateResult) Then
                  value = GH_Convert.CreatePureDate(dateResult)
                ElseIf DateTime.TryParseExact(formattedValue, "HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateResult) Then
                  value = GH_Convert.CreatePureTime(dateResult)
                ElseIf DateTime.TryParseExact(formattedValue, "HH:mm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateResult) Then
                  value = GH_Convert.CreatePureTime(dateResult)
                ElseIf DateTime.TryParseExact(formattedValue, "s", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateResult) Then
                  value = dateResult
                Else
                  Dim colorResult As Drawing.Color
                  ' Text that matches none of the earlier parsers is tried as a hex colour, and
                  ' anything else is returned as the string itself.
                  If Color_TryParse(formattedValue, colorResult) Then
                    value = colorResult
                  Else
                    value = formattedValue
                  End If
                End If
              End If
            End If
          End If
        End If
      End If

      Return True
    End Function

    Friend Function Color_TryParse(value As String, ByRef result As Drawing.Color) As Boolean
      ' result is reset to Color.Empty first, so every False return leaves it empty.
      result = Drawing.Color.Empty
      If String.IsNullOrEmpty(value) Then Return False
      ' Only text that begins with # can be a colour; this check also guards the indexing below.
      If value(0) <> "#"c Then Return False
      Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
      Try
        ' Only lengths 4, 5, 7 and 9 are handled, and any other length falls through to False. A
        ' bad hex digit throws, the exception is swallowed, and the method returns False.
        Select Case value.Length
          Case 4 'RGB 4-bit #RGB -> #RRGGBB
            ' Each digit is doubled, so "#F80" is read as FF, 88, 00 and gives fully opaque (255,
            ' 136, 0).
            result = Drawing.Color.FromArgb(255,
                      Integer.Parse(value(1) & value(1), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value(2) & value(2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value(3) & value(3), Globalization.NumberStyles.AllowHexSpecifier, invariant)
                      )
            Return True
          Case 5 'ARGB 4-bit  #ARGB -> AARRGGBB
            ' Alpha is read from the last digit, after red, green and blue.
            result = Drawing.Color.FromArgb(
                      Integer.Parse(value(4) & value(4), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value(1) & value(1), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value(2) & value(2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value(3) & value(3), Globalization.NumberStyles.AllowHexSpecifier, invariant)
                      )
            Return True
          Case 7 'RGB 8-bit #RRGGBB
            result = Drawing.Color.FromArgb(255,
                      Integer.Parse(value.Substring(1, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value.Substring(3, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value.Substring(5, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant)
              )
            Return True
          Case 9 'ARGB 8-bit #AARRGGBB
            ' Alpha is read from the last two digits: "#FF000080" gives red 255, green 0, blue 0
            ' with alpha 128.
            result = Drawing.Color.FromArgb(
                      Integer.Parse(value.Substring(7, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value.Substring(1, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value.Substring(3, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant),
                      Integer.Parse(value.Substring(5, 2), Globalization.NumberStyles.AllowHexSpecifier, invariant)
              )
            Return True
        End Select
      Catch
      End Try

      Return False
    End Function

  End Module
End Namespace
