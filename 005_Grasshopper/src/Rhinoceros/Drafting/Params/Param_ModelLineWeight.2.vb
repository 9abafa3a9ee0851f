Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Rhinoceros.Drafting.Params

    ''' <summary>
    ''' Represents a Rhino model print width parameter.
    ''' </summary>
    Public Class Param_ModelLineWeight
        Inherits GH_PersistentParam(Of GH_ModelLineWeight)

#Region " Component Object "

        ''' <summary>
        ''' Gets the unique ID for this parameter.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions refer to this parameter by this ID, so it must not change.
                Return New Guid("{FC8387C3-CC00-4D2D-B3F8-4F2BFA894D6D}")
            End Get
        End Property

        ''' <summary>
        ''' Gets the exposure of this parameter.
        ''' This parameter is hidden.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

#End Region

#Region " Component Icon "

        ''' <summary>
        ''' Provides an Icon for the component.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
            End Get
        End Property

#End Region

#Region " Component Constructor "

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_ModelLineWeight" /> class.
        ''' </summary>
        Sub New()
            MyBase.New(New GH_InstanceDescription("Model Print Width", "Print Width", "Contains a collection of model print widths", "Rhino", "Objects"))
        End Sub

#End Region

#Region " Optional Functions "

        ''' <summary>
        ''' Cast an object to a <see cref="GH_ModelLineWeight" /> instance.
        ''' </summary>
        ''' <param name="data">Data to cast.</param>
        ''' <returns>New print width instance on success, Nothing on error.</returns>
        Protected Overrides Function PreferredCast(data As Object) As GH_ModelLineWeight
            ' Only numbers convert, taken as a width without range checks; any other type returns
            ' Nothing.
            Dim Number As GH_Number = TryCast(data, GH_Number)

            If (Number IsNot Nothing) Then
                Return New GH_ModelLineWeight(Number.Value)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Constructs a new data object using this parameter's icon and nickname.
        ''' </summary>
        ''' <returns>A new default print width instance.</returns>
        Protected Overrides Function InstantiateT() As GH_ModelLineWeight
            Return New GH_ModelLineWeight()
        End Function

#End Region

#Region " Input Methods "

        ''' <summary>
        ''' This method will be called whenever the user requests a Graphical User Interface component
        ''' from the menu. For most parameters this will be a value field. For some complex data types
        ''' this can be a dedicated UI component.
        ''' </summary>
        ''' <param name="value">Value to be modified.</param>
        ''' <returns></returns>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLineWeight) As GH_GetterResult
            If (Instances.ActiveRhinoDoc Is Nothing) Then Return GH_GetterResult.cancel
            Dim method As GH_GetterResult = GH_GetterResult.cancel
            Dim Getter As GetNumber = Nothing
            Dim DefaultOption As Integer = Nothing
            Dim HairlineOption As Integer = Nothing
            Dim NoPrintOption As Integer = Nothing

            ' Each pass builds a new getter and prompts again. The loop ends on a matched option,
            ' a non-negative number, or any other result such as a cancel, which returns cancel
            ' and leaves value untouched.
            Do
                Getter = New GetNumber()
                Getter.SetCommandPrompt($"{TypeName}")
                DefaultOption = Getter.AddOption("Default")
                HairlineOption = Getter.AddOption("Hairline")
                NoPrintOption = Getter.AddOption("NoPrint")
                Dim result As GetResult = Getter.Get()

                Select Case (result)
                    Case GetResult.Option
                        Dim optionIndex As Integer = Getter.OptionIndex()

                        ' 0 stands for the default width, 0.0001 for hairline and -1 for no print;
                        ' the preset list in RefreshList uses the same three values.
                        If (optionIndex = DefaultOption) Then
                            value.Value = 0.0
                            method = GH_GetterResult.success
                            Exit Do
                        ElseIf (optionIndex = HairlineOption) Then
                            value.Value = 0.0001
                            method = GH_GetterResult.success
                            Exit Do
                        ElseIf (optionIndex = NoPrintOption) Then
                            value.Value = -1.0
                            method = GH_GetterResult.success
                            Exit Do
                        End If

                    Case GetResult.Number
                        ' Typed negative numbers are rejected and the prompt repeats, so the
                        ' no-print value of -1 can only come from the NoPrint option.
                        If Not (Getter.Number() < 0) Then
                            value.Value = Getter.Number()
                            method = GH_GetterResult.success
                            Exit Do
                        End If

                        ' No Exit Do here, so the loop prompts again.
                        Rhino.RhinoApp.WriteLine($"{TypeName} '{Getter.Number()}' is not valid on active Rhino document.")
                    Case Else
                        Exit Do

                End Select
            Loop

            Return method
        End Function

        ''' <summary>
        ''' This method will be called whenever the user requests a Graphical User Interface component
        ''' from the menu. For most parameters this will be a value field. For some complex data types
        ''' this can be a dedicated UI component.
        ''' </summary>
        ''' <param name="values">Values to be modified.</param>
        ''' <returns></returns>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLineWeight)) As GH_GetterResult
            ' Several widths are entered through the preset list or the collection editor instead.
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Appends a menu item for manual input to the menu.
        ''' <para>This method manually creates an item that looks exactly like the default
        ''' <see cref="PromptOne(String, ByRef GH_ModelLineWeight)" /> menu. While it is generally preferred to call, you have to call the prompt method when a user has
        ''' clicked the menu item, sometimes this might not be practical and you are forced to add your
        ''' own menu items.</para>
        ''' <para>In this case, you need to make sure that your menu item attributes are set up to
        ''' display the exact same context menu as the prompt function would generate.</para>
        ''' </summary>
        ''' <param name="menu">Menu to append to.</param>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
            ' Without an active Rhino document the command-line prompt cannot run, so the item is
            ' left out.
            If (Instances.ActiveRhinoDoc Is Nothing) Then Return
            MyBase.Menu_AppendPromptOne(menu)
        End Sub

        Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ModelLineWeight)) As Boolean

            Dim docEditor As GH_DocumentEditor = Instances.DocumentEditor
            If (docEditor Is Nothing) Then Return False

            ' Template item the editor uses for new entries.
            Dim listEt As New GH_Number()

            Dim listData As New GH_Structure(Of GH_Number)

            If (PersistentData.Count > 0) Then

                For Each branch As List(Of GH_ModelLineWeight) In PersistentData.Branches

                    For Each Item As GH_ModelLineWeight In branch
                        ' The editor works on plain numbers, so each width is converted to
                        ' GH_Number for editing and converted back after OK.
                        listData.Append(CType(Item, GH_Number))
                    Next

                Next

            End If

            Dim editor As New GH_PersistentDataEditor()
            editor.SetData(listData, listEt)
            GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
            editor.Show(docEditor)
            docEditor.FormShepard.RegisterForm(editor)
            docEditor.Canvas.ModifiersEnabled = False

            ' The editor is shown modeless, so this loop pumps messages until it is closed. Canvas
            ' modifiers stay off meanwhile and both exits restore them.
            Do
                Select Case editor.DialogResult
                    Case DialogResult.None
                        Application.DoEvents()
                        Continue Do
                    Case DialogResult.OK
                        ' values is cleared and refilled, then copied into PersistentData, so an
                        ' OK replaces every previous width.
                        values.Clear()
                        Dim editedData As GH_Structure(Of GH_Number) = editor.GetData(Of GH_Number)()

                        Dim minValues As New GH_Structure(Of GH_ModelLineWeight)

                        For Each branch As List(Of GH_Number) In editedData.Branches

                            For Each item As GH_Number In branch
                                ' Empty entries left in the editor are skipped. Unlike the
                                ' command-line prompt, edited values get no sign check.
                                If (item IsNot Nothing) Then
                                    minValues.Append(New GH_ModelLineWeight(item.Value))
                                End If
                            Next

                        Next

                        values.MergeStructure(minValues)

                        docEditor.FormShepard.UnregisterForm(editor)
                        editor.Close()
                        docEditor.Canvas.ModifiersEnabled = True

                        ' The undo record is taken before PersistentData is cleared so the
                        ' previous widths can be restored.
                        RecordPersistentDataEvent($"Set: {NickName}")
                        PersistentData.Clear()
                        PersistentData.AppendRange(values)
                        OnObjectChanged(GH_ObjectEventType.PersistentData)
                        ExpireSolution(True)

                        Return True

                    Case Else

                        docEditor.FormShepard.UnregisterForm(editor)
                        editor.Close()
                        docEditor.Canvas.ModifiersEnabled = True

                        Return False

                End Select
            Loop While True

        End Function

        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            ' The preset list only appears when nothing is wired in and a Rhino document is open,
            ' because it writes persistent data.
            If ((SourceCount = 0) AndAlso Not (Instances.ActiveRhinoDoc Is Nothing)) Then
                Dim weightList As New ListBox With {
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(200 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(100 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }

                AddHandler weightList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
                GH_DocumentObject.Menu_AppendCustomItem(menu, weightList)
                RefreshList(weightList)
            End If

            ' Calls the base implementation directly because this class overrides
            ' Menu_AppendManageCollection with an empty body; this puts the Manage Collection item
            ' after the preset list.
            MyBase.Menu_AppendManageCollection(menu)
        End Sub

        Private Sub RefreshList(weightList As ListBox)
            ' Detach the handler while filling and preselecting, otherwise each SelectedItems.Add
            ' would fire ListBox_SelectedIndexChanged, which clears and rewrites PersistentData
            ' while it is being enumerated below.
            RemoveHandler weightList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            weightList.BeginUpdate()
            weightList.DisplayMember = "Name"
            weightList.Items.Clear()
            weightList.Items.Add(New GH_ModelLineWeight(0.0))
            weightList.Items.Add(New GH_ModelLineWeight(0.0001))
            weightList.Items.Add(New GH_ModelLineWeight(0.13))
            weightList.Items.Add(New GH_ModelLineWeight(0.18))
            weightList.Items.Add(New GH_ModelLineWeight(0.25))
            weightList.Items.Add(New GH_ModelLineWeight(0.3))
            weightList.Items.Add(New GH_ModelLineWeight(0.35))
            weightList.Items.Add(New GH_ModelLineWeight(0.5))
            weightList.Items.Add(New GH_ModelLineWeight(0.6))
            weightList.Items.Add(New GH_ModelLineWeight(0.7))
            weightList.Items.Add(New GH_ModelLineWeight(0.8))
            weightList.Items.Add(New GH_ModelLineWeight(0.9))
            weightList.Items.Add(New GH_ModelLineWeight(1.0))
            weightList.Items.Add(New GH_ModelLineWeight(1.2))
            weightList.Items.Add(New GH_ModelLineWeight(1.4))
            weightList.Items.Add(New GH_ModelLineWeight(2.0))
            weightList.Items.Add(New GH_ModelLineWeight(-1.0))

            ' Preselects the entries for the widths already stored.
            Dim attributeEnumerator = PersistentData.OfType(Of GH_ModelLineWeight)()

            For Each typeEnum As GH_ModelLineWeight In attributeEnumerator
                weightList.SelectedItems.Add(typeEnum)
            Next

            weightList.EndUpdate()
            AddHandler weightList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        End Sub

        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim weightList As ListBox = TryCast(sender, ListBox)
            If (weightList Is Nothing) Then Return
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            ' The list selection replaces all persistent data; selecting nothing leaves the
            ' parameter empty.
            PersistentData.AppendRange(weightList.SelectedItems.OfType(Of GH_ModelLineWeight))
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Overrides the inherited menu method to prevent Manage Collection for GH_Param types.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub

#End Region

    End Class

End Namespace
