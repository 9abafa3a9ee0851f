' Defines a persistent True/False parameter with an optional Invert modifier. Values arrive
' through the PreferredCast shortcut for raw Booleans, through a hand-built command-line loop that
' asks for one value per prompt, or through menu items that replace the persistent data with a
' single value. The m_invert flag is the shared state. It is toggled from the menu and applied to
' the collected data in OnVolatileDataCollected. It is also shown as a state tag, cleared by
' RemoveEffects, and saved and loaded with the file.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper.Kernel.Types

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Boolean (True/False) parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{A8B97322-2D53-47cd-905E-B932C3CCD74E}")>
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_Boolean"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean", "Bool", "Contains a collection of boolean values", "Params", "Primitive"))
    End Sub
#End Region

#Region "Value Getters"
    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean()
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Boolean
      ' Only a boxed Boolean takes this shortcut; any other input gets Nothing, meaning the
      ' shortcut does not apply.
      If TypeOf data Is Boolean Then Return New GH_Boolean(CBool(data))
      Return Nothing
    End Function
    ''' <summary>
    ''' There is no single-value prompt; asking for one value always reports cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
      ' Rhino is missing a boolean getter, so we'll have to do it ourselves here.
      value = New List(Of GH_Boolean)()

      Dim rc As GH_GetterResult = GH_GetterResult.cancel
      ' Counts the prompts shown, including the one the user ends with Enter; it picks the prompt
      ' wording and decides the final result.
      Dim n_getters As Integer = 0
      Do
        Dim go As New GetOption()
        ' Allows pressing Enter without choosing an option, which is the only way the loop ends
        ' normally.
        go.AcceptNothing(True)

        n_getters += 1
        If n_getters = 1 Then
          go.SetCommandPrompt("Specify first Boolean value.")
        ElseIf n_getters = 2 Then
          go.SetCommandPrompt("Specify second Boolean value or press Enter to accept.")
        ElseIf n_getters = 3 Then
          go.SetCommandPrompt("Specify third Boolean value or press Enter to accept.")
        ElseIf n_getters = 4 Then
          go.SetCommandPrompt("Specify fourth Bo.... ah you get the point by now.")
        Else
          go.SetCommandPrompt(String.Format("Specify Boolean value #{0} or press Enter to accept.", n_getters))
        End If

        go.AddOption("True")
        go.AddOption("False")

        ' Enter ends the loop, and choosing True or False appends that value and prompts again.
        ' Any other outcome, such as Escape, returns cancel at once, even if values were already
        ' chosen.
        Select Case go.[Get]()
          Case GetResult.Nothing
            Exit Do

          Case GetResult.Option
            Select Case go.Option().EnglishName
              Case "True"
                value.Add(New GH_Boolean(True))

              Case "False"
                value.Add(New GH_Boolean(False))
            End Select

          Case Else
            rc = GH_GetterResult.cancel
            Return rc
        End Select
      Loop

      ' Enter on the very first prompt leaves n_getters at 1 with no values, which is a cancel.
      ' Example: True, False, Enter shows three prompts, so n_getters is 3 and the result is
      ' success with two values.
      If n_getters = 1 Then
        rc = GH_GetterResult.cancel
      Else
        rc = GH_GetterResult.success
      End If

      Return rc
    End Function
#End Region

#Region "Menu Creation"
    ''' <summary>
    ''' When set, every non-null collected value is negated; it is toggled from the menu, saved as
    ''' InvertBooleans and reset by RemoveEffects.
    ''' </summary>
    Private m_invert As Boolean = False
    Public Property Invert As Boolean
      Get
        Return m_invert
      End Get
      Set(ByVal value As Boolean)
        m_invert = value
      End Set
    End Property
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' Adds an Invert tag to the inherited tags only while inversion is on.
        Dim list As GH_StateTagList = MyBase.StateTags
        If (m_invert = True) Then
          Dim tag As New GH_StateTag_Invert()
          list.Add(tag)
        End If
        Return list
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim str As New GH_HtmlFormatter(Me)
      str.Title = "Boolean parameter"
      str.Description = "Represents a collection of Boolean (True/False) values. Boolean parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      str.ContactURI = "https://discourse.teltera.com/"

      str.AddRemark("Boolean values that pass through this parameter can be inverted on the fly by checking the 'Invert' option in the parameter menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      str.AddRemark("Boolean parameters accept data in multiple formats. " +
          "When confronted with numeric data (both integer types and floating point types) values equal to zero are converted to False, non-zero values become True. " +
          "Any other data-type is converted to a textual representation and subsequently fed through the system standard Boolean Parser routine. " + "<BR> " + System.Environment.NewLine +
          "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return str.HtmlFormat()
    End Function

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The Invert item is added only for parameters that are not outputs, and it is repositioned
      ' relative to the items named Simplify, Graft, Flatten and Reverse.
      If Me.Kind <> GH_ParamKind.output Then
        GH_DocumentObject.Menu_MoveItem(GH_DocumentObject.Menu_AppendItem(menu, "Invert", New EventHandler(AddressOf Me.Menu_InvertClick), My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Me.Invert), "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub

    Protected Sub Menu_InvertClick(ByVal sender As Object, ByVal e As EventArgs)
      ' Undo is recorded before the flag flips so the previous state can be restored. On an output
      ' the owner is also expired, so it produces fresh data to be inverted before the solution is
      ' recomputed.
      RecordUndoEvent("Invert")
      Invert = Not Invert
      If Kind = Grasshopper.Kernel.GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' With exactly one persistent value, the matching item is shown checked; otherwise both
      ' items are unchecked.
      If (PersistentDataCount = 1) Then

        GH_DocumentObject.Menu_AppendItem(menuItem.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, Not PersistentData(0).Value)
        GH_DocumentObject.Menu_AppendItem(menuItem.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, PersistentData(0).Value)
      Else
        GH_DocumentObject.Menu_AppendItem(menuItem.DropDown, "False", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, False)
        GH_DocumentObject.Menu_AppendItem(menuItem.DropDown, "True", AddressOf Me.Menu_SingleBooleanValueMouseClick, True, False)
      End If

      Return menuItem
    End Function
    Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As EventArgs)
      Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

      ' Undo is recorded first. Either choice then clears all persistent data, stores a single
      ' value and raises a persistent-data change. Other text leaves the data untouched, but the
      ' solution is still expired.
      RecordPersistentDataEvent("Set Boolean")

      Select Case item.Text
        Case "False"
          MyBase.PersistentData.Clear()
          MyBase.PersistentData.Append(New GH_Boolean(False))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
        Case "True"
          MyBase.PersistentData.Clear()
          MyBase.PersistentData.Append(New GH_Boolean(True))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
      End Select
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      ' Adds a source item for the object registered under the same identifier as the first input
      ' autocomplete entry; the proxy is kept in the item's Tag.
      Dim proxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}"))
      GH_DocumentObject.Menu_AppendItem(menu, proxy.Desc.Name, AddressOf Menu_AppendConnectSource, proxy.Icon).Tag = proxy
    End Sub

    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      ' The new toggle takes this parameter's name as its nickname, and the name is set again
      ' after a successful connection.
      Dim toggle = New Kernel.Special.GH_BooleanToggle With {
        .NickName = Name
        }

      ' With exactly one volatile value, the toggle is seeded from it, falling back to False when
      ' that item is not a GH_Boolean.
      If (VolatileDataCount = 1) Then
        toggle.Value = If(VolatileData.AllData(True).OfType(Of GH_Boolean).FirstOrDefault()?.Value, False)
      End If

      If (ConnectNewObject(toggle)) Then
        toggle.NickName = Name
        ' Expiring the freshly connected toggle makes it push its value into the solution.
        toggle.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Runs after collection and replaces each non-null item in place with a negated copy; null
    ''' entries stay null, so branch lengths and indices are kept. Example: {True, Null, False}
    ''' becomes {False, Null, True}.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If (Me.m_invert) Then
        For Each branch As List(Of GH_Boolean) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            If (branch(i) IsNot Nothing) Then
              branch(i) = New GH_Boolean(Not branch(i).Value)
            End If
          Next
        Next
      End If
    End Sub

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clears the Invert modifier along with the inherited effects.
      m_invert = False
    End Sub

#End Region

#Region "IO & GUID"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Dim result As Boolean = MyBase.Write(writer)
      ' The key is written only while inversion is on, so its absence on reading means False.
      If (Not (Me.m_invert = False)) Then
        writer.SetBoolean("InvertBooleans", Me.m_invert)
      End If
      Return result
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim result As Boolean = MyBase.Read(reader)
      ' Reset before reading so a missing key gives False; NegateStream is read first and
      ' InvertBooleans second, so when both exist the latter wins.
      m_invert = False
      reader.TryGetBoolean("NegateStream", m_invert)
      reader.TryGetBoolean("InvertBooleans", m_invert)
      Return result
    End Function

#End Region

  End Class
End Namespace
