' Defines a Grasshopper persistent parameter holding display colour stops, filled either from
' wired inputs, by wrapping Rhino ColorStop values, or from the gradient presets in its context
' menu. When nothing is wired in, Menu_AppendPromptMore builds one menu item per preset. A mouse
' press on an item goes to Menu_SetPresetClicked, which either deletes that preset or replaces the
' stored stops with the preset's grips. NextPosition is used there to split a discontinuous grip
' into two stops. Singular and plural prompts both cancel, so presets are the only manual way to
' set data.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Rhinoceros.Display.Params
    Public Class Param_DisplayColorStop
        Inherits GH_PersistentParam(Of Display.DisplayColorStop)

        ''' <summary>
        ''' Fixed identifier under which the parameter is saved and looked up, so it has to stay the
        ''' same.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{ad13f223-bb9e-48d8-a5ab-51b2557bd69e}")
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ColorStop_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Color Stop", "Color Stop", "Contains a collection of color stops", "Params", "Primitive"))
        End Sub

        ''' <summary>
        ''' Only a Rhino ColorStop is wrapped into a DisplayColorStop; any other input yields
        ''' Nothing, meaning no preferred conversion.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As Display.DisplayColorStop
            If TypeOf data Is Rhino.Display.ColorStop Then Return New Display.DisplayColorStop(CType(data, Rhino.Display.ColorStop))
            Return Nothing

        End Function

        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        ''' <summary>
        ''' Presets are offered only while no source is wired in.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            If SourceCount > 0 Then Return

            ' append gradient presets
            Dim presetRoot As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Gradient Presets")
            ' The dropdown's image margin is turned off; the TryCast skips this when the dropdown
            ' is of another menu type.
            If Not presetRoot.DropDown Is Nothing Then
                Dim d As ToolStripDropDownMenu = TryCast(presetRoot.DropDown, ToolStripDropDownMenu)
                If Not d Is Nothing Then
                    d.ShowImageMargin = False
                End If
            End If

            Dim gradientPresets As List(Of GH_Gradient) = GH_GradientControl.GradientPresets
            Dim i As Integer = 0
            Do While i < gradientPresets.Count
                Dim presetItem As New GH_GradientMenuItem()
                presetItem.DisplayStyle = ToolStripItemDisplayStyle.None
                presetItem.Text = "GRADIENT PRESET"
                presetItem.Margin = New Padding(1)
                presetItem.Gradient = gradientPresets(i)
                ' Index records the preset's position in the presets list, which the click handler
                ' uses to remove it.
                presetItem.Index = i
                AddHandler presetItem.MouseDown, AddressOf Menu_SetPresetClicked
                presetRoot.DropDownItems.Add(presetItem)
                i += 1
            Loop

        End Sub

        ''' <summary>
        ''' Runs on mouse down over a preset item. When the item reports a delete request, it asks
        ''' for confirmation and removes that preset. Otherwise it replaces all stored stops with
        ''' the preset's grips and recomputes.
        ''' </summary>
        Private Sub Menu_SetPresetClicked(sender As Object, e As MouseEventArgs)
            Dim presetItem As GH_GradientMenuItem = DirectCast(sender, GH_GradientMenuItem)
            If presetItem.DeleteRequested Then
                ' Any answer but Yes, including Cancel (the default button), leaves the presets
                ' untouched.
                If MessageBox.Show("Are you sure you want to delete the Gradient Preset?", "Delete Preset", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3) <> DialogResult.Yes Then Return
                Dim list As List(Of GH_Gradient) = GH_GradientControl.GradientPresets
                list.RemoveAt(presetItem.Index)
                ' The edited list is assigned back through the GradientPresets setter rather than
                ' only changed in place.
                GH_GradientControl.GradientPresets = list
                Return
            End If
            ' set gradient preset
            RecordPersistentDataEvent("Change data")
            PersistentData.Clear()
            Dim index As Integer = 0
            Do While index < presetItem.Gradient.GripCount
                Dim grip As GH_Grip = presetItem.Gradient(index)
                PersistentData.Append(New Display.DisplayColorStop(New Rhino.Display.ColorStop(grip.ColourLeft, grip.Parameter)))
                ' A discontinuous grip becomes two stops: the left colour at the grip's parameter
                ' and the right colour just above it. For example, a grip at 0.5 gives stops at
                ' 0.5 and about 0.5000000000000001, producing a hard colour jump.
                If grip.Type = GH_GripType.Discontinuous Then
                    PersistentData.Append(New Display.DisplayColorStop(New Rhino.Display.ColorStop(grip.ColourRight, NextPosition(grip.Parameter))))
                End If
                index += 1
            Loop
            ' Notifies listeners of the data change, then expires the solution with recompute so
            ' downstream objects get the new stops.
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Returns the smallest position that lies just above the given one.
        ''' </summary>
        Private Shared Function NextPosition(value As Double) As Double
            If value = 0.0 Then Return Single.Epsilon
            ' Same-sign doubles order their bit patterns by magnitude. Adding one to a positive
            ' value's bits gives the next larger double, so 1.0 becomes 1.0000000000000002.
            ' Subtracting one from a negative value's bits shrinks its magnitude, which also moves
            ' the value upward.
            Dim bits As Long = BitConverter.DoubleToInt64Bits(value)
            If value > 0.0 Then Return BitConverter.Int64BitsToDouble(bits + 1)
            Return BitConverter.Int64BitsToDouble(bits - 1)
        End Function

        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub

        ''' <summary>
        ''' Prompting is switched off; returning cancel means no value is set this way.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As Display.DisplayColorStop) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of Display.DisplayColorStop)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
    End Class
End Namespace
