' Defines two parameter types that carry 2D number domains as GH_Interval2D. The first inherits
' the non-persistent base, is hidden from the panels and only supplies its icon, help text and
' identity. The second keeps persistent data: it wraps incoming UVInterval values, asks for
' domains on the Rhino command line as four numbers each, and offers a context-menu picker.
' Prompt_Plural reuses Prompt_Singular once per domain, and the picker's change event replaces all
' stored data with one domain before expiring the solution.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Runtime
Imports System.Drawing
Imports System


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Inherits GH_Param rather than GH_PersistentParam, so it has no stored value of its own, and it
  ''' carries a ComponentGuid distinct from Param_Interval2D.
  ''' </summary>
  Public Class Param_Interval2D_OBSOLETE
    Inherits GH_Param(Of GH_Interval2D)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain²", "Domain²", "Contains a collection of 2D number domains. This parameter is obsolete, it has been replaced with a parameter that can store persistent data.", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this type out of the component panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Domain² parameter",
        .Description = "Represents a collection of two-dimensional domains. 2D Domains are typically used to represent surface UV domains. A 2D domain consists of two 1D domains.",
        .ContactURI = "https://forum.example/"
      }
      help.AddRemark("2D Domains can instantiate themselves from 1D domains. The 1D domain is copied into both the U and the V component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("2D Domains can instantiate themselves from all surface types. In these cases the surface domain is duplicated", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Identifies this parameter type in saved files, so the value must stay fixed.
        Return New Guid("{FA36C19D-B108-440c-B33D-A0A4642B45CC}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Each attribute pairs a wire side with a component GUID for autocompletion; two are listed for
  ''' inputs and two for outputs.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{8555A743-36C1-42b8-ABCC-06D9CB94519F}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9083B87F-A98C-4e41-9591-077AE4220B19}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{F0ADFC96-B175-46a6-80C7-2B0EE17395C4}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{47C30F9D-B685-4d4d-9B20-5B60E48D5AF8}")>
  Public Class Param_Interval2D
    Inherits GH_PersistentParam(Of GH_Interval2D)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain²", "Domain²", "Contains a collection of 2D number domains", "Params", "Primitive"))
    End Sub

#Region "Input and control methods"

    Protected Overrides Function InstantiateT() As GH_Interval2D
      Return New GH_Interval2D()
    End Function

    ''' <summary>
    ''' Only a RhinoCommon UVInterval is wrapped directly; any other input returns Nothing, meaning
    ''' no preferred conversion.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Interval2D
      If TypeOf data Is UVInterval Then
        Return New GH_Interval2D(DirectCast(data, UVInterval))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' The ByRef value is offered as the default in the command-line prompt and receives the typed
    ''' number; only Result.Success counts, so Escape or any other result reports False.
    ''' </summary>
    Private Function Prompt_Number(ByVal prompt As String, ByRef value As Double) As Boolean
      Return (RhinoGet.GetNumber(prompt, False, value) = Commands.Result.success)
    End Function


    ''' <summary>
    ''' Collects four numbers in order: U start, U end, V start, V end. An existing value seeds the
    ''' defaults, so a domain of U 2 to 5 and V 0 to 3 is offered again as 2, 5, 0, 3; cancelling at
    ''' any of the four steps returns cancel before value is touched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval2D) As GH_GetterResult

      Dim x0, x1 As Double
      Dim y0, y1 As Double

      If Not value Is Nothing Then
        x0 = value.Value.U.Min
        x1 = value.Value.U.Max
        y0 = value.Value.V.Min
        y1 = value.Value.V.Max
      Else
        ' With no value to edit, each direction starts at the unit domain 0 to 1.
        x0 = 0.0
        x1 = 1.0
        y0 = 0.0
        y1 = 1.0
      End If

      If Not Prompt_Number("Start of numeric domain in U direction", x0) Then
        Return GH_GetterResult.cancel
      End If
      If Not Prompt_Number("End of numeric domain in U direction", x1) Then
        Return GH_GetterResult.cancel
      End If
      If Not Prompt_Number("Start of numeric domain in V direction", y0) Then
        Return GH_GetterResult.cancel
      End If
      If Not Prompt_Number("End of numeric domain in V direction", y1) Then
        Return GH_GetterResult.cancel
      End If

      ' value is replaced only here, after all four prompts succeed, so the caller's original
      ' stays intact on any cancel.
      value = New GH_Interval2D(New UVInterval(New Interval(x0, x1), New Interval(y0, y1)))
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Calls Prompt_Singular repeatedly with a fresh Nothing, so every domain starts from the 0 to
    ''' 1 defaults; successes are appended and the first cancel or accept ends the loop. Entering
    ''' two domains and then pressing Escape yields a list of two and success.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval2D)) As GH_GetterResult
      value = New List(Of GH_Interval2D)()
      Do
        Dim data As GH_Interval2D = Nothing
        Select Case Prompt_Singular(data)
          Case GH_GetterResult.cancel
            Exit Do
          Case GH_GetterResult.accept
            Exit Do
          Case GH_GetterResult.success
            value.Add(data)
        End Select
      Loop
      ' An empty list, from cancelling the very first prompt, is reported as cancel.
      If value.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "GUI input"
    ''' <summary>
    ''' Builds a Domain menu item holding a picker. The picker shows the stored domain only when
    ''' exactly one item is stored; with zero or several items it starts at the unit square.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_item = New ToolStripMenuItem("Domain")
      Dim picker As New GH_Interval2DPicker
      Dim initial_value As UVInterval = New UVInterval(New Interval(0.0, 1.0), New Interval(0.0, 1.0))

      If Me.PersistentDataCount = 1 Then
        Dim data As GH_Interval2D = Me.PersistentData.FirstItem(False)
        ' A Nothing item leaves the unit square as the start value.
        If (Not data Is Nothing) Then
          initial_value = data.Value
        End If
      End If

      picker.Interval = initial_value
      picker.BackColor = SystemColors.Window
      ' Each change in the picker goes to IntervalPicker_IntervalChanged, which rewrites the
      ' persistent data.
      AddHandler picker.IntervalChanged, New GH_Interval2DPicker.IntervalChangedEventHandler(AddressOf IntervalPicker_IntervalChanged)
      GH_DocumentObject.Menu_AppendCustomItem(menu_item.DropDown, picker, Nothing, True, 200, True)

      Return menu_item
    End Function

    ''' <summary>
    ''' Replaces all persistent data, however many items there were, with the single picked domain;
    ''' ExpireSolution(True) then expires the parameter and asks for a new solution so downstream
    ''' objects receive the new value.
    ''' </summary>
    Private Sub IntervalPicker_IntervalChanged(ByVal sender As GH_Interval2DPicker, ByVal [int] As UVInterval)
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Interval2D([int]))
      Me.ExpireSolution(True)
    End Sub

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Domain²"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {
        .Title = "Domain² parameter",
        .Description = "Contains a collection of two-dimensional domains. 2D Domains are typically used to represent surface fragments. A two-dimensional domain consists of two one-dimensional domains.",
        .ContactURI = "https://forum.example/"
      }
      help.AddRemark("2D Domains can instantiate themselves from 1D Domains. The 1D Domains is copied into both the U and the V component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("2D Domains can instantiate themselves from all surface types. In these cases the surface domain is duplicated", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return help.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Differs from the hidden type's GUID, so saved files can tell the two types apart.
        Return New Guid("{90744326-EB53-4a0e-B7EF-4B45F5473D6E}")
      End Get
    End Property
  End Class
End Namespace
