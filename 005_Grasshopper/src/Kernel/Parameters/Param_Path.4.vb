Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Holds file or folder paths as plain strings. Nothing in this class checks that a stored
    ''' value is a well-formed path.
    ''' </summary>
    Public Class Param_Path
        Inherits GH_PersistentParam(Of GH_String)


        ''' <summary>
        ''' Instantiate a new param path.
        ''' </summary>
        Public Sub New()
            ' Registers under Params, Primitive, with the short name "Uri".
            MyBase.New(New GH_InstanceDescription("Uri path", "Uri", "Represents a collection of file or folder paths", "Params", "Primitive"))
        End Sub

        ''' <summary>
        ''' Builds a new GH_String on every call, so each caller gets its own instance and none
        ''' share state.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_String
            Return New GH_String
        End Function

        ''' <summary>
        ''' Read-only and fixed, so no instance can change where the parameter is shown.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Hidden exposure keeps this parameter off the toolbar panels.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
            ' Always reports cancel, so single-value picking never yields a value through this
            ' override.
            Return GH_GetterResult.cancel
        End Function

        Protected Function Prompt_SingleFile(ByRef value As GH_String) As GH_GetterResult
            Dim ofd As OpenFileDialog = New OpenFileDialog
        End Function
        Protected Function Prompt_SingleFolder(ByRef value As GH_String) As GH_GetterResult
        End Function
        Protected Function Prompt_SingleUrl(ByRef value As GH_String) As GH_GetterResult
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
        End Function

        ''' <summary>
        ''' Reads the 24x24 bitmap from the compiled resources on each access; the property stores
        ''' no copy of its own.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Path_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page by filling a GH_HtmlFormatter tied to this parameter and then
        ''' rendering it. Title, description, contact and both remarks must be set before HtmlFormat
        ''' is read, because the page is produced from whatever the formatter holds at that point.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As GUI.HTML.GH_HtmlFormatter = New GUI.HTML.GH_HtmlFormatter(Me)
            H.Title = "Path parameter"
            H.Description = "Represents a collection of Uri path strings. Path parameters are capable of storing persistent data. " & _
                            "You can set the persistent records through the parameter menu."
            H.ContactURI = "author@example.com"
            ' Both remarks use black on white, so they look the same and appear in the order they
            ' are added.
            H.AddRemark("Path parameters are used by components which need to read or write data to local or remote files/folders.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            ' This remark matches the class itself, which stores any string without checking that
            ' it is a valid path.
            H.AddRemark("Since it is not possible to verify the validity of a Uri format, it is usually better to specify a persistent value rather than to inherit String data from elsewhere which may or may not be a valid Uri.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return H.HtmlFormat
        End Function

        ''' <summary>
        ''' Builds a new Guid from the same constant text on each call, so every value returned
        ''' compares equal and the identity never changes between calls or sessions.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{6F54D4B5-3D9D-483f-A46C-1DF63881122B}")
            End Get
        End Property

    End Class

End Namespace
