' Defines two persistent Grasshopper parameters for object drafting attributes: one holds linetype
' values and the other holds print widths. Each lets the user set values in two ways: a Rhino
' command-line prompt for a single value, or a multi-select list box in the parameter's context
' menu. RefreshList fills the list box and pre-selects the current persistent data while the
' change handler is detached. When the user then changes the selection, the handler replaces the
' persistent data with the selected items and expires the solution. The prompt needs an active
' Rhino document, and the menu also needs the parameter to have no wired sources.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI


Namespace Grasshopper.Rhinoceros.Drafting.Params

    ''' <summary>
    ''' Parameter whose persistent data are object linetype values: the fixed ByLayer, ByParent and
    ''' Continuous choices, or a linetype taken from the active document's table.
    ''' </summary>
    Public Class Param_ObjectDraftingLinetype
        Inherits GH_PersistentParam(Of GH_ObjectDraftingLinetype)

#Region "Properties"

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("8FF0C4B8-0798-49C0-8F2E-E726EDFE1B48")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' The two flags combined with Or place the parameter in the octonary panel
                ' section, inside a dropdown.
                Return GH_Exposure.octonary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DraftingLinetype_24x24
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Public constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Object Linetype", "Linetype", "Contains a collection of object linetypes", "Rhino", "Objects"))
        End Sub

        ''' <summary>
        ''' Conversion of incoming data is handed entirely to the value type's own PreferredCast.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLinetype
            Return GH_ObjectDraftingLinetype.PreferredCast(data)
        End Function

#Region "UI methods"

        ''' <summary>
        ''' Prompts on the Rhino command line until it gets a valid linetype or the user leaves.
        ''' Clicking an option maps to one of the three fixed values, and a typed name is matched
        ''' against the document. An unknown name prints a message and loops to ask again. Any other
        ''' getter result, such as escape, exits the loop and returns cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLinetype) As GH_GetterResult

            Dim doc = Instances.ActiveRhinoDoc

            If doc Is Nothing Then
                'There is no active Rhino document.
                Return GH_GetterResult.cancel
            End If

            Do While True

                ' A fresh getter is built on each pass, so the options and the default name (the
                ' document's current linetype) are added again every time the prompt repeats.
                Dim gs = New Rhino.Input.Custom.GetString()
                gs.SetDefaultString(doc.Linetypes.CurrentLinetype.Name)
                gs.SetCommandPrompt($"{TypeName} Name")
                gs.AcceptNothing(True)

                Dim li_ByLayer = gs.AddOption("ByLayer")
                Dim li_ByParent = gs.AddOption("ByParent")
                Dim li_Continuous = gs.AddOption("Continuous")

                Select Case gs.Get()

                    Case Rhino.Input.GetResult.Option

                        ' An option index that matches none of the three falls out of both Select
                        ' blocks, and the loop prompts again.
                        Select Case gs.OptionIndex()

                            Case li_ByLayer
                                value = GH_ObjectDraftingLinetype.Value.ByLayer
                                Return GH_GetterResult.success

                            Case li_ByParent
                                value = GH_ObjectDraftingLinetype.Value.ByParent
                                Return GH_GetterResult.success

                            Case li_Continuous
                                value = GH_ObjectDraftingLinetype.Value.Continuous
                                Return GH_GetterResult.success

                        End Select

                    Case Rhino.Input.GetResult.String

                        ' The continuous name is tested before the table lookup so that it maps to
                        ' the fixed Continuous value. For example, typing that name gives
                        ' Continuous, while typing the name of an existing table entry gives a
                        ' value wrapping that entry.
                        If doc.Linetypes.ContinuousLinetypeName = gs.StringResult() Then
                            value = GH_ObjectDraftingLinetype.Value.Continuous
                            Return GH_GetterResult.success
                        End If

                        ' Find gives a negative index when no linetype has that name, which leads
                        ' to the message below and another prompt.
                        Dim index = doc.Linetypes.Find(gs.StringResult())

                        If index >= 0 Then
                            Dim linetype = GH_ModelLinetype.FromIndex(doc, index)
                            value = New GH_ObjectDraftingLinetype.Value(linetype)
                            Return GH_GetterResult.success
                        End If

                        Rhino.RhinoApp.WriteLine($"{TypeName} '{gs.StringResult()}' is not present on active Rhino document.")

                    Case Else
                        Exit Do

                End Select

            Loop

            Return GH_GetterResult.cancel

        End Function

        ''' <summary>
        ''' Picking several linetypes from the command line is not offered; the plural prompt always
        ''' returns cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLinetype)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#End Region

#Region "UI and Menus"

        ''' <summary>
        ''' Offers the list-box menu only when the parameter has no wired sources and a Rhino
        ''' document is active; otherwise Nothing is returned and no item appears.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

            If (SourceCount = 0) AndAlso (Instances.ActiveRhinoDoc IsNot Nothing) Then

                Dim menu = New ToolStripMenuItem($"Set {"Linetypes"}")
                ' Sorted stays False so the three fixed values keep their places ahead of the
                ' name-sorted document linetypes. Width and height scale with the UI factor; for
                ' example, 150 at a scale of 1.5 gives 225 pixels.
                Dim liner = New ListBox() With {
                    .DisplayMember = "DisplayName",
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }

                ' The handler is attached here, then detached and re-attached inside RefreshList,
                ' so filling the list does not count as a user change.
                AddHandler liner.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
                Menu_AppendCustomItem(menu.DropDown, liner, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

                RefreshList(liner)

                Return menu

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Rebuilds the list from scratch and re-selects the current persistent data. The change
        ''' handler is detached meanwhile, so Clear and the pre-selection neither wipe the
        ''' persistent data nor start a new solution.
        ''' </summary>
        Private Sub RefreshList(listBox As ListBox)
            Dim doc = Instances.ActiveRhinoDoc
            If doc Is Nothing Then Return

            RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

            listBox.BeginUpdate()
            listBox.Items.Clear()

            'Add default values.
            listBox.Items.Add(CType(GH_ObjectDraftingLinetype.Value.ByLayer, GH_ObjectDraftingLinetype))
            listBox.Items.Add(CType(GH_ObjectDraftingLinetype.Value.ByParent, GH_ObjectDraftingLinetype))
            listBox.Items.Add(CType(GH_ObjectDraftingLinetype.Value.Continuous, GH_ObjectDraftingLinetype))

            'Add document values.
            For Each linetype As Rhino.DocObjects.Linetype In doc.Linetypes.
                OrderBy(Function(x As Rhino.DocObjects.Linetype) x.Name)

                ' Deleted linetypes and reference linetypes are left out of the list.
                If linetype.IsDeleted Then Continue For
                If linetype.IsReference Then Continue For

                ' Each entry is tied to the document by linetype Id and has its content pulled
                ' before it is wrapped as a list item.
                Dim doc_value = New GH_ModelLinetype(doc, linetype.Id)
                doc_value.PullContent()
                listBox.Items.Add(New GH_ObjectDraftingLinetype(doc_value))

            Next

            ' Adds each persistent value to the list selection, so the list opens showing what the
            ' parameter already holds.
            For Each selected In PersistentData.OfType(Of GH_ObjectDraftingLinetype)()

                listBox.SelectedItems.Add(selected)

            Next

            listBox.EndUpdate()
            AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        End Sub

        ''' <summary>
        ''' Runs on every selection change once the handler is attached. It records an undo event
        ''' first, so the previous data can be restored. It then replaces all persistent data with
        ''' the current selection, raises the persistent-data change and expires the solution so
        ''' downstream objects recompute. Deselecting everything leaves the parameter empty.
        ''' </summary>
        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

            Dim listBox = TryCast(sender, ListBox)
            If listBox Is Nothing Then Return

            Me.RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ObjectDraftingLinetype)())

            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)

        End Sub

        ''' <summary>
        ''' These empty overrides add no items at these menu points; in this menu, the list box is
        ''' the way to set values.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Parameter whose persistent data are object print widths: the fixed ByLayer, ByParent,
    ''' Default, Hairline and NoPrint values, or a number that is not negative.
    ''' </summary>
    Public Class Param_ObjectDraftingLineWidth
        Inherits GH_PersistentParam(Of GH_ObjectDraftingLineWidth)

#Region "Properties"

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("22149BE8-8A95-4018-AF41-050D03D5709B")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.octonary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Public constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Object Print Width", "Print Width", "Contains a collection of object print widths", "Rhino", "Objects"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLineWidth
            Return GH_ObjectDraftingLineWidth.PreferredCast(data)
        End Function

#Region "UI methods"

        ''' <summary>
        ''' Uses the same loop as the linetype prompt, but with a number getter and five fixed
        ''' options. A typed number is accepted when it is not below zero, so 0 and 0.35 pass, while
        ''' -0.5 prints a message and asks again. Any other getter result exits with cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLineWidth) As GH_GetterResult

            Dim doc = Instances.ActiveRhinoDoc

            If doc Is Nothing Then
                'There is no active Rhino document.
                Return GH_GetterResult.cancel
            End If

            Do While True

                Dim gn = New Rhino.Input.Custom.GetNumber()
                gn.SetCommandPrompt($"{TypeName}")

                Dim li_ByLayer = gn.AddOption("ByLayer")
                Dim li_ByParent = gn.AddOption("ByParent")
                Dim li_Default = gn.AddOption("Default")
                Dim li_Hairline = gn.AddOption("Hairline")
                Dim li_NoPrint = gn.AddOption("NoPrint")

                Select Case gn.Get()

                    Case Rhino.Input.GetResult.Option

                        Select Case gn.OptionIndex()

                            Case li_ByLayer
                                value = GH_ObjectDraftingLineWidth.Value.ByLayer
                                Return GH_GetterResult.success

                            Case li_ByParent
                                value = GH_ObjectDraftingLineWidth.Value.ByParent
                                Return GH_GetterResult.success

                            Case li_Default
                                value = GH_ObjectDraftingLineWidth.Value.Default
                                Return GH_GetterResult.success

                            Case li_Hairline
                                value = GH_ObjectDraftingLineWidth.Value.Hairline
                                Return GH_GetterResult.success

                            Case li_NoPrint
                                value = GH_ObjectDraftingLineWidth.Value.NoPrint
                                Return GH_GetterResult.success

                        End Select

                    ' The number is checked with Not (< 0.0) rather than >= 0.0; only values below
                    ' zero are refused here.
                    Case Rhino.Input.GetResult.Number

                        If Not (gn.Number() < 0.0) Then
                            value = New GH_ObjectDraftingLineWidth(gn.Number())
                            Return GH_GetterResult.success
                        End If

                        Rhino.RhinoApp.WriteLine($"{TypeName} '{gn.Number()}' is not valid on active Rhino document.")

                    Case Else
                        Exit Do

                End Select

            Loop

            Return GH_GetterResult.cancel

        End Function

        ''' <summary>
        ''' As with linetypes, only single values can be prompted for; the plural prompt always
        ''' cancels.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLineWidth)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

#End Region

#Region "UI and Menus"

        ''' <summary>
        ''' Uses the same conditions as the linetype menu: no wired sources and an active Rhino
        ''' document, or else Nothing.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

            If (SourceCount = 0) AndAlso (Instances.ActiveRhinoDoc IsNot Nothing) Then

                Dim menu = New ToolStripMenuItem($"Set {"Print Widths"}")
                Dim listr = New ListBox() With {
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }

                AddHandler listr.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
                Menu_AppendCustomItem(menu.DropDown, listr, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

                RefreshList(listr)

                Return menu

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Unlike the linetype list, this one reads nothing from the document. It holds the fixed
        ''' values, then a preset series of widths in ascending order from 0.13 to 2.0, then NoPrint
        ''' last. DisplayMember names the item property the list shows and is set here rather than
        ''' when the list box is created.
        ''' </summary>
        Private Sub RefreshList(listBox As ListBox)

            RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

            listBox.BeginUpdate()
            listBox.DisplayMember = "DisplayName"
            listBox.Items.Clear()

            'Add standard values.
            listBox.Items.Add(CType(GH_ObjectDraftingLineWidth.Value.ByLayer, GH_ObjectDraftingLineWidth))
            listBox.Items.Add(CType(GH_ObjectDraftingLineWidth.Value.ByParent, GH_ObjectDraftingLineWidth))
            listBox.Items.Add(CType(GH_ObjectDraftingLineWidth.Value.Default, GH_ObjectDraftingLineWidth))
            listBox.Items.Add(CType(GH_ObjectDraftingLineWidth.Value.Hairline, GH_ObjectDraftingLineWidth))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.13))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.18))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.25))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.3))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.35))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.5))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.6))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.7))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.8))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(0.9))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(1.0))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(1.2))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(1.4))
            listBox.Items.Add(New GH_ObjectDraftingLineWidth(2.0))
            listBox.Items.Add(CType(GH_ObjectDraftingLineWidth.Value.NoPrint, GH_ObjectDraftingLineWidth))

            ' Pre-selects the current persistent widths with the handler still detached, so this
            ' does not write back to the data.
            For Each selected In PersistentData.OfType(Of GH_ObjectDraftingLineWidth)()

                listBox.SelectedItems.Add(selected)

            Next

            listBox.EndUpdate()
            AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        End Sub

        ''' <summary>
        ''' Follows the same pattern as the linetype handler: record undo, replace the data with the
        ''' selection, notify, then expire the solution.
        ''' </summary>
        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

            Dim listBox = TryCast(sender, ListBox)
            If listBox Is Nothing Then Return

            Me.RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ObjectDraftingLineWidth)())

            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)

        End Sub

        ''' <summary>
        ''' These empty overrides add no items at these menu points, leaving the list box as the
        ''' menu's way to set widths.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub

#End Region

    End Class

End Namespace
