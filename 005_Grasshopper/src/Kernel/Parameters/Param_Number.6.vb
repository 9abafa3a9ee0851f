' Defines the number parameter, which holds floating-point values, converts them to and from
' expression variants, and adds angle and named-value handling to the parameter menu.
' AngleParameter and UseDegrees decide how values are shown: named values appear in degrees or
' radians, a degrees state tag is added, and switching units rewrites the persistent data and the
' description. Named values registered through AddNamedValue replace the standard menu with one
' that lists each value as a pick item, and they let a value list be attached as a source.
' Menu_AppendConnectSource builds either a number slider or a value list whose settings follow the
' angle mode, the named values and the current single value. Write stores the degrees flag only
' for angle parameters, and Read restores both flags from that one entry.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports GH_Expressions = Grasshopper.Kernel.Expressions

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Grasshopper Number Parameter Component.
  ''' Scope: Holds (and may collect) a list of doubles.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

    Public Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function

    ''' <summary>
    ''' Only boxed Double and Integer get a direct conversion; any other type, such as Single or
    ''' Long, returns Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If (TypeOf data Is Double) Then
        Return New GH_Number(Convert.ToDouble(data))
      End If
      If (TypeOf data Is Integer) Then
        Return New GH_Number(Convert.ToDouble(data))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' No interactive picking exists for numbers, so both prompts return cancel at once.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Number) As GH_Expressions.GH_Variant
      If (T Is Nothing) Then Return New GH_Expressions.GH_Variant
      Return New GH_Expressions.GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only int and double variants become numbers; every other variant type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Expressions.GH_Variant) As GH_Number
      Select Case var.Type
        Case GH_Expressions.GH_VariantType.int
          Return New GH_Number(CType(var._Int, Double))
        Case GH_Expressions.GH_VariantType.[double]
          Return New GH_Number(var._Double)
      End Select
      Return Nothing
    End Function

    ''' <summary>
    ''' Pairs an optional label with a raw value; the value is stored as given and only converted
    ''' for display in ToKeyValuePair.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(name As String, value As Double)
        Me.Name = name
        Me.Value = value
      End Sub

      ''' <summary>
      ''' Builds the menu caption and the value that gets set when the caption is picked. With angle
      ''' and degrees both on, a value of π/2 becomes key "90°" and value 90, so the returned value
      ''' is in degrees, not the stored radians. With a name such as "Right", the key becomes "Right
      ''' (90°)".
      ''' </summary>
      Public Function ToKeyValuePair(angle As Boolean, degrees As Boolean) As KeyValuePair(Of String, Double)
        Dim kvp As New KeyValuePair(Of String, Double)(Name, Value)
        If angle Then
          If degrees Then
            kvp = New KeyValuePair(Of String, Double)($"{GH_Format.FormatDouble(Rhino.RhinoMath.ToDegrees(Value))}°", Rhino.RhinoMath.ToDegrees(Value))
          Else
            kvp = New KeyValuePair(Of String, Double)($"{GH_Format.FormatDouble(Value)} ㎭", Value)
          End If
        Else
          kvp = New KeyValuePair(Of String, Double)(GH_Format.FormatDouble(Value), Value)
        End If

        If String.IsNullOrEmpty(Name) Then
          Return kvp
        Else
          Return New KeyValuePair(Of String, Double)($"{Name} ({kvp.Key})", kvp.Value)
        End If
      End Function

      Public ReadOnly Name As String
      Public ReadOnly Value As Double
    End Structure

    Private _angleParameter As Boolean = False
    Private _useDegrees As Boolean = False

    Public Property AngleParameter As Boolean
      Get
        Return _angleParameter
      End Get
      Set
        _angleParameter = Value
      End Set
    End Property

    ''' <summary>
    ''' Switching units also swaps the words radians/degrees in Description, in both cases. The
    ''' early return stops a repeated assignment from running the text replacement again.
    ''' </summary>
    Public Property UseDegrees As Boolean
      Get
        Return _useDegrees
      End Get
      Set(value As Boolean)
        If _useDegrees = value Then Return

        _useDegrees = value
        If value Then
          Description = Description.Replace("radians", "degrees")
          Description = Description.Replace("Radians", "Degrees")
        Else
          Description = Description.Replace("degrees", "radians")
          Description = Description.Replace("Degrees", "Radians")
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags
        ' The degrees tag only shows when both flags are set, so UseDegrees alone on a plain
        ' number parameter has no visible tag.
        If AngleParameter AndAlso UseDegrees Then
          Dim dted = New GH_StateTag_Degrees()
          tags.Add(dted)
        End If

        Return tags
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    ''' <summary>
    ''' Without named values the base menu is used. With them, the standard items are rebuilt here
    ''' so that the named-value picks sit between the data and persistence groups.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
      Else

        Menu_AppendWireDisplay(menu)
        Menu_AppendConnectWires(menu)
        Menu_AppendDisconnectWires(menu)
        Menu_AppendReverseParameter(menu)
        Menu_AppendFlattenParameter(menu)
        Menu_AppendGraftParameter(menu)
        Menu_AppendSimplifyParameter(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        ' Named-value items appear only on inputs and floating parameters. Each is enabled only
        ' while nothing is wired in, and it is checked when it equals the single persistent value.
        ' NaN as the default means no item gets checked, because NaN never compares equal.
        If Kind = GH_ParamKind.input OrElse Kind = GH_ParamKind.floating Then
          Dim current As Double = Double.NaN
          If (SourceCount = 0) AndAlso (Me.PersistentDataCount = 1) Then
            Dim number As GH_Number = Me.PersistentData.FirstItem(True)
            If number IsNot Nothing Then
              current = number.Value
            End If
          End If
          For Each nv As NamedValue In m_namedValues
            Dim kvp = nv.ToKeyValuePair(AngleParameter, UseDegrees)
            Dim item = Menu_AppendItem(menu, kvp.Key, AddressOf Menu_NamedValueClicked, (SourceCount = 0), kvp.Value = current)
            item.Tag = kvp

          Next
        End If

        Dim item1 As ToolStripMenuItem = Menu_CustomSingleValueItem()
        If item1 Is Nothing Then
          Menu_AppendPromptOne(menu)
        Else
          ' The custom setter items stay disabled whenever sources are connected, since persistent
          ' data would be ignored then.
          item1.Enabled = item1.Enabled And SourceCount = 0
          menu.Items.Add(item1)
        End If

        Dim item2 As ToolStripMenuItem = Menu_CustomMultiValueItem()
        If item2 Is Nothing Then
          Menu_AppendPromptMore(menu)
        Else
          item2.Enabled = item2.Enabled And SourceCount = 0
          menu.Items.Add(item2)
        End If

        Menu_AppendSeparator(menu)

        Menu_AppendDestroyPersistent(menu)
        Menu_AppendInternaliseData(menu)
        Menu_AppendExtractParameter(menu)
        Menu_AppendExpression(menu)

      End If

      ' The degrees toggle is added in both menu paths and repositioned relative to the
      ' Simplify/Graft/Flatten/Reverse items.
      If AngleParameter Then
        Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees)
        Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
      End If

    End Sub

    ''' <summary>
    ''' The Tag holds the pair built by ToKeyValuePair, so the value set is already in the displayed
    ''' unit. It replaces all persistent data with that one number, records an undo step and expires
    ''' the solution.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)
      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If (item IsNot Nothing AndAlso item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is KeyValuePair(Of String, Double)) Then
        Dim kvp = CType(item.Tag, KeyValuePair(Of String, Double))
        Me.RecordUndoEvent("Set: " & kvp.Key)
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New GH_Number(kvp.Value))
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The undo record is taken before the flag flips so that undo can restore both the unit and
    ''' the values. Each persistent value is then converted in place: 180 becomes π when switching
    ''' to radians, and π becomes 180 when switching to degrees.
    ''' </summary>
    Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
      If UseDegrees Then
        RecordUndoEvent("Use Radians")
      Else
        RecordUndoEvent("Use Degrees")
      End If

      UseDegrees = Not UseDegrees

      For Each item As GH_Number In PersistentData
        If item Is Nothing Then Continue For
        If UseDegrees Then
          item.Value = Rhino.RhinoMath.ToDegrees(item.Value)
        Else
          item.Value = Rhino.RhinoMath.ToRadians(item.Value)
        End If
      Next

      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The text box is pre-filled only when exactly one persistent value exists; otherwise it
    ''' starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem

      Dim text = ""
      If PersistentDataCount = 1 Then
        Dim item = PersistentData.FirstItem(False)
        If item IsNot Nothing Then
          text = item.ToString()
        End If
      End If

      Dim menu_item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      GH_DocumentObject.Menu_AppendTextItem(menu_item.DropDown, text, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
      Return menu_item

    End Function

    ''' <summary>
    ''' This is live feedback only: text that will not parse turns red and no data is changed. Empty
    ''' text is treated as neutral.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)

      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim val = text
      Dim Q As Double = 0
      If Not GH_Convert.ToDouble(val, Q, GH_Conversion.Secondary) Then
        sender.TextBoxItem.ForeColor = Color.Red
      Else
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      End If

    End Sub

    ''' <summary>
    ''' On Enter the text is first rewritten into expression syntax and then parsed. The persistent
    ''' data is cleared before parsing, so text that will not parse leaves the parameter with no
    ''' persistent value. The menu stays open unless Shift or Control is held, which allows repeated
    ''' edits.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Escape
          sender.CloseEntireMenuStructure()

        Case Keys.Enter
          Dim val As String = sender.Text
          val = GH_Expressions.GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(val)
          sender.Text = val
          e.Handled = True

          Me.PersistentData.Clear()

          Dim Q As Double
          If GH_Convert.ToDouble(val, Q, GH_Conversion.Secondary) Then Me.PersistentData.Append(New GH_Number(Q))
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)

      End Select
    End Sub
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Double parameter",
        .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). " &
                  "Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
        .ContactURI = "https://discourse.teltera.com/"
      }
      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " &
                     "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine &
                     "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate " &
                     "conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' This stays Nothing until the first AddNamedValue call; HasNamedValues treats both Nothing
    ''' and an empty list as having none.
    ''' </summary>
    Private m_namedValues As List(Of NamedValue)
    ''' <summary>
    ''' An entry with a name replaces any earlier entry whose name matches, ignoring case, so adding
    ''' ("Half", 0.5) and then ("HALF", 0.6) keeps only the second. An unnamed entry instead
    ''' replaces earlier entries with an equal value. The new entry always goes last, which sets the
    ''' menu order.
    ''' </summary>
    Public Sub AddNamedValue(name As String, value As Double)
      If m_namedValues Is Nothing Then
        m_namedValues = New List(Of NamedValue)
      End If
      If String.IsNullOrEmpty(name) Then
        For i = m_namedValues.Count - 1 To 0 Step -1
          If value.Equals(m_namedValues(i).Value) Then
            m_namedValues.RemoveAt(i)
          End If
        Next
      Else
        For i = m_namedValues.Count - 1 To 0 Step -1
          If name.Equals(m_namedValues(i).Name, StringComparison.OrdinalIgnoreCase) Then
            m_namedValues.RemoveAt(i)
          End If
        Next
      End If
      m_namedValues.Add(New NamedValue(name, value))
    End Sub
    Public Sub ClearNamedValues()
      m_namedValues = Nothing
    End Sub
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return If(m_namedValues Is Nothing, False, m_namedValues.Count > 0)
      End Get
    End Property

    ''' <summary>
    ''' The slider source is always offered, while the value-list source is offered only when named
    ''' values exist to fill it.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)


      Dim obj_IDict As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, obj_IDict.Desc.Name, AddressOf Menu_AppendConnectSource, obj_IDict.Icon)
      item.Tag = obj_IDict

      If HasNamedValues Then
        Dim obj As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Dim vitem As ToolStripMenuItem = Menu_AppendItem(menu, obj.Desc.Name, AddressOf Menu_AppendConnectSource, obj.Icon)
        vitem.Tag = obj

      End If
    End Sub
    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)

      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      Dim proxy As IGH_ObjectProxy = TryCast(item?.Tag, IGH_ObjectProxy)
      If proxy Is Nothing Then Return

      Dim newObject As IGH_DocumentObject = Nothing
      ' Value-list branch: one item is created per named value. When exactly one volatile value
      ' exists, each item equal to it is selected. Without a single value, the first item is
      ' selected. Item values are written with the "R" format in invariant culture so that the
      ' text parses back to the same double.
      If proxy.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}") Then
        Dim obj As New GH_ValueList()
        obj.NickName = String.Empty
        obj.ListItems.Clear()

        Dim value = If(VolatileDataCount <> 1, New Double?,
                       VolatileData.AllData(True).OfType(Of GH_Number)().FirstOrDefault()?.Value)
        For Each x In m_namedValues
          Dim kvp = x.ToKeyValuePair(AngleParameter, UseDegrees)
          Dim li As New GH_ValueListItem(kvp.Key, kvp.Value.ToString("R", Globalization.CultureInfo.InvariantCulture))
          If value.HasValue AndAlso value.Value = kvp.Value Then
            li.Selected = True
          End If
          obj.ListItems.Add(li)
        Next
        If Not value.HasValue AndAlso obj.ListItems.Count > 0 Then
          obj.ListItems(0).Selected = True
        End If
        newObject = obj
      ElseIf proxy.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}") Then
        Dim obj As New GH_NumberSlider() With {.NickName = Name}
        obj.Slider.Type = GH_SliderAccuracy.Float

        If AngleParameter Then
          If UseDegrees Then
            obj.Slider.Type = GH_SliderAccuracy.Integer
            obj.Slider.Minimum = 0
            obj.Slider.Maximum = 360
            obj.SetSliderValue(0)
          Else
            obj.Slider.DecimalPlaces = 6
            obj.Slider.Minimum = 0
            obj.Slider.Maximum = CDec(Rhino.RhinoMath.TwoPI)
            obj.SetSliderValue(0)
          End If
        End If
        If HasNamedValues Then
          obj.Slider.Minimum = Convert.ToDecimal(m_namedValues.Select(Function(x) x.Value).Min)
          obj.Slider.Maximum = Convert.ToDecimal(m_namedValues.Select(Function(x) x.Value).Max)
          obj.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(Convert.ToDecimal(x.Value))))
          obj.SetSliderValue(obj.Slider.Minimum)
        ElseIf Not AngleParameter Then
          obj.Slider.Minimum = 0D
          obj.Slider.Maximum = 1D
          obj.SetSliderValue(0.5D)
        End If

        ' A single current volatile value wins over the defaults above, so the new slider
        ' reproduces what the parameter holds now.
        Dim value = VolatileData.AllData(True).OfType(Of GH_Number)().FirstOrDefault()?.Value
        If VolatileDataCount = 1 AndAlso value.HasValue Then
          obj.SetSliderValue(Convert.ToDecimal(value))
        End If
        newObject = obj
      End If

      If newObject IsNot Nothing Then
        Dim savedName = newObject.NickName
        If ConnectNewObject(newObject) Then
          ' restore name for turn into from null value list
          newObject.NickName = savedName
          newObject.ExpireSolution(True)
        End If
      End If
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    ''' <summary>
    ''' The degrees flag is written only for angle parameters, so its presence in the file is what
    ''' marks the parameter as an angle.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If AngleParameter Then
        writer.SetBoolean("UseDegrees", UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Both flags are reset first. TryGetBoolean reports whether the entry exists, and that result
    ''' becomes AngleParameter, while the read value fills _useDegrees. The private fields are set
    ''' directly so the Description text replacement in the setter does not run during loading.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      _useDegrees = False
      _angleParameter = reader.TryGetBoolean("UseDegrees", _useDegrees)
      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
