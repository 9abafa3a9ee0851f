' Holds boolean values for a Grasshopper parameter. Raw Boolean input is wrapped as GH_Boolean,
' and values can be collected from the Rhino command line or set from the context menu. An
' optional Invert flag, toggled from the menu, flips every collected value after volatile data
' arrives, shows as a state tag, and is saved and loaded with the document. Menu clicks record an
' undo event before changing anything and then expire the solution, so new values and inversion
' take effect on the next solve.
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.Input
Imports Rhino.Geometry
Imports Rhino.Collections

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a boolean parameter component.
  ''' </summary>
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region "Properties"

#Region "Core properties"

    ''' <summary>
    ''' Initializes a new instance of the Param_Boolean class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Contains a collection of boolean values", "Params", "Primitive"))
    End Sub

#End Region

#Region "Casting"

    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean
    End Function

    ''' <summary>
    ''' Only a real Boolean is wrapped directly; returning Nothing reports that no direct wrap
    ''' applies to this input.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Boolean
      If TypeOf data Is Boolean Then Return New GH_Boolean(DirectCast(data, Boolean))
      Return Nothing
    End Function

#End Region

#Region "Prompting Heuristics"

    ''' <summary>
    ''' Boolean parameters cannot prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
      ' Returning cancel means a single-value prompt never yields data.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompts for a sequence of boolean values.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
      ' The list is replaced up front, so whatever the caller passed in is discarded even when the
      ' prompt ends in cancel.
      value = New List(Of GH_Boolean)()

      ' rc counts prompts shown, not values collected. It is incremented before each prompt and
      ' only picks the prompt text and decides whether an empty answer cancels.
      Dim rc As Integer = 0
      Do
        Dim go As Rhino.Input.Custom.GetOption = New Rhino.Input.Custom.GetOption

        ' Allowing an empty answer is what lets Enter finish the sequence.
        go.AcceptNothing(True)

        rc += 1
        If rc = 1 Then
          go.SetCommandPrompt("Specify first Boolean value.")
        ElseIf rc = 2 Then
          go.SetCommandPrompt("Specify second Boolean value or press Enter to accept.")
        ElseIf rc = 3 Then
          go.SetCommandPrompt("Specify third Boolean value or press Enter to accept.")
        ElseIf rc = 4 Then
          go.SetCommandPrompt("Specify fourth Bo.... ah you get the point by now.")
        Else
          go.SetCommandPrompt(String.Format("Specify Boolean value #{0} or press Enter to accept.", rc))
        End If

        go.AddOption("True")
        go.AddOption("False")

        ' Each pass asks once: an option adds a value and loops again, Enter ends the loop, and
        ' any other result cancels. For example, True, False, Enter runs three prompts and returns
        ' success with [True, False], while Enter on the first prompt returns cancel with an empty
        ' list.
        Select Case go.Get
          Case GetResult.Option
            ' Matching is on the English names of the options added above, so those strings must
            ' stay in step.
            Select Case go.Option.EnglishName
              Case "True"
                value.Add(New GH_Boolean(True))
              Case "False"
                value.Add(New GH_Boolean(False))
            End Select
          Case GetResult.Nothing
            If rc = 1 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
    End Function

#End Region

#Region "State tags"

    ''' <summary>
    ''' Inversion flag, read by OnVolatileDataCollected, StateTags, the menu and Write.
    ''' </summary>
    Private m_invert As Boolean = False
    Public Property Invert() As Boolean
      Get
        Return m_invert
      End Get
      Set(value As Boolean)
        m_invert = value
      End Set
    End Property

    ''' <summary>
    ''' Maps the m_invert flag to an Invert State tag.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        ' The invert tag is added on top of whatever tags the base reports.
        Dim list As GH_StateTagList = MyBase.StateTags
        If (m_invert) Then
          list.Add(New GH_StateTag_Invert)
        End If
        Return list
      End Get
    End Property

#End Region

#Region "Menu"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Boolean parameter"
      html.Description = "Represents a collection of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "info@studio.example"

      html.AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Boolean parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) values equal to zero are converted to False, non-zero values become True. Any other data-type is converted to a textual representation and subsequently fed through the system standard Boolean Parser routine. <BR> " & System.Environment.NewLine & "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Appends the Invert item to the context menu.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' Output parameters get no Invert item, although the base items are still appended.
      If Kind = GH_ParamKind.output Then Exit Sub

      ' The final argument sets the check mark from the current Invert state.
      Dim menu_invert As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Invert", AddressOf Me.Menu_InvertClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Invert)
      GH_DocumentObject.Menu_MoveItem(menu_invert, "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    Protected Sub Menu_InvertClick(sender As Object, e As EventArgs)
      ' The undo record is taken before the flag changes, so undo restores the previous state.
      RecordUndoEvent("Invert")
      Invert = (Not Invert)
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ' Recomputing is needed because inversion is applied only while volatile data is collected.
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Adds menu items to select one of 'true' or 'false'.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' A check mark is shown only when exactly one persistent value exists; with none or several,
      ' neither item is checked. For example, persistent data [True] checks "True" and leaves
      ' "False" unchecked.
      If PersistentDataCount = 1 Then
        GH_DocumentObject.Menu_AppendItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, Not PersistentData.DataItem(0).Value)
        GH_DocumentObject.Menu_AppendItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, PersistentData.DataItem(0).Value)
      Else
        GH_DocumentObject.Menu_AppendItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
        GH_DocumentObject.Menu_AppendItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
      End If
      Return item
    End Function
    ''' <summary>
    ''' 'true' or 'false' menu item click event handler.
    ''' </summary>
    Protected Sub Menu_SingleBooleanValueMouseClick(sender As Object, e As EventArgs)
      Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      RecordPersistentDataEvent("Set Boolean")

      ' Dispatch is on the item caption, which must match the captions created in
      ' Menu_CustomSingleValueItem. Either choice clears all persistent values and leaves exactly
      ' one.
      Select Case item.Text
        Case "False"
          PersistentData.Clear()
          PersistentData.Append(New GH_Boolean(False))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
        Case "True"
          PersistentData.Clear()
          PersistentData.Append(New GH_Boolean(True))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
      End Select

      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region "Solution"

    Protected Overrides Sub OnVolatileDataCollected()
      ' Without Invert set, the collected data is left as it is.
      If Not Invert Then Exit Sub

      ' Each item is replaced by a new GH_Boolean rather than changed, so the original instance
      ' stays unmodified; null slots stay null. For example, a branch {True, null, False} becomes
      ' {False, null, True}.
      For Each branch As List(Of GH_Boolean) In m_data.Branches
        For i As Integer = 0 To branch.Count - 1
          Dim current As GH_Boolean = branch(i)
          If current Is Nothing Then Continue For
          branch(i) = New GH_Boolean(Not current.Value)
        Next
      Next
    End Sub

#End Region

#Region "Convenience"

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Invert counts as an effect here, so removing effects also turns inversion off.
      m_invert = False
    End Sub

#End Region

#End Region

#Region "Id"

    ''' <summary>
    ''' Provides an Identifier for this component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property

#End Region

#Region "IO"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The key is written only when inversion is on; Read treats a missing key as off.
      If m_invert Then writer.SetBoolean("InvertBooleans", m_invert)
      Return rc
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)

      ' The flag is reset before the lookups so a file without either key loads as not inverted.
      ' Both keys are tried, and if both exist InvertBooleans wins because it is read last.
      m_invert = False
      reader.TryGetBoolean("NegateStream", m_invert)
      reader.TryGetBoolean("InvertBooleans", m_invert)

      Return rc
    End Function

#End Region

  End Class
End Namespace
