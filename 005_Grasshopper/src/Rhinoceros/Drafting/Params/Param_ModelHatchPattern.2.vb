' A parameter that holds references to hatch patterns. It takes values in two ways. A command-line
' prompt looks up a single pattern name in the active Rhino document, or offers the built-in solid
' pattern. A list-box menu item shows the built-in default patterns together with the document's
' own patterns, and whatever the user selects replaces the parameter's persistent data. Both ways
' need an active document.
#If RHINO_SDK Then

Imports System.ComponentModel.Design
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Imports Rhino
Imports Rhino.FileIO
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

#End If

Namespace Grasshopper.Rhinoceros.Drafting.Params

#If RHINO_SDK Then

  Public NotInheritable Class Param_ModelHatchPattern : Inherits ModelContentParam(Of ModelHatchPattern)

    ''' <summary>
    ''' These defaults are offered in the menu list only when the document has no pattern with the
    ''' same name, so that a pattern is not listed twice.
    ''' </summary>
    Private Shared ReadOnly DefaultPatterns As ModelHatchPattern() = New ModelHatchPattern() {
      ModelHatchPattern.Solid,
      ModelHatchPattern.Hatch1,
      ModelHatchPattern.Hatch2,
      ModelHatchPattern.Hatch3,
      ModelHatchPattern.Dash,
      ModelHatchPattern.Grid,
      ModelHatchPattern.Grid60,
      ModelHatchPattern.Plus,
      ModelHatchPattern.Squares
    }

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{347F62F4-3C6E-4156-A92E-49CB5ADE89DC}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelHatchPattern_24x24
      End Get
    End Property


    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Hatch Pattern",
                                            "Hatch Pattern",
                                            "Contains a collection of model hatch patterns",
                                            "Params", "Rhino"))
    End Sub


    Protected Overrides Function PreferredCast(data As Object) As ModelHatchPattern
      Return ModelHatchPattern.Cast(data)
    End Function

    ''' <summary>
    ''' The prompt repeats until the user picks the solid option or types the name of a pattern in
    ''' the document. A name that is not found prints a message and prompts again. Any other result,
    ''' such as pressing Enter or Escape, leaves the loop and returns cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchPattern) As GH_GetterResult

      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Do
        Dim gs As New GetString

        ' The document's current pattern is offered as the default string.
        Dim current = doc.HatchPatterns(doc.HatchPatterns.CurrentHatchPatternIndex)
        If current IsNot Nothing Then gs.SetDefaultString(current.Name)

        gs.SetCommandPrompt($"{TypeName} Name")
        gs.AcceptNothing(True)

        Dim solid = gs.AddOption(HatchPattern.Defaults.Solid.Name)

        Select Case gs.Get
          Case GetResult.Option
            If gs.OptionIndex = solid Then
              value = ModelHatchPattern.Solid
              Return GH_GetterResult.success
            End If
          Case GetResult.String
            ' The name is matched against the document's patterns, and only the matching pattern's
            ' Id is stored in the value.
            Dim known = doc.HatchPatterns.FindName(gs.StringResult)
            If known IsNot Nothing Then
              value = New ModelHatchPattern(known.Id)
              Return GH_GetterResult.success
            End If
            RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not present on active Rhino document.")
          Case Else
            Exit Do
        End Select

      Loop

      Return GH_GetterResult.cancel

    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchPattern)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The list box is offered only on a parameter with no wired sources, because a selection here
    ''' replaces persistent data, and only when a document is open to list patterns from.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      'if this isn't the first input param, then there should be no menu entry for selecting preset values
      If SourceCount > 0 Then Return Nothing
      'set up a list box on a custom menu item only if there is an active Rhino document
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return Nothing

      Dim mainItem As New ToolStripMenuItem("Set Hatch Patterns")
      Dim patternList As New ListBox With {
        .DisplayMember = NameOf(ModelContent.DisplayName),
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }

      AddHandler patternList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      Menu_AppendCustomItem(mainItem.DropDown, patternList, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(patternList)
      Return mainItem

    End Function

    ''' <summary>
    ''' The handler is detached while the list is refilled and reselected, so that Clear, Add and
    ''' the reselection do not call ListBox_SelectedIndexChanged, which would overwrite persistent
    ''' data with a partial selection. This method requires an active document; the caller checks
    ''' for one first.
    ''' </summary>
    Private Sub RefreshList(patternList As ListBox)

      RemoveHandler patternList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      patternList.BeginUpdate()
      patternList.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc

      'add default pattern
      For Each pattern In DefaultPatterns
        If doc.HatchPatterns.FindName(pattern.Path) Is Nothing Then
          patternList.Items.Add(pattern)
        End If
      Next

      'add any unused patterns that are not part of a referenced file
      For Each pattern In doc.HatchPatterns
        If Not pattern.IsDeleted AndAlso Not pattern.IsReference Then
          Dim content As New ModelHatchPattern(pattern.Id)
          content.PullReference(doc)
          patternList.Items.Add(content)
        End If
      Next

      'select any values existing on this param
      For Each content In SelectedContent(patternList.Items.OfType(Of ModelHatchPattern)())
        patternList.SelectedItems.Add(content)
      Next

      patternList.EndUpdate()
      AddHandler patternList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' All selected items replace the persistent data in one step, and an undo record is saved
    ''' first. The document's reference table is then cleared and the solution expired, so the new
    ''' values are used.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim patternList = TryCast(sender, ListBox)
      If patternList Is Nothing Then Return
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(patternList.SelectedItems.OfType(Of ModelHatchPattern)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' There is no collection management for this parameter, so the manage-collection menu entry is
    ''' suppressed.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'there is no collections management capability for this class, so cancel out entirely
    End Sub

  End Class

#End If

End Namespace
