' Keeps a superseded C# script component loadable while doing no scripting at all. Registration
' sets up a fixed Code input and out/err outputs, then appends the script variables x, y and A
' through CreateArgumentParams, which first strips earlier dynamic parameters with the Destroy
' helpers. Solving only posts two warnings asking the user to move the code, and writing attaches
' warning and info messages before delegating to the base serializer. Hidden exposure keeps the
' component off the toolbar.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Imports System
Imports System.Drawing
Imports System.CodeDom.Compiler
Imports System.Windows.Forms

Namespace ScriptComponents
  Public Class Component_CSNET_Script_OBSOLETE
    Inherits GH_Component

#Region "Obsolete Script Code"
    Public Sub New()
      MyBase.New("C# Script [OBSOLETE]", "C#", "A C# scriptable component", "Logic", "Script")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.Register_StringParam("Code", "C", "C# script code", False)

      Dim lInput As New List(Of String)
      lInput.Add("x")
      lInput.Add("y")

      CreateArgumentParams(lInput, Nothing)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.Register_StringParam("Output", "out", "Print() function output")
      pManager.Register_StringParam("Errors", "err", "Compiler and runtime errors")

      Dim lInput As New List(Of String)
      lInput.Add("A")

      CreateArgumentParams(Nothing, lInput)
    End Sub

    ''' <summary>
    ''' No data is written to any output; the two warnings are the only result of a solution.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal iData As IGH_DataAccess)
      Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This is an obsolete version of the C# component.")
      Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please move the code into a new C# component.")
    End Sub

    Protected m_prevcode As String = Nothing
    Protected m_prevobj As IGH_ScriptInstance = Nothing
    Protected m_prevtype As System.Type = Nothing

    ''' <summary>
    ''' Dynamic inputs start at index 1 and dynamic outputs at index 2, after the fixed parameters.
    ''' Each loop always removes the first dynamic slot, because removal shifts the rest down: with
    ''' 3 inputs it runs for i = 1 and 2, removes index 1 twice and leaves only Code.
    ''' </summary>
    Protected Function DestroyArgumentParams(ByVal destroy_input As Boolean, ByVal destroy_output As Boolean) As Boolean
      If destroy_input AndAlso Params.Input.Count > 1 Then
        For i As Integer = 1 To Params.Input.Count - 1
          DestroyInputArgument(1)
        Next
      End If

      If destroy_output AndAlso Params.Output.Count > 2 Then
        For i As Integer = 2 To Params.Output.Count - 1
          DestroyOutputArgument(2)
        Next
      End If

      Params.OnParametersChanged()
      Return True
    End Function
    ''' <summary>
    ''' Passing Nothing for a list leaves that side untouched, which lets the two Register methods
    ''' rebuild inputs and outputs independently. New parameters are appended in list order, because
    ''' Integer.MaxValue is clamped to the current count.
    ''' </summary>
    Protected Function CreateArgumentParams(ByVal [in] As List(Of String), ByVal [out] As List(Of String)) As Boolean
      'Destroy any existing dynamic parameters.
      DestroyArgumentParams([in] IsNot Nothing, [out] IsNot Nothing)

      'Now, create the dynamic parameter objects.
      If [in] IsNot Nothing Then
        For Each name As String In [in]
          CreateInputArgument(Integer.MaxValue, name)
        Next
      End If

      If [out] IsNot Nothing Then
        For Each name As String In [out]
          CreateOutputArgument(Integer.MaxValue, name)
        Next
      End If

      Params.OnParametersChanged()
      Return True
    End Function

    ''' <summary>
    ''' Removes the handler that CreateInputArgument attached and severs all wires before the
    ''' parameter is taken out of the list, so nothing stays linked to it. Indices outside 1 to
    ''' Count-1 are reported through ASSERT_Util.
    ''' </summary>
    Protected Function DestroyInputArgument(ByVal index As Integer) As Boolean
      If (index <= 0) Then ASSERT_Util.ASSERT(New Guid("{FBA9AB9D-5EDC-452a-8920-E7A0794DEF00}"), "Parameter index too low.")
      If (index >= Params.Input.Count) Then ASSERT_Util.ASSERT(New Guid("{4D48A05A-3D94-471e-AD00-4AB12C28880D}"), "Parameter index too high.")

      RemoveHandler Params.Input(index).ParamEvent, AddressOf OnParamEvent
      Params.Input(index).SeverAllConnections()
      Params.Input.RemoveAt(index)
      Params.OnParametersChanged()
      Return True
    End Function
    ''' <summary>
    ''' Creates an optional item-access script variable that shows hints, draws linked to this
    ''' component and is subscribed to OnParamEvent; an index past the end appends it.
    ''' </summary>
    Protected Function CreateInputArgument(ByVal index As Integer, ByVal name As String) As Boolean
      If (index <= 0) Then ASSERT_Util.ASSERT(New Guid("{02AD13C5-796B-42ae-A262-7E4390599AAC}"), "Parameter index too low.")

      index = Math.Min(index, Params.Input.Count)

      Dim oP As New Parameters.Param_ScriptVariable
      oP.Name = "Variable " & name
      oP.NickName = name
      oP.Optional = True
      oP.Access = GH_ParamAccess.item
      oP.ShowHints = True
      oP.Hints = Nothing
      oP.Attributes = New Attributes.GH_LinkedParamAttributes(oP, Me.Attributes)
      AddHandler oP.ParamEvent, AddressOf OnParamEvent

      Params.Input.Insert(index, oP)
      Params.OnParametersChanged()
      Return True
    End Function

    ''' <summary>
    ''' Works like DestroyInputArgument, but outputs have no event subscription to remove.
    ''' </summary>
    Protected Function DestroyOutputArgument(ByVal index As Integer) As Boolean
      If (index <= 0) Then ASSERT_Util.ASSERT(New Guid("{D309C82F-328F-41ce-8AF8-9F2E9AD4C607}"), "Parameter index too low.")
      If (index >= Params.Output.Count) Then ASSERT_Util.ASSERT(New Guid("{5810AAFB-D6E4-403d-9C2A-73BF14C49D70}"), "Parameter index too high.")

      Params.Output(index).SeverAllConnections()
      Params.Output.RemoveAt(index)
      Params.OnParametersChanged()
      Return True
    End Function
    ''' <summary>
    ''' Outputs are generic-object item parameters, with no hints and no event subscription.
    ''' </summary>
    Protected Function CreateOutputArgument(ByVal index As Integer, ByVal name As String) As Boolean
      If (index <= 0) Then ASSERT_Util.ASSERT(New Guid("{AFD696B5-E267-4c25-900C-1AB60CB3B3C4}"), "Parameter index too low.")

      index = Math.Min(index, Params.Output.Count)

      Dim oP As New Parameters.Param_GenericObject
      oP.Name = "Result " & name
      oP.NickName = name
      oP.Access = GH_ParamAccess.item
      oP.Attributes = New Attributes.GH_LinkedParamAttributes(oP, Me.Attributes)

      Params.Output.Insert(index, oP)
      Params.OnParametersChanged()
      Return True
    End Function

    ''' <summary>
    ''' Attached to every dynamic input, but does nothing when raised.
    ''' </summary>
    Protected Sub OnParamEvent(ByVal sender As IGH_Param, ByVal e As GH_ParamEventArgs)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{98C1124A-D4ED-4b2b-848D-11FAE8551625}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_CSNET_Script
      End Get
    End Property

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      'NOP
    End Sub

    Protected Overrides Function HtmlHelp_Source() As String
      Dim h As New GUI.HTML.GH_HtmlFormatter
      h.Title = "C# Scripting"
      h.Description = "This component is obsolete and has been replaced by a newer version."
      h.ContactURI = "help@support.example"
      Return h.HtmlFormat()
    End Function

#End Region

#Region "Obsolescence"
    ''' <summary>
    ''' Adds a warning and an info message to the writer and then returns whatever the base Write
    ''' returns.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      'This is an obsolete component we are going to lie and strike fear in the hearts of our enemies.
      writer.AddMessage("This C# Component has been marked as OBSOLETE and will not be serialized.", GH_IO.Serialization.GH_Message_Type.warning)
      writer.AddMessage("You should replace all old C# components with new ones.", GH_IO.Serialization.GH_Message_Type.info)
      Return MyBase.Write(writer)
    End Function
#End Region
  End Class
End Namespace
