' Defines a persistent colour parameter that wraps System.Drawing.Color values in GH_Colour and
' places them under Params/Primitive. Its menu offers an embedded colour picker. The picker opens
' on the first stored colour, and each change it reports becomes the only persistent value added.
' Picker events are either intermediate or final. Intermediate events only replace the stored
' value. Final events also record an undo step and expire the solution so downstream objects
' recompute. An HTML help page built from fixed text describes the parameter.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Parameters
    Public Class Param_Colour
        Inherits GH_PersistentParam(Of GH_Colour)

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_Colour" /> class.
        ''' </summary>
        Public Sub New()
            ' Name, nickname, description, category and subcategory go to the base class in that
            ' order, wrapped in one GH_InstanceDescription.
            MyBase.New(New GH_InstanceDescription("Colour", "Col", "Represents a collection of ARGB Colours", "Params", "Primitive"))
        End Sub
        Protected Overrides Function InstantiateT() As GH_Colour
            Return New GH_Colour
        End Function
        ''' <summary>
        ''' Only a boxed Color is wrapped directly; any other input type yields Nothing from this
        ''' method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Colour
            If TypeOf data Is Color Then
                Return New GH_Colour(CType(data, Color))
            Else
                Return Nothing
            End If
        End Function
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
        End Function
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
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
        ''' Builds the single-value menu item around a picker that is 200 pixels wide, has numeric
        ''' entry switched off and takes its own desired height.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim md As New ToolStripMenuItem("Colour")

            Dim cp As New GH_ColourPicker()
            cp.AllowNumericInput = False
            ' With no persistent data the picker opens on white; otherwise it shows the first
            ' stored colour, even when several are stored.
            If (m_data_persistent.Count > 0) Then
                cp.Colour = m_data_persistent(0).Value
            Else
                cp.Colour = Color.White
            End If

            cp.BackColor = SystemColors.Window
            cp.Width = 200
            cp.Height = cp.DesiredHeight

            ' Every change in the picker reaches ColourPicker_ColourChanged, which rewrites the
            ' persistent data.
            AddHandler cp.ColourChanged, AddressOf ColourPicker_ColourChanged

            Grasshopper.Kernel.GH_DocumentObject.Menu_AppendGenericCustomItem(md.DropDown, cp, Nothing, True, 300, True)
            Return md
        End Function

        Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
            ' Intermediate events skip both the undo record and the recompute. A run of
            ' intermediate changes ending in a final one therefore gives one undo step and one
            ' solution expiry.
            If (Not e.Intermediate) Then
                RecordPersistentDataEvent("Set Colour")
            End If
            ' Clearing comes after the undo record, so that record still holds the previous
            ' colours.
            m_data_persistent.Clear()
            AddPersistentData(e.Colour)

            If (Not e.Intermediate) Then
                ExpireSolution(True)
            End If
        End Sub

        Protected Overrides Sub PrepareForPrompt()
        End Sub

        Protected Overrides Sub RecoverFromPrompt()
        End Sub

#Region "IO"
#End Region

#Region "UI"
#End Region

        ''' <summary>
        ''' Gets the HTML help for this parameter.
        ''' </summary>
        ''' <returns></returns>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' The help text is assembled from a title, a description, a contact entry and two
            ' remarks, then rendered by HtmlFormat.
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Colour parameter"
            html.Description = "Represents a collection of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "contact@plugin-support.example"

            html.AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Returns the same fixed GUID on every call, so all instances of this class share
                ' one identity.
                Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
            End Get
        End Property
    End Class
End Namespace
