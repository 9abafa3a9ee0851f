' Holds ARGB colour values as persistent data for a canvas parameter. Values are not gathered by
' prompting in the viewport. Instead, the single-value menu shows a colour picker seeded with the
' first stored colour, and every change from the picker replaces the persistent records. Only a
' non-intermediate change records an undo event and expires the solution. Each intermediate
' change, such as one made while dragging, updates the stored colour without an undo record or a
' recompute.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a collection of colour values on the Grasshopper canvas.
  ''' </summary>
  Public Class Param_Colour
    Inherits GH_PersistentParam(Of GH_Colour)

#Region "Constructor"
    ''' <summary>
    ''' Call the base constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour", "Col", "Represents a collection of ARGB Colours", "Params", "Primitive"))
    End Sub
#End Region

#Region "UI methods"
    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour()
    End Function
    ''' <summary>
    ''' Only a System.Drawing.Color is wrapped directly; other types give Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Colour
      If TypeOf data Is Color Then
        Dim c As Color = CType(data, Color)
        Return New GH_Colour(c)
      Else
        Return Nothing
      End If
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
      Dim rc As GH_GetterResult
      Return rc
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
      Dim rc As GH_GetterResult
      Return rc
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the secondary exposure of the Colour parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Gets the default icon for the Colour parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
      End Get
    End Property

    ''' <summary>
    ''' The displayed type name is fixed to Colour, replacing whatever the base reports.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Colour"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Colour parameter"
      html.Description = "Represents a collection of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@plugin.example"
      html.AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
#End Region

#Region "IO methods"
    ''' <summary>
    ''' Builds a single value context menu.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As New ToolStripMenuItem("Colour")
      Dim picker As New GUI.GH_ColourPicker()
      picker.AllowNumericInput = False
      ' The picker starts on the first stored colour when one exists and is not null; otherwise it
      ' starts on white.
      If m_data_persistent.Count > 0 AndAlso m_data_persistent(0) IsNot Nothing Then
        picker.Colour = m_data_persistent(0).Value
      Else
        picker.Colour = Color.White
      End If
      picker.BackColor = SystemColors.Window
      picker.Width = 200
      picker.Height = picker.DesiredHeight

      ' The handler writes each colour the picker reports straight into the persistent data.
      AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged

      Menu_AppendGenericCustomItem(item.DropDown, picker, Nothing, True, 300, True)
      Return item
    End Function

    Private Sub ColourPicker_ColourChanged(ByVal sender As Object, ByVal e As GUI.Base.GH_ColourPickerEventArgs)
      ' An undo record is taken only for a final change, and it is taken before the data is
      ' replaced so undo restores the previous colour.
      If Not e.Intermediate Then RecordPersistentDataEvent("Set Colour")
      ' The whole persistent set is cleared first, so the picked colour replaces every earlier
      ' record rather than adding to them.
      m_data_persistent.Clear()
      AddPersistentData(e.Colour)
      ' Expiring only on the final change keeps intermediate picks from starting a new solution
      ' each time.
      If Not e.Intermediate Then ExpireSolution(True)
    End Sub

    Protected Overrides Sub PrepareForPrompt()
      ' Prompting isn't even an option.
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
      ' Prompting isn't even an option.
    End Sub
#End Region

#Region "Old IO methods"
    ''' <summary>
    ''' This GUID determines this particular type of param.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property
#End Region

  End Class

End Namespace
