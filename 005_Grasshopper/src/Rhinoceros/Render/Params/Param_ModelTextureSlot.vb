' A hidden Grasshopper parameter that stores texture slot values and lets the user set one slot
' interactively from the Rhino command line. Prompt_Singular starts from the first stored slot, or
' from built-in defaults when none is stored. It then loops over a set of options, each of which
' edits a local display value and an attribute set taken from that slot. Pressing Enter builds a
' new slot from those attributes, and Escape cancels. Prompting for several values always cancels,
' the extra prompt and collection menu items are left empty, and incoming data is converted by
' ModelTextureSlot.Cast.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render
Imports Rhino.UI

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{855d8c95-f10a-490f-8887-98162f4759e4}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{855d8c95-f10a-490f-8887-98162f4759e4}")>
  Public Class Param_ModelTextureSlot
    Inherits GH_PersistentParam(Of ModelTextureSlot)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{aed72828-73ed-47d7-b4e5-0839270c3f9e}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextureSlot_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Texture Slot", "Texture Slot", "Texture slot used in material definitions", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelTextureSlot
      Return ModelTextureSlot.Cast(data)
    End Function


    ''' <summary>
    ''' A Rhino document must be open because the Texture option searches that document's render
    ''' content by name; without one the prompt cancels before any stored data is touched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelTextureSlot) As GH_GetterResult
      Dim rhinoDoc As RhinoDoc = Instances.ActiveRhinoDoc
      If rhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      Dim texture_slot As New ModelTextureSlot
      ' Only the first stored slot seeds the prompt, even if more than one is stored; with none, a
      ' new empty slot is used.
      If Enumerable.Count(Of ModelTextureSlot)(Me.PersistentData) > 0 Then
        texture_slot = Enumerable.FirstOrDefault(Of ModelTextureSlot)(Me.PersistentData)
      End If
      ' The stored data is cleared before the loop begins, so it no longer holds the seed slot
      ' when the prompt ends by either Enter or Escape.
      Me.PersistentData.Clear()

      Dim go = New GetOption
      go.SetCommandPrompt("Texture Slot. Press Enter to accept")
      go.AcceptNothing(True)

      ' Edits go into these attributes; the locals below only feed option labels and prompt
      ' defaults.
      Dim texture_slot_attributes = texture_slot.ToAttributes()

      ' Defaults for missing values are display-only: a slot with no Number shows 0 but keeps
      ' Number unset unless the user enters one.
      Dim texture_slot_number As Double = 0.0
      If texture_slot.Number.HasValue Then
        texture_slot_number = texture_slot.Number.Value
      End If

      Dim texture_slot_color As Color = Color.White
      If texture_slot.Color.HasValue Then
        texture_slot_color = texture_slot.Color.Value.AsSystemColor()
      End If

      Dim texture_slot_texture = New ModelRenderTexture()
      If texture_slot.Texture IsNot Nothing Then
        texture_slot_texture = texture_slot.Texture
      End If

      Dim texture_slot_enabled = True
      If texture_slot.Enabled.HasValue Then
        texture_slot_enabled = texture_slot.Enabled.Value
      End If

      Dim texture_slot_amount = 1.0
      If texture_slot.Amount.HasValue Then
        texture_slot_amount = texture_slot.Amount.Value
      End If

      While True
        ' Options are cleared and added again on every pass so each label shows the latest value;
        ' the indices are read afresh each time.
        go.ClearCommandOptions()
        Dim number_index = go.AddOption("Number", GH_Format.FormatDouble(texture_slot_number))
        Dim color_index = go.AddOption("Color", GH_Format.FormatColour(texture_slot_color))
        Dim texture_index = go.AddOption("Texture", texture_slot_texture.Name)
        Dim enabled_index = go.AddOption("Enabled", GH_Format.FormatBoolean(texture_slot_enabled))
        Dim amount_index = go.AddOption("Amount", GH_Format.FormatDouble(texture_slot_amount))

        Dim option_result As GetResult = go.Get()
        If option_result = GetResult.Option Then
          Dim option_value = go.Option()
          If option_value.Index = number_index Then
            Dim gn = New GetNumber()
            gn.SetCommandPrompt("Number Value [0.0 to 1.0]")
            gn.AcceptNothing(True)
            gn.SetDefaultNumber(texture_slot_number)
            gn.Get()
            Select Case gn.Result()
              Case GetResult.Cancel
              Case GetResult.Nothing
              Case GetResult.Number
                ' Out-of-range input is clamped, so -0.2 is stored as 0 and 1.5 is stored as 1;
                ' Escape or Enter leaves the number unchanged.
                texture_slot_number = RhinoMath.Clamp(gn.Number(), 0.0, 1.0)
                texture_slot_attributes.Number = texture_slot_number
            End Select

          ElseIf option_value.Index = color_index Then
            Dim gs As New GetString()
            gs.SetCommandPrompt("Color")
            gs.AcceptNothing(True)
            gs.SetDefaultString(GH_Format.FormatColour(texture_slot_color))
            Dim _getResult = gs.Get()
            Select Case _getResult
              Case GetResult.Cancel
              Case GetResult.Nothing
              Case GetResult.String
                ' Three comma-separated bytes give an opaque RGB colour ("255,0,0"), and four give
                ' the alpha first ("128,255,0,0"). Any other input, including an out-of-range
                ' value such as "300,0,0", is looked up as a known colour name such as "Red".
                Dim components As String() = gs.StringResult().Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim r, g, b As Byte
                Dim a As Byte = 255

                If components.Length = 3 AndAlso Byte.TryParse(components(0), r) AndAlso Byte.TryParse(components(1), g) AndAlso Byte.TryParse(components(2), b) Then
                  texture_slot_color = Color.FromArgb(r, g, b)

                ElseIf components.Length = 4 AndAlso Byte.TryParse(components(0), r) AndAlso Byte.TryParse(components(1), g) AndAlso Byte.TryParse(components(2), b) AndAlso Byte.TryParse(components(3), a) Then
                  texture_slot_color = Color.FromArgb(a, r, g, b)

                Else
                  Dim c As Color = Color.FromName(gs.StringResult())
                  If c.IsKnownColor Then
                    texture_slot_color = c
                  Else
                    RhinoApp.WriteLine($"'{gs.StringResult()}' is not a valid colour.")
                  End If

                End If

                ' This also runs when the name is unknown, in which case it writes the unchanged
                ' previous colour back into the attributes.
                texture_slot_attributes.Color = New Color4f(texture_slot_color)
            End Select

          ElseIf option_value.Index = texture_index Then
            Dim gs As New GetString()
            gs.SetCommandPrompt("Texture Name")
            gs.AcceptNothing(True)
            gs.SetDefaultString(texture_slot_texture.Name)
            Dim _getResult = gs.Get()
            Select Case _getResult
              Case GetResult.Cancel
              Case GetResult.Nothing
              Case GetResult.String
                Dim found As Boolean = False
                ' Collects the child textures of every render material, environment and texture in
                ' the document and sorts them by name. The first exact match on the trimmed input
                ' wins, so when names are duplicated the earliest in sort order is used.
                For Each texture As RenderTexture In Enumerable.OrderBy(Of RenderTexture, String)(Enumerable.Concat(Of RenderTexture)(Enumerable.Concat(Of RenderTexture)(Enumerable.SelectMany(Of RenderMaterial, RenderTexture)(rhinoDoc.RenderMaterials, Function(x As RenderMaterial) Param_ModelRenderTexture.GetChildTextures(CType(x, RenderContent))), Enumerable.SelectMany(Of RenderEnvironment, RenderTexture)(rhinoDoc.RenderEnvironments, Function(x As RenderEnvironment) Param_ModelRenderTexture.GetChildTextures(CType(x, RenderContent)))), Enumerable.SelectMany(Of RenderTexture, RenderTexture)(rhinoDoc.RenderTextures, Function(x As RenderTexture) Param_ModelRenderTexture.GetChildTextures(CType(x, RenderContent)))), Function(x As RenderTexture) CType(x, RenderContent).Name)
                  If gs.StringResult().Trim() = texture.Name Then
                    texture_slot_texture = New ModelRenderTexture(texture)
                    found = True
                    Exit For
                  End If
                Next
                ' When no texture matches, the previous texture stays in place and is still
                ' written to the attributes below. If the slot had no texture, that is an empty
                ' ModelRenderTexture.
                If Not found Then
                  RhinoApp.WriteLine($"'{gs.StringResult()}' texture was not found.")
                End If
                texture_slot_attributes.Texture = texture_slot_texture
            End Select

          ElseIf option_value.Index = enabled_index Then
            Dim gs As New GetString()
            gs.SetCommandPrompt("Texture Enabled")
            gs.AcceptNothing(True)
            gs.SetDefaultString(GH_Format.FormatBoolean(texture_slot_enabled))
            Select Case gs.Get()
              Case GetResult.Cancel
              Case GetResult.Nothing
              Case GetResult.String
                Dim parsed_enabled As Boolean
                ' Boolean.TryParse accepts only "True" or "False" in any letter case; anything
                ' else is reported and leaves the flag unchanged.
                Dim success = Boolean.TryParse(gs.StringResult(), parsed_enabled)
                If Not success Then
                  RhinoApp.WriteLine($"Failed to convert '{gs.StringResult()}' to a boolean value.")
                Else
                  texture_slot_enabled = parsed_enabled
                  texture_slot_attributes.Enabled = texture_slot_enabled
                End If
            End Select

          ElseIf option_value.Index = amount_index Then
            Dim gn As New GetNumber()
            gn.SetCommandPrompt("Texture Amount [0.0 to 100.0]")
            gn.AcceptNothing(True)
            gn.SetDefaultNumber(texture_slot_amount)
            gn.Get()
            Select Case gn.Result
              Case GetResult.Cancel
              Case GetResult.Nothing
              Case GetResult.Number
                ' Amount uses a wider range than Number, so 150 is stored as 100.
                texture_slot_amount = RhinoMath.Clamp(gn.Number(), 0.0, 100.0)
                texture_slot_attributes.Amount = texture_slot_amount
            End Select

          End If
        ElseIf option_result = GetResult.Nothing Then
          Exit While
        ElseIf option_result = GetResult.Cancel Then
          ' Escape returns without assigning value, so no slot is produced.
          Return GH_GetterResult.cancel
        End If
      End While

      ' The result is built only from the attributes, so values that were shown but never edited
      ' keep whatever state ToAttributes gave them.
      value = New ModelTextureSlot(texture_slot_attributes)
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelTextureSlot)) As GH_GetterResult
      ' Prompting for several slots is not offered and always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
