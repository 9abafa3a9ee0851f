' Defines a parameter that holds file or folder paths as EH_String values and can store them
' persistently. It is kept out of the UI listings. Its singular prompt returns a "nothing" result
' instead of asking for input. The plural prompt gathers strings from the command line one at a
' time until Enter or cancel. Help text explains that persistent values are preferable to upstream
' strings whose format cannot be checked.
Imports System
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports RMA.Rhino
Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Represents a Path value
''' </summary>
Public Class Param_Path
  Inherits EH_PersistentParam(Of EH_String)

  Public Sub New()
    MyBase.New(New EH_InstanceDescription("Uri path", "Uri", "Represents a list of file or folder paths", "Params", "Primitive"), False)
  End Sub

  Protected Overrides Function InstantiateT() As Types.EH_String
    Return New EH_String()
  End Function
  ''' <summary>
  ''' Returning False keeps this parameter out of the user interface.
  ''' </summary>
  Public Overrides ReadOnly Property ExposeInUI() As Boolean
    Get
      Return False
    End Get
  End Property
  ''' <summary>
  ''' Returns "nothing" straight away without asking for input, so single-value prompting never
  ''' changes value.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As EH_String) As IRhinoCommand.result
    Return IRhinoCommand.result.nothing
  End Function
  Protected Function Prompt_SingleFile(ByRef value As EH_String) As IRhinoCommand.result
    Dim ofd As New Windows.Forms.OpenFileDialog()

  End Function
  Protected Function Prompt_SingleFolder(ByRef value As EH_String) As IRhinoCommand.result
  End Function
  Protected Function Prompt_SingleUrl(ByRef value As EH_String) As IRhinoCommand.result
  End Function
  ''' <summary>
  ''' Collects strings into the caller's list until Enter or any other non-string answer. Enter at
  ''' the first prompt cancels, and Enter later accepts the strings gathered so far. Strings are
  ''' added exactly as typed, with no check that they are valid paths.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByVal value As List(Of EH_String)) As IRhinoCommand.result
    Dim gx As New MRhinoGetString()
    gx.AcceptNothing(True)
    Dim i As Integer = 0
    Do
      i += 1
      If (i = 1) Then
        gx.SetCommandPrompt("Specify first String value")
      Else
        gx.SetCommandPrompt(String.Format("Specify String value #{0} or press Enter to accept", i))
      End If

      Select Case gx.GetString()
        Case IRhinoGet.result.[string]
          value.Add(New EH_String(gx.String()))
        Case IRhinoGet.result.nothing
          If (i = 1) Then
            Return IRhinoCommand.result.cancel
          Else
            Return IRhinoCommand.result.success
          End If
        Case IRhinoGet.result.cancel
          Return IRhinoCommand.result.cancel
        Case Else
          Return IRhinoCommand.result.cancel
      End Select
    Loop
  End Function
  Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Resources.Default_24x24_PathParameter
    End Get
  End Property
  ''' <summary>
  ''' Builds the HTML help page with a title, a description and two remarks about how paths are used
  ''' and where they should come from.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New EH_HtmlFormatter(Me)
    html.Title = "Path parameter"
    html.Description = "Represents a list of Uri path strings. Path parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
    html.ContactURI = "support@vendor.example"
    html.AddRemark("Path parameters are used by components which need to read or write data to local or remote files/folders.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
    html.AddRemark("Since it is not possible to verify the validity of a Uri format, it is usually better to specify a persistent value rather than to inherit String data from elsewhere which may or may not be a valid Uri.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
    Return html.HtmlFormat()
  End Function
  Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{6F54D4B5-3D9D-483f-A46C-1DF63881122B}")
    End Get
  End Property

End Class

End Namespace
