' Holds RGB colours as GH_Colour values, wrapping System.Drawing.Color input directly. Both
' command-line prompts and the prompt setup and recovery steps are switched off, so values come
' from the context menu instead. That menu hosts a colour picker whose changes replace the
' persistent data with a single colour; only the final change of an edit records undo and triggers
' a recompute.
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a colour parameter component.
  ''' </summary>
  Public Class Param_Colour
    Inherits GH_PersistentParam(Of GH_Colour)

#Region "Properties"
#Region "Core properties"
    ''' <summary>
    ''' Initializes a new instance of the Param_Colour class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour", "Col", "Contains a collection of RGB colours", "Params", "Primitive"))
    End Sub

#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Colour
      Return New GH_Colour
    End Function

    ''' <summary>
    ''' Only a System.Drawing.Color is wrapped directly; returning Nothing reports that no direct
    ''' wrap applies.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Colour
      If TypeOf data Is Color Then Return New GH_Colour(DirectCast(data, Color))
      Return Nothing
    End Function
#End Region

#Region "Prompting Heuristics"
    ''' <summary>
    ''' Colour parameters cannot prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Colour) As GH_GetterResult
      ' Returning cancel means the single-value prompt never produces a colour.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Colour parameters cannot prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Colour)) As GH_GetterResult
      ' The multi-value prompt likewise always cancels, so the menu picker is the way to set
      ' values.
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Menu"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are combined, so this is the secondary exposure level with the dropdown flag
        ' added.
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

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item As New ToolStripMenuItem("Colour")
      Dim picker As GH_ColourPicker = New GH_ColourPicker
      picker.AllowNumericInput = False
      ' The picker starts from the first persistent colour, from transparent when that first item
      ' is null, and from white when there is no persistent data.
      If PersistentDataCount > 0 Then
        Dim first As GH_Colour = PersistentData.FirstItem(True)
        If first Is Nothing Then
          picker.Colour = Color.Transparent
        Else
          picker.Colour = first.Value
        End If
      Else
        picker.Colour = Color.White
      End If

      picker.BackColor = SystemColors.Window
      picker.Width = 200
      picker.Height = picker.DesiredHeight
      ' The handler is attached to this picker only, and each menu build creates a new picker.
      AddHandler picker.ColourChanged, AddressOf Me.ColourPicker_ColourChanged
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, 300, True)
      Return item
    End Function

    Private Sub ColourPicker_ColourChanged(sender As Object, e As Grasshopper.GUI.Base.GH_ColourPickerEventArgs)
      ' Intermediate events, such as those during a drag, update the data and raise the change
      ' event but skip undo recording and recompute. The final event does both, so a single edit
      ' ends in one recompute.
      If (Not e.Intermediate) Then RecordPersistentDataEvent("Set Colour")
      ' Any earlier persistent values are discarded, leaving exactly one colour.
      PersistentData.Clear()
      PersistentData.Append(New GH_Colour(e.Colour))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      If Not e.Intermediate Then ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Both overrides are empty, so any preparation and recovery steps of the base around a prompt
    ''' do not run for colours.
    ''' </summary>
    Protected Overrides Sub PrepareForPrompt()
    End Sub
    Protected Overrides Sub RecoverFromPrompt()
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Colour parameter"
      html.Description = "Represents a collection of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "info@studio.example"

      html.AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#End Region

#End Region

#Region "Id"

    ''' <summary>
    ''' Provides an Identifier for this component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
      End Get
    End Property

#End Region

  End Class
End Namespace
