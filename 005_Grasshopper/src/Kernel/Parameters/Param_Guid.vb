' Declares the persistent Guid parameter, whose items are object ids picked from the Rhino
' document. The two prompt overrides run a GetObject session and map its outcome with Select Case.
' An object result writes the picked ids and reports success. Every other result reports cancel
' and leaves the value untouched. Icon, exposure, help text and the fixed ComponentGuid describe
' the type to the interface.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects


Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Grasshopper Guid parameter.
    ''' </summary>
    Public Class Param_Guid
        Inherits GH_PersistentParam(Of GH_Guid)

#Region " Properties and inheritance "

        ''' <summary>
        ''' Initializes a new instance of the Param_Guid class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Guid", "ID", "Contains a collection of Globally Unique Identifiers", "Params", "Primitive"))
        End Sub

        ''' <summary>
        ''' Factory for the blank GH_Guid item.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_Guid
            Return New GH_Guid()
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Guid) As GH_GetterResult
            Dim go As New Rhino.Input.Custom.GetObject()
            go.SetCommandPrompt("Object reference ID")
            ' Preselected objects are not used, so the pick always happens during the prompt.
            go.EnablePreSelect(False, True)
            ' Empty input is not accepted as an answer, so pressing Enter alone cannot produce the
            ' Object result.
            go.AcceptNothing(False)

            Select Case go.Get()
                Case Rhino.Input.GetResult.Object
                    ' When the caller already holds a goo, its Value is replaced in place.
                    ' Otherwise a new GH_Guid wraps the id of the first picked object.
                    If value Is Nothing Then
                        value = New GH_Guid(go.Object(0).ObjectId)
                    Else
                        value.Value = go.Object(0).ObjectId
                    End If
                    Return GH_GetterResult.success
                ' Covers cancel, escape and every other non-object result, leaving the ByRef value
                ' as it was passed in.
                Case Else
                    Return GH_GetterResult.cancel
            End Select
        End Function

        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Guid)) As GH_GetterResult
            Dim go As New Rhino.Input.Custom.GetObject()
            go.SetCommandPrompt("Object reference IDs")
            go.EnablePreSelect(False, True)
            go.AcceptNothing(False)

            ' A minimum of 1 and a maximum of 0 let the user pick any number of objects, as long
            ' as there is at least one.
            Select Case go.GetMultiple(1, 0)
                Case Rhino.Input.GetResult.Object
                    ' Ids are appended, so a list passed in keeps its existing items. Picking
                    ' three objects adds three entries at the end.
                    If value Is Nothing Then
                        value = New List(Of GH_Guid)
                    End If

                    For i As Integer = 0 To go.ObjectCount - 1
                        value.Add(New GH_Guid(go.Object(i).ObjectId))
                    Next
                    Return GH_GetterResult.success
                Case Else
                    Return GH_GetterResult.cancel
            End Select
        End Function

        ''' <summary>
        ''' The secondary and dropdown flags are combined with Or, so both apply to the parameter.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Guid_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page from a title, a description and one remark, then renders it.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me)
            html.Title = "Guid parameter"
            html.Description = "Represents a collection of Guids. Guid parameters are capable of storing persistent data. " + _
                            "You can set the persistent records through the parameter menu."
            html.ContactURI = "support@example.com"
            html.AddRemark("Guid parameters can instantiate themselves from properly formatted Strings, referenced objects and " + _
                        "-if all else fails- object names. If you supply a String which is not a valid ID format, Grasshopper " + _
                        "will iterate over the current document and try to find the first object with a name that equals the given String.", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
            Return html.HtmlFormat()
        End Function

#End Region


        ''' <summary>
        ''' Guid used to uniquely identify this parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' A new Guid is parsed from the same constant text on each call, so all instances
                ' report the same type identity.
                Return New Guid("{FAF6E3BB-4C84-4cbf-BD88-6D6A0DB5667A}")
            End Get
        End Property


    End Class

End Namespace
