' Defines a persistent Grasshopper parameter that holds model print widths and offers two ways to
' set them. The command-line prompt takes a single width: either a non-negative number or one of
' three options that each store a fixed value. The right-click menu offers a multi-select list of
' seventeen preset widths. Changing the list selection replaces the whole persistent collection
' with the selected presets and expires the solution. Plural prompting, the single-value prompt
' menu entry and the collection manager are all switched off here.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Drafting.Params
    ' A preset class to handle the selection from the list of all print widths in the document.
    Public NotInheritable Class Param_ModelLineWidth
        Inherits GH_PersistentParam(Of ModelLineWidth)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("FC8387C3-CC00-4D2D-B3F8-4F2BFA894D6D")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ModelLineWidth_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Params", "Rhino"))
        End Sub

        ''' <summary>
        ''' Only a GH_Number converts here, and its value becomes the width, so a number input of
        ''' 0.25 yields a 0.25 width; any other input gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As ModelLineWidth
            Dim tmp As GH_Number = TryCast(data, GH_Number)

            If tmp IsNot Nothing Then
                Return New ModelLineWidth(tmp.Value)
            End If

            Return Nothing
        End Function

        Protected Overrides Function InstantiateT() As ModelLineWidth
            Return New ModelLineWidth()
        End Function

        ''' <summary>
        ''' Loops until the user picks an option, enters an accepted number, or cancels, building a
        ''' fresh GetNumber on each pass. The result is written into the Value of the passed
        ''' instance rather than replacing it.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As ModelLineWidth) As GH_GetterResult
            If Instances.ActiveRhinoDoc Is Nothing Then
                Return GH_GetterResult.cancel
            End If

            Dim gn As GetNumber
            Dim idCustom, idNoPrint, idDefault As Integer

            Do
                gn = New GetNumber()

                gn.SetCommandPrompt($"{TypeName}")

                ' Each option stores a fixed width: Default stores 0.0, Hairline 0.0001 and
                ' NoPrint -1.0. All three values also appear among the presets in RefreshList.
                idDefault = gn.AddOption("Default")
                idCustom = gn.AddOption("Hairline")
                idNoPrint = gn.AddOption("NoPrint")

                Select Case gn.Get()
                    Case GetResult.Option
                        ' An option index that matches none of the three falls out of this Select,
                        ' and the loop prompts again.
                        Select Case gn.OptionIndex()
                            Case idDefault
                                value.Value = 0.0
                                Return GH_GetterResult.success
                            Case idCustom
                                value.Value = 0.0001
                                Return GH_GetterResult.success
                            Case idNoPrint
                                value.Value = -1.0
                                Return GH_GetterResult.success
                        End Select

                    Case GetResult.Number
                        ' Typed numbers must be zero or more, so -1 can only be reached through
                        ' the NoPrint option. A rejected entry prints a message and re-prompts.
                        ' Zero is accepted and equals the Default value.
                        If gn.Number() < 0 Then
                            ' Expected positive number
                            RhinoApp.WriteLine($"{TypeName} '{gn.Number()}' is not valid on active Rhino document.")
                            Continue Do
                        End If

                        value.Value = gn.Number()
                        Return GH_GetterResult.success

                    Case Else
                        Return GH_GetterResult.cancel
                End Select
            Loop
        End Function

        ''' <summary>
        ''' Several widths cannot be entered from the command line; the list menu is where multiple
        ''' values are set.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLineWidth)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            ' The list only appears for a parameter with no wired sources while a Rhino document
            ' is active.
            If SourceCount > 0 Then Return Nothing
            If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

            Dim menu_citem = New ToolStripMenuItem("Set Print Widths")

            ' MultiExtended allows Shift and Ctrl multi-selection. Sorted stays off so the presets
            ' keep the order they are added in, with -1 last. The size follows the UI scale, for
            ' example 150 px at a scale of 1.0 and 300 px at 2.0.
            Dim lbx As ListBox = New ListBox() With
                {
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }

            AddHandler lbx.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            GH_DocumentObject.Menu_AppendCustomItem(menu_citem.DropDown, lbx, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

            ' The handler is already attached at this point; RefreshList detaches it while
            ' populating and reattaches it afterwards.
            RefreshList(lbx)

            Return menu_citem
        End Function

        ' Refresh the contents of the list box
        Private Sub RefreshList(ByVal targetList As ListBox)
            ' Detaching first stops the preset loading and reselection below from firing
            ' ListBox_SelectedIndexChanged, which would otherwise clear and rewrite persistent
            ' data and expire the solution mid-fill.
            RemoveHandler targetList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

            targetList.BeginUpdate()

            ' Seventeen fixed presets: the two option values 0.0 and 0.0001, fourteen widths from
            ' 0.13 to 2.0, and the NoPrint value -1.0.
            targetList.Items.Clear()

            targetList.Items.Add(New ModelLineWidth(0.0))
            targetList.Items.Add(New ModelLineWidth(0.0001))
            targetList.Items.Add(New ModelLineWidth(0.13))
            targetList.Items.Add(New ModelLineWidth(0.18))
            targetList.Items.Add(New ModelLineWidth(0.25))
            targetList.Items.Add(New ModelLineWidth(0.3))
            targetList.Items.Add(New ModelLineWidth(0.35))
            targetList.Items.Add(New ModelLineWidth(0.5))
            targetList.Items.Add(New ModelLineWidth(0.6))
            targetList.Items.Add(New ModelLineWidth(0.7))
            targetList.Items.Add(New ModelLineWidth(0.8))
            targetList.Items.Add(New ModelLineWidth(0.9))
            targetList.Items.Add(New ModelLineWidth(1.0))
            targetList.Items.Add(New ModelLineWidth(1.2))
            targetList.Items.Add(New ModelLineWidth(1.4))
            targetList.Items.Add(New ModelLineWidth(2.0))
            targetList.Items.Add(New ModelLineWidth(-1.0))

            ' Marks the current persistent widths as selected; this relies on the list finding
            ' each stored width among its items.
            For Each width As ModelLineWidth In PersistentData.OfType(Of ModelLineWidth)()
                targetList.SelectedItems.Add(width)
            Next width

            targetList.EndUpdate()

            ' Reattached only after EndUpdate, so only later user clicks write data.
            AddHandler targetList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        End Sub

        ' Set Print Width when an item is selected in the list
        Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Replaces the persistent collection with exactly the selected presets, in list order;
            ' an empty selection leaves the collection empty.
            Dim lbx As ListBox = TryCast(sender, ListBox)

            If lbx IsNot Nothing Then
                ' Recorded before clearing, so undo restores the previous widths.
                RecordPersistentDataEvent($"Set: {NickName}")
                Me.PersistentData.Clear()
                Me.PersistentData.AppendRange(lbx.SelectedItems.OfType(Of ModelLineWidth)())
                OnObjectChanged(GH_ObjectEventType.PersistentData)
                ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' This empty override, like Menu_AppendManageCollection below, suppresses the
        ''' corresponding base menu entry.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub
    End Class
End Namespace
