' Defines the GUID parameter, whose values are identifiers of Rhino objects picked in the
' viewport. Single and plural prompts both use an object getter with pre-selection disabled and an
' empty response refused. Each picked object reference contributes its m_uuid as one GH_Guid. Any
' outcome other than a completed pick reports cancel.
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Namespace Grasshopper.Kernel.Parameters
   ''' <summary>
   ''' Parameter describing Guids.
   ''' </summary>
   Public Class Param_Guid
      Inherits GH_PersistentParam(Of GH_Guid)

#Region " Constructors "

      ''' <summary>
      ''' Create a new GuidParameter.
      ''' </summary>
      Public Sub New()
         MyBase.New(New GH_InstanceDescription("Guid", "ID", "Represents a list of GUIDs", "Params", "Primitive"), False)
      End Sub

#End Region

#Region " GUI and Prompt "

      Protected Overrides Function InstantiateT() As Types.GH_Guid
         Return New GH_Guid
      End Function

      ''' <summary>
      ''' Requires exactly one picked object. When the caller passes an existing GH_Guid, that
      ''' instance is updated in place. Only when the value is Nothing is a new GH_Guid created.
      ''' </summary>
      Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Guid) As IRhinoCommand.result

         Dim goo As New MRhinoGetObject
         With goo
            .SetCommandPrompt("Object reference ID")
            ' Objects selected before the prompt are ignored, so the user must pick during this
            ' command.
            .EnablePreSelect(False)
            .AcceptNothing(False)
         End With

         Select Case goo.GetObjects(1, 1)
            Case IRhinoGet.result.object
               If (value Is Nothing) Then
                  value = New GH_Guid(DirectCast(goo.Object(0), OnObjRef).m_uuid)
               Else
                  value.Value = DirectCast(goo.Object(0), OnObjRef).m_uuid
               End If
               Return IRhinoCommand.result.success
            Case Else
               Return IRhinoCommand.result.cancel
         End Select

      End Function

      ''' <summary>
      ''' Asks for at least one object and appends a GH_Guid for each returned reference, in index
      ''' order, to the caller's list. Nothing is appended on cancel.
      ''' </summary>
      Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of Types.GH_Guid)) As IRhinoCommand.result

         Dim goo As New MRhinoGetObject
         With goo
            .SetCommandPrompt("Object reference IDs")
            .EnablePreSelect(False)
            .AcceptNothing(False)
         End With

         Select Case goo.GetObjects(1, 0)
            Case IRhinoGet.result.object
               Dim i As Integer
               ' The loop follows ObjectCount, so it handles however many references the getter
               ' returns.
               For i = 0 To goo.ObjectCount - 1
                  value.Add(New GH_Guid(DirectCast(goo.Object(i), OnObjRef).m_uuid))
               Next
               Return IRhinoCommand.result.success
            Case Else
               Return IRhinoCommand.result.cancel
         End Select

      End Function

      Public Overrides ReadOnly Property Exposure() As GH_Exposure
         Get
            Return GH_Exposure.secondary
         End Get
      End Property
      Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
         Get
            Return My.Resources.Default_24x24_GuidParameter
         End Get
      End Property
      Protected Friend Overrides Function HtmlHelp_Source() As String

         Dim HTML_GH_Param As New GUI.HTML.GH_HtmlFormatter(Me)
         With HTML_GH_Param
            .Title = "Guid parameter"
            .Description = "Represents a list of Guids. Guid parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            .ContactURI = "contact@support.example"
            .AddRemark("Guid parameters can instantiate themselves from properly formatted Strings, referenced objects and -if all else fails- object names. If you supply a String which is not a valid ID format, Grasshopper will iterate over the current document and try to find the first object with a name that equals the given String.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

         End With

         Return HTML_GH_Param.HtmlFormat

      End Function

#End Region

#Region " I/O "

      Public Overrides ReadOnly Property ComponentGuid() As System.Guid
         Get
            Return New Guid("{FAF6E3BB-4C84-4cbf-BD88-6D6A0DB5667A}")
         End Get
      End Property

#End Region

   End Class
End Namespace
