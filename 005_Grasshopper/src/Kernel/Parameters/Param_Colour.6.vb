' Defines the Colour parameter, which holds GH_Colour values that are set through a colour picker
' embedded in the context menu. Command-line prompting is switched off: both prompts always
' cancel, and the prompt preparation and recovery hooks do nothing. The picker starts from the
' first persistent colour and writes every change back as the single persistent value.
' Intermediate picker changes update the data without recording undo or expiring the solution, and
' the final change does both.
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters

Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Represents a Colour value holding parameter.
    ''' </summary>
    Public Class Param_Colour
        Inherits GH_PersistentParam(Of GH_Colour)

        ''' <summary>
        ''' Initializes a new instance of the Param_Colour class, which is used to define a colour value.
        ''' </summary>
        Public Sub New()
            ' Registers the parameter in the Params/Primitive category under the name "Colour" and
            ' the nickname "Col".
            MyBase.New(New GH_InstanceDescription("Colour", "Col", "Contains a collection of RGB colours", "Params", "Primitive"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Colour
            Return New GH_Colour()
        End Function

        ''' <summary>
        ''' Only a System.Drawing.Color value is wrapped directly. Anything else returns Nothing
        ''' from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Colour
            If (TypeOf data Is Color) Then Return New GH_Colour(CType(data, Color))
            Return Nothing
        End Function

        ''' <summary>
        ''' No command-line input exists for colours, so both prompts report cancel and leave the
        ''' value untouched.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Two exposure flags are combined with Or, placing the parameter in the secondary group as
        ''' a dropdown entry.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Colour"
            End Get
        End Property

        ''' <summary>
        ''' Sets the picker's starting colour. With persistent data, the first item's colour is
        ''' used, or Transparent if that item is Nothing. With no persistent data, White is used.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim item As System.Windows.Forms.ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Colour")
            Dim picker As New GH_ColourPicker()

            picker.AllowNumericInput = False

            If (PersistentDataCount() > 0) Then
                Dim firstColour As GH_Colour = PersistentData.FirstItem(True)
                If (firstColour Is Nothing) Then
                    picker.Colour = Color.Transparent
                Else
                    picker.Colour = firstColour.Value
                End If
            Else
                picker.Colour = Color.White
            End If

            picker.BackColor = SystemColors.Window
            picker.Width = 200
            picker.Height = picker.DesiredHeight

            ' The handler is attached before the picker is placed in the menu, so every colour
            ' change made through it reaches ColourChanged_ColourChanged.
            AddHandler picker.ColourChanged, AddressOf Me.ColourPicker_ColourChanged
            Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, 300, True)

            Return item
        End Function

        ''' <summary>
        ''' Every change, intermediate or not, replaces all persistent data with the one picked
        ''' colour and raises a change event. Undo recording and solution expiry happen only for the
        ''' final, non-intermediate change, so a drag through many colours yields one undo step and
        ''' one recompute.
        ''' </summary>
        Private Sub ColourPicker_ColourChanged(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
            If (Not e.Intermediate) Then RecordPersistentDataEvent("Set Colour")
            PersistentData.Clear()
            PersistentData.Append(New GH_Colour(e.Colour))
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            If (Not e.Intermediate) Then ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Overridden as empty, so no preparation happens before a prompt. The prompts here return
        ''' cancel anyway.
        ''' </summary>
        Protected Overrides Sub PrepareForPrompt()

        End Sub

        Protected Overrides Sub RecoverFromPrompt()

        End Sub

        ''' <summary>
        ''' Builds the help page: a title, a description and two remarks on accepted input and
        ''' failed conversions.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            html.Title = "Colour parameter"
            html.Description = "Represents a collection of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@params.example"

            html.AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", _
                                       GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                           GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

        ''' <summary>
        ''' Fixed GUID that identifies the Colour parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
            End Get
        End Property
    End Class


End Namespace
