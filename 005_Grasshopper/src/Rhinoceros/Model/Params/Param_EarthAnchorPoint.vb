' A Grasshopper parameter for Earth anchor points, whose values are entered only from its context
' menu rather than through the standard set-one and set-multiple prompts. One menu item shows a
' sorted, multi-select list of Rhino's known cities, and each selection change replaces the stored
' data with one anchor per chosen city. Another runs a command-line loop to edit latitude,
' longitude and name, then stores a single anchor. Both paths record an undo event, clear the
' stored data, append the new anchors, raise a persistent-data change and expire the solution. The
' menu items appear only when nothing is wired in and a Rhino document is active.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Namespace Grasshopper.Rhinoceros.Model.Params

  ''' <summary>
  ''' Represents a model Earth anchor point param.
  ''' </summary>
  Public NotInheritable Class Param_EarthAnchorPoint
    Inherits Global.Grasshopper.Rhinoceros.Params.ModelContentParam(Of ModelEarthAnchorPoint)

#Region " OBJECT "

    ''' <summary>
    ''' Saved definitions locate this parameter type by this identifier, so it has to stay constant.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{b3e57997-7c12-42cb-930e-eb74b6b7988f}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Location_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Earth Anchor Point", "Anchor",
                                            "Contains an Earth anchor point which associates " &
                                            "a model point and orientation with a latitude, longitude, and elevation value.",
                                            "Params", "Primitive"))
    End Sub

#End Region

#Region " MODEL CONTENT PARAM "

    Protected Overrides Function PreferredCast(data As Object) As ModelEarthAnchorPoint
      Return ModelEarthAnchorPoint.Cast(data)
    End Function

    ''' <summary>
    ''' Both standard prompts return cancel, so the set-one and set-multiple items cannot acquire
    ''' values.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelEarthAnchorPoint) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelEarthAnchorPoint)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)
      ' The city list and manual entry appear only when no sources feed the parameter and a Rhino
      ' document is open. The separator is added only when there are no warnings or errors.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        If RuntimeMessages(GH_RuntimeMessageLevel.Warning).Count = 0 AndAlso
          RuntimeMessages(GH_RuntimeMessageLevel.[Error]).Count = 0 Then GH_DocumentObject.Menu_AppendSeparator(menu)
        Dim cityItem As New Windows.Forms.ToolStripMenuItem("Set Earth coordinates by city")
        ' Sized at 250 by 150 units scaled by the UI scale. Sorted alphabetically by Name, with
        ' extended multi-selection.
        Dim listBox As New Windows.Forms.ListBox With {
            .DisplayMember = "Name",
            .BorderStyle = Windows.Forms.BorderStyle.FixedSingle,
            .Width = CInt(250.0F * GUI.GH_GraphicsUtil.UiScale), .Height = CInt(150.0F * GUI.GH_GraphicsUtil.UiScale),
            .SelectionMode = Windows.Forms.SelectionMode.MultiExtended,
            .Sorted = True
        }
        ' The handler is attached before RefreshList, which detaches it while filling and
        ' reattaches it afterwards, so pre-selecting stored cities does not rebuild the data.
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(cityItem.DropDown, listBox, Nothing, True, CInt(250.0F * GUI.GH_GraphicsUtil.UiScale), True)
        menu.Items.Add(cityItem)
        RefreshList(listBox)
        Dim text As String, click As EventHandler, enabled As Boolean
        ' Inside this guard SourceCount is already 0, so the item is always enabled.
        text = $"Set Earth coordinates manually" : click = AddressOf Menu_SetCoordManually : enabled = SourceCount = 0
        GH_DocumentObject.Menu_AppendItem(menu, text, click, enabled, False)
      End If
    End Sub

    Private Sub Menu_SetCoordManually(sender As Object, e As EventArgs)
      If Instances.ActiveRhinoDoc IsNot Nothing Then

        ' Paired with RecoverFromPrompt both on accept and on cancel.
        Me.PrepareForPrompt()

        Dim prev As ModelEarthAnchorPoint = New ModelEarthAnchorPoint
        ' Only the first stored anchor seeds the prompt. Accepting clears all stored data and
        ' leaves a single anchor.
        If Me.PersistentData.Count > 0 Then prev = Me.PersistentData.FirstOrDefault()

        ' Edits accumulate in attrs, which starts from the first stored anchor (or a blank one),
        ' so options left untouched keep their previous values.
        Dim attrs As ModelEarthAnchorPoint.Attributes = prev.ToAttributes()

        Dim latitude As Double = 0
        If prev.Latitude.HasValue Then latitude = prev.Latitude.Value
        Dim longitude As Double = 0
        If prev.Longitude.HasValue Then longitude = prev.Longitude.Value

        Dim degLatitude As String = ModelEarthAnchorPoint.FormatDegreesLatitude(latitude)
        Dim degLongitude As String = ModelEarthAnchorPoint.FormatDegreesLongitude(longitude)

        ' A default path is shown as an empty name.
        Dim anchorName As String = If(prev.Path.IsDefault, String.Empty, CStr(prev.Path))

        Select Case True
          Case True
            Dim go As New Rhino.Input.Custom.GetOption()
            go.SetCommandPrompt("Earth location. Press Enter to accept")
            go.AcceptNothing(True)
            ' Options are cleared and re-added on every pass so the prompt shows the latest edited
            ' strings. Enter exits and stores the result, while Cancel returns without touching
            ' the stored data.
            While (True)

              go.ClearCommandOptions()

              Dim optLatitude As Int32 = go.AddOption("Latitude", degLatitude)
              Dim optLongitude As Int32 = go.AddOption("Longitude", degLongitude)
              Dim optName As Int32 = go.AddOption("Name", anchorName)

              Dim result As Rhino.Input.GetResult = go.Get()

              If result = Rhino.Input.GetResult.[Option] Then
                Dim go_option As Rhino.Input.Custom.CommandLineOption = go.Option()
                If go_option.Index = optLatitude Then
                  Dim gs As New Rhino.Input.Custom.GetString()
                  gs.SetCommandPrompt("Earth latitude")
                  gs.AcceptNothing(True)
                  gs.SetDefaultString(degLatitude)
                  result = gs.GetLiteralString()
                  ' When the text cannot be parsed (rc is 0), newLatitude stays 0 and is still
                  ' stored.
                  Dim newLatitude As Double = 0
                  If result = Rhino.Input.GetResult.String Then
                    Dim str As String = gs.StringResult()
                    str = str.Trim()
                    If str.Length > 0 Then
                      Dim d As Double = 0
                      Dim p As Rhino.Input.StringParserSettings = Rhino.Input.StringParserSettings.DefaultParseSettings
                      ' rc is taken as the count of characters consumed, and any text after them
                      ' is checked for a hemisphere letter. For example, "40.7 S" parses 40.7 and
                      ' the trailing "S" flips it to -40.7. "95" clamps to 90, and "-33 S" stays
                      ' -33 because only positive values are flipped.
                      Dim rc As Int32 = Rhino.Input.StringParser.ParseNumber(str, str.Length, Rhino.Input.StringParserSettings.ParseSettingsDegrees, p, d)
                      If rc > 0 Then
                        newLatitude = Rhino.RhinoMath.Clamp(d, -90, 90)
                        If rc < str.Length Then
                          Dim remainder As String = str.Substring(rc)
                          remainder = remainder.Trim()
                          If remainder.Length > 0 Then
                            Select Case remainder.Substring(0, 1)
                              Case "N", "n" : Exit Select
                              Case "S", "s"
                                If newLatitude > 0 Then newLatitude = -newLatitude
                                Exit Select
                            End Select
                          End If
                        End If
                      End If

                      attrs.Latitude = newLatitude
                      degLatitude = ModelEarthAnchorPoint.FormatDegreesLatitude(newLatitude)
                    End If
                  End If
                ElseIf go_option.Index = optLongitude Then
                  Dim gs As New Rhino.Input.Custom.GetString()
                  gs.SetCommandPrompt("Earth longitude")
                  gs.AcceptNothing(True)
                  gs.SetDefaultString(degLongitude)
                  result = gs.GetLiteralString()
                  Dim newLongitude As Double = 0
                  If result = Rhino.Input.GetResult.String Then
                    Dim str As String = gs.StringResult()
                    str = str.Trim()
                    If str.Length > 0 Then
                      Dim d As Double = 0
                      Dim p As Rhino.Input.StringParserSettings = Rhino.Input.StringParserSettings.DefaultParseSettings
                      Dim rc As Int32 = Rhino.Input.StringParser.ParseNumber(str, str.Length, Rhino.Input.StringParserSettings.ParseSettingsDegrees, p, d)
                      If rc > 0 Then
                        ' Same parsing as latitude, with a clamp to ±180 and "W" negating a
                        ' positive value; for example, "74 W" becomes -74.
                        newLongitude = Rhino.RhinoMath.Clamp(d, -180, 180)
                        If rc < str.Length Then
                          Dim remainder As String = str.Substring(rc)
                          remainder = remainder.Trim()
                          If remainder.Length > 0 Then
                            Select Case remainder.Substring(0, 1)
                              Case "E", "e" : Exit Select
                              Case "W", "w"
                                If newLongitude > 0 Then newLongitude = -newLongitude
                                Exit Select
                            End Select
                          End If
                        End If
                      End If

                      attrs.Longitude = newLongitude
                      degLongitude = ModelEarthAnchorPoint.FormatDegreesLongitude(newLongitude)
                    End If
                  End If
                ElseIf go_option.Index = optName Then
                  Dim gs As New Rhino.Input.Custom.GetString()
                  gs.SetCommandPrompt("Set name")
                  gs.AcceptNothing(True)
                  gs.SetDefaultString(anchorName)
                  result = gs.GetLiteralString()
                  If result = Rhino.Input.GetResult.String Then
                    Dim str As String = gs.StringResult()
                    str = str.Trim()
                    ' Blank input leaves the name unchanged, so this prompt cannot clear a name
                    ' once it is set.
                    If str.Length > 0 Then
                      attrs.Path = CType(str, ModelContentName)
                      anchorName = str
                    End If
                  End If
                End If
              ElseIf result = Rhino.Input.GetResult.Cancel Then
                RecoverFromPrompt()
                Return
              ElseIf result = Rhino.Input.GetResult.[Nothing] Then
                Exit While
              End If
            End While

        End Select

        ' Latitude or longitude still unset after the loop is stored as 0.
        If Not attrs.Latitude.HasValue Then attrs.Latitude = 0
        If Not attrs.Longitude.HasValue Then attrs.Longitude = 0

        ' The undo record is taken before clearing, and every stored anchor is replaced by this
        ' single one.
        RecordPersistentDataEvent($"Set: {NickName}")
        Me.PersistentData.Clear()
        PersistentData.Append(DirectCast(attrs.ToModelData(), ModelEarthAnchorPoint))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)

        RecoverFromPrompt()

      End If
    End Sub

    ''' <summary>
    ''' Fills the list with every Rhino city and pre-selects each city whose name equals the Name of
    ''' any stored anchor. Every city is checked against every stored anchor. The change handler is
    ''' off during this so the selections do not trigger ListBox_SelectedIndexChanged, which would
    ''' clear and rebuild the stored data.
    ''' </summary>
    Private Sub RefreshList(listBox As Windows.Forms.ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      ' Cities() is used as the count of the indices that CityAt accepts.
      For index As Int32 = 0 To Rhino.Render.City.Cities() - 1
        listBox.Items.Add(Rhino.Render.City.CityAt(index))
      Next
      If PersistentData.Count > 0 Then
        Dim selected As New List(Of Rhino.Render.City)
        For Each item As Rhino.Render.City In listBox.Items
          For Each obj As ModelEarthAnchorPoint In PersistentData.AllData(True)
            If obj.Name = item.Name Then selected.Add(item)
          Next
        Next
        For Each item As Rhino.Render.City In selected : listBox.SelectedItems.Add(item) : Next
      End If
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Every selection change records its own undo event and rebuilds the data from the full
    ''' current selection. Each city becomes one anchor named after the city. An empty selection
    ''' leaves the parameter with no data.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As Windows.Forms.ListBox = TryCast(sender, Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        For Each item As Rhino.Render.City In listBox.SelectedItems
          Dim attr As New ModelEarthAnchorPoint.Attributes
          attr.Path = CType(item.Name, ModelContentName)
          attr.Latitude = item.Latitude
          attr.Longitude = item.Longitude
          PersistentData.Append(DirectCast(attr.ToModelData(), ModelEarthAnchorPoint))
        Next
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub

#End Region

  End Class

End Namespace
