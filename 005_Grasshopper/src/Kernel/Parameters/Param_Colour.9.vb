' Defines the colour parameter, which stores ARGB colours as persistent data. Values are set from
' the Rhino command line or through a colour picker embedded in the parameter menu. Single values
' are prompted with Rhino's colour getter, while lists are edited in a modal multi-colour dialog
' seeded with the current records. The menu picker writes each change straight into
' m_PersistentData. Only semipermanent changes record undo and expire the solution, so other
' changes update the stored colour without triggering a recompute.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Colours
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports RMA.Rhino
Namespace Grasshopper.Kernel.Parameters
   ''' <summary>
   ''' Parameter describing colours.
   ''' </summary>
   Public Class Param_Colour
      Inherits GH_PersistentParam(Of GH_Colour)

#Region " Constructors "

      ''' <summary>
      ''' Create a new ColourParameter.
      ''' </summary>
      Public Sub New()
         MyBase.New(New GH_InstanceDescription("Colour", "Col", "Represents a list of ARGB Colours", "Params", "Primitive"), False)
      End Sub

#End Region

#Region " GUI and Prompt "


      Protected Overrides Function InstantiateT() As Types.GH_Colour
         Return New GH_Colour
      End Function

      ''' <summary>
      ''' Enter is accepted here and reported back as nothing rather than cancel, so the caller can
      ''' tell an empty answer apart from Escape. Only a picked colour replaces the ByRef value.
      ''' </summary>
      Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Colour) As IRhinoCommand.result
         Dim gc As New MRhinoGetColor
         gc.AcceptNothing(True)
         gc.SetCommandPrompt("New Colour value")
         Select Case gc.GetColor()
            Case IRhinoGet.result.color
               value = New GH_Colour(CType(gc.Color, System.Drawing.Color))
               Return IRhinoCommand.result.success
            Case IRhinoGet.result.nothing
               Return IRhinoCommand.result.nothing
            Case Else
               Return IRhinoCommand.result.cancel
         End Select
      End Function

      ''' <summary>
      ''' Rather than looping on the command line, this shows a modal dialog. OK appends every
      ''' colour the dialog returns to the caller's list and reports success. Any other dialog
      ''' result reports cancel and adds nothing.
      ''' </summary>
      Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of Types.GH_Colour)) As IRhinoCommand.result
         Dim gcp As New GH_MultiColourPicker

         ' The dialog is seeded from the stored persistent records, not from the incoming list, so
         ' the user edits the existing colours.
         gcp.RegisterColours(m_PersistentData)
         GH_WindowsFormUtil.CenterFormOnCursor(gcp, True)

         Dim dr As DialogResult = gcp.ShowDialog(GH_InstanceServer.DocumentEditor)

         If (dr = Windows.Forms.DialogResult.OK) Then
            value.AddRange(gcp.GetColours)
            Return IRhinoCommand.result.success
         End If

         Return IRhinoCommand.result.cancel
      End Function

      Public Overrides ReadOnly Property Exposure() As GH_Exposure
         Get
            Return GH_Exposure.secondary
         End Get
      End Property
      Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
         Get
            Return My.Resources.Default_24x24_ColourParameter
         End Get
      End Property
      Public Overrides ReadOnly Property TypeName() As String
         Get
            Return "Colour"
         End Get
      End Property

      Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem

         Dim item As New ToolStripMenuItem("Colour")
         Dim cp As New GH_ColourPicker()

         cp.ChannelSliders = True
         ' The picker starts on the first stored colour, or on white when there are no records.
         If (m_PersistentData.Count > 0) Then cp.SetColour(m_PersistentData(0).Value, True)
         If (m_PersistentData.Count <= 0) Then cp.SetColour(System.Drawing.Color.White, True)

         cp.BackColor = SystemColors.Window
         cp.FieldOffsetX = 10
         cp.FieldOffsetY = 10
         cp.FieldSize = 100
         cp.Size = cp.DesiredSize

         AddHandler cp.ColourChanged, AddressOf Me.ColourPicker_ColourChanged

         Menu_AppendGenericCustomItem(item.DropDown, cp, Nothing, True, 300, True)

         Return item

      End Function

      ''' <summary>
      ''' Every change replaces all persistent data with the single new colour. Undo recording and
      ''' ExpireSolution happen only for semipermanent events, so other event types change the data
      ''' without an undo entry or a recompute.
      ''' </summary>
      Private Sub ColourPicker_ColourChanged(ByVal sender As Grasshopper.GUI.Colours.GH_ColourPicker, ByVal e As Grasshopper.GUI.Colours.GH_ColourPickerEventArgs)
         If e.Type = GH_ColourPickerEventType.semipermanent Then
            Me.RecordPersistentDataEvent("Set Colour")
         End If
         m_PersistentData.Clear()
         AddPersistentData(e.NewColour)

         If e.Type = GH_ColourPickerEventType.semipermanent Then
            ExpireSolution(True)
         End If
      End Sub

      ''' <summary>
      ''' This override and RecoverFromPrompt have empty bodies, so nothing is done before or after
      ''' prompting for colours.
      ''' </summary>
      Protected Overrides Sub PrepareForPrompt()
      End Sub

      Protected Overrides Sub RecoverFromPrompt()
      End Sub

      Protected Friend Overrides Function HtmlHelp_Source() As String

         Dim HTML_GH_Param As New GUI.HTML.GH_HtmlFormatter(Me)
         With HTML_GH_Param
            .Title = "Colour parameter"
            .Description = "Represents a list of colour values. Colour parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            .ContactURI = "contact@support.example"
            .AddRemark("Colour parameters accept data in multiple formats. Strings, points and vectors can sometimes be converted into colours.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            .AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
         End With

         Return HTML_GH_Param.HtmlFormat

      End Function

#End Region

#Region " I/O "

      Public Overrides ReadOnly Property ComponentGuid() As System.Guid
         Get
            Return New Guid("{203A91C3-287A-43b6-A9C5-EBB96240A650}")
         End Get
      End Property

#End Region

   End Class
End Namespace
