' Defines a Grasshopper persistent parameter for page settings. Its values are set manually either
' by picking a named paper size at the Rhino command line or by selecting sizes in a multi-select
' list in the context menu, and both paths need an active Rhino document. RefreshList fills that
' list with the fixed sizes and preselects the stored values. ListBox_SelectedIndexChanged writes
' each new selection back as the persistent data and recomputes. Plural prompting and the other
' manual menu entries are switched off.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Rhinoceros.Display.Params

    ''' <summary>
    ''' Both attributes reference the same identifier, one for input-side and one for output-side
    ''' autocomplete.
    ''' </summary>
    <ParameterAutoCompleteAttribute(GH_ParameterSide.Input, "{66d28d95-ae59-45da-b223-6f515f38c22f}")>
    <ParameterAutoCompleteAttribute(GH_ParameterSide.Output, "{66d28d95-ae59-45da-b223-6f515f38c22f}")>
    Public NotInheritable Class Param_PageSettings
        Inherits GH_PersistentParam(Of PageSettings)

        ''' <summary>
        ''' Fixed identifier under which the parameter is saved and looked up, so it has to stay the
        ''' same.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{60d6a0b1-8fa6-42f3-a51e-1fb40e3358b1}")
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ModelPageViewport_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Page Settings", "Page Settings", "Contains a collection of page setting properties", "Params", "Rhino"))
        End Sub

        ''' <summary>
        ''' Input is converted only when it is a PageSettings.Attributes instance; anything else
        ''' gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As PageSettings
            Return TryCast(data, PageSettings.Attributes)
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As PageSettings) As GH_GetterResult
            ' Needs an active Rhino document and cancels at once when there is none.
            If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

            ' okay is never set, so the loop ends only through a Return. An option result that
            ' matches no index below goes round and shows the prompt again.
            Dim okay As Boolean
            Do
                Dim line As New Rhino.Input.Custom.GetString
                line.SetCommandPrompt(String.Format("{0} Page Name", TypeName))
                ' Accepting nothing lets Enter end the prompt with no input. That result, like a
                ' typed name or Escape, falls to Case Else and cancels, so only the listed options
                ' produce a value.
                line.AcceptNothing(True)
                ' AddOption returns each option's index, kept here to recognise which option was
                ' picked below.
                Dim a0 As Integer = line.AddOption("A0")
                Dim a1 As Integer = line.AddOption("A1")
                Dim a2 As Integer = line.AddOption("A2")
                Dim a3 As Integer = line.AddOption("A3")
                Dim a4 As Integer = line.AddOption("A4")
                Dim a5 As Integer = line.AddOption("A5")
                Dim legal As Integer = line.AddOption("Legal")
                Dim letter As Integer = line.AddOption("Letter")
                Dim tabloid As Integer = line.AddOption("Tabloid")
                Dim ArchA As Integer = line.AddOption("ArchA")
                Dim ArchB As Integer = line.AddOption("ArchB")
                Dim ArchC As Integer = line.AddOption("ArchC")
                Dim ArchD As Integer = line.AddOption("ArchD")
                Dim ArchE As Integer = line.AddOption("ArchE")
                Dim ArchE1 As Integer = line.AddOption("ArchE1")

                Select Case line.Get()

                    Case Input.GetResult.Option
                        ' Each recognised option stores the matching predefined PageSettings and
                        ' returns success at once.
                        Select Case line.OptionIndex()
                            Case a0
                                value = PageSettings.A0
                                Return GH_GetterResult.success
                            Case a1
                                value = PageSettings.A1
                                Return GH_GetterResult.success
                            Case a2
                                value = PageSettings.A2
                                Return GH_GetterResult.success
                            Case a3
                                value = PageSettings.A3
                                Return GH_GetterResult.success
                            Case a4
                                value = PageSettings.A4
                                Return GH_GetterResult.success
                            Case a5
                                value = PageSettings.A5
                                Return GH_GetterResult.success
                            Case legal
                                value = PageSettings.Legal
                                Return GH_GetterResult.success
                            Case letter
                                value = PageSettings.Letter
                                Return GH_GetterResult.success
                            Case tabloid
                                value = PageSettings.Tabloid
                                Return GH_GetterResult.success
                            Case ArchA
                                value = PageSettings.ArchA
                                Return GH_GetterResult.success
                            Case ArchB
                                value = PageSettings.ArchB
                                Return GH_GetterResult.success
                            Case ArchC
                                value = PageSettings.ArchC
                                Return GH_GetterResult.success
                            Case ArchD
                                value = PageSettings.ArchD
                                Return GH_GetterResult.success
                            Case ArchE
                                value = PageSettings.ArchE
                                Return GH_GetterResult.success
                            Case ArchE1
                                value = PageSettings.ArchE1
                                Return GH_GetterResult.success
                        End Select

                    Case Else
                        Return GH_GetterResult.cancel
                End Select
            Loop While Not okay

        End Function

        ''' <summary>
        ''' Plural prompting is switched off, so several page settings can only be stored through
        ''' the menu list.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of PageSettings)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Builds a "Set Page Settings" item only when no source is wired in and a Rhino document
        ''' is active; otherwise it returns Nothing.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
                Dim item_root As New ToolStripMenuItem(String.Format("Set {0}", "Page Settings"))
                ' The list shows each entry's DisplayName, keeps insertion order and allows
                ' several selections, so more than one page setting can be stored. Its size is 150
                ' pixels times the UI scale, e.g. 225 at a scale of 1.5.
                Dim list_box As New ListBox() With {
                    .DisplayMember = "DisplayName",
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }
                AddHandler list_box.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
                GH_DocumentObject.Menu_AppendCustomItem(item_root.DropDown, list_box, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
                ' Called after the handler is attached; RefreshList detaches it while filling, so
                ' preselecting stored values does not rewrite the data.
                Me.RefreshList(list_box)

                Return item_root
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Fills the box with the same fifteen sizes offered at the command line, in the same
        ''' order, then marks the stored values as selected.
        ''' </summary>
        Private Sub RefreshList(box As ListBox)
            ' Detached during the rebuild because each programmatic selection would otherwise
            ' raise SelectedIndexChanged and rewrite the persistent data from a half-built
            ' selection.
            RemoveHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            box.BeginUpdate()
            box.Items.Clear()
            box.Items.Add(PageSettings.A0)
            box.Items.Add(PageSettings.A1)
            box.Items.Add(PageSettings.A2)
            box.Items.Add(PageSettings.A3)
            box.Items.Add(PageSettings.A4)
            box.Items.Add(PageSettings.A5)
            box.Items.Add(PageSettings.Legal)
            box.Items.Add(PageSettings.Letter)
            box.Items.Add(PageSettings.Tabloid)
            box.Items.Add(PageSettings.ArchA)
            box.Items.Add(PageSettings.ArchB)
            box.Items.Add(PageSettings.ArchC)
            box.Items.Add(PageSettings.ArchD)
            box.Items.Add(PageSettings.ArchE)
            box.Items.Add(PageSettings.ArchE1)

            ' Only stored items of type PageSettings are considered; adding each to SelectedItems
            ' marks the matching entry in the list.
            For Each pageSetting As PageSettings In PersistentData.OfType(Of PageSettings)()
                box.SelectedItems.Add(pageSetting)
            Next

            ' Pairs with BeginUpdate, so the box redraws once after all changes.
            box.EndUpdate()
            AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        End Sub
        ''' <summary>
        ''' Replaces the stored data with the whole current selection, in list order, on every
        ''' change, so deselecting everything leaves the parameter empty.
        ''' </summary>
        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim box As ListBox = TryCast(sender, ListBox)
            If box IsNot Nothing Then
                ' The undo record is labelled with the nickname and is taken before the data is
                ' cleared.
                RecordPersistentDataEvent($"Set: {NickName}")
                PersistentData.Clear()
                PersistentData.AppendRange(box.SelectedItems.OfType(Of PageSettings)())
                OnObjectChanged(GH_ObjectEventType.PersistentData)
                ' The null-conditional call skips clearing the reference table when the parameter
                ' has no document.
                OnPingDocument()?.ClearReferenceTable()
                ' Expires with recompute so downstream objects get the new page settings.
                ExpireSolution(True)
            End If
        End Sub
        ''' <summary>
        ''' Overridden with empty bodies, adding no menu entries of their own; the custom list item
        ''' above is the manual way to set data.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
    End Class
End Namespace
