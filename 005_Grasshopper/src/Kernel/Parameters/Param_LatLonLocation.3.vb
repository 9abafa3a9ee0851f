' Declares a parameter that stores longitude/latitude coordinates as GH_LonLatCoordinate values.
' It is hidden from the toolbar. Both command-line prompts refuse with cancel, so values can
' arrive only through wires or the multiline text editor of the base class.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino.Input.Custom


Namespace Grasshopper.Kernel.Parameters


    ''' <summary>
    ''' Provides a parameter for longitude/latitude locations.
    ''' The data is stored in Grasshopper.Kernel.Types.GH_LonLatCoordinate.
    ''' </summary>
    Public Class Param_LatLonLocation
        Inherits GH_PersistentParam(Of GH_LonLatCoordinate)
        ''' <summary>
        ''' Initializes a new instance of the Param_LatLonLocation class.
        ''' </summary>
        Public Sub New()
            ' Supplies the display name, nickname, description and the two grouping labels to the
            ' base class.
            MyBase.New(New GH_InstanceDescription("位置", "Loc", "包含一组经纬度坐标", "初始", "几何"))
        End Sub


        #Region " IGH_InstanceDescription "

        ''' <summary>
        ''' This region overrides the typical component interface.
        ''' </summary>

        Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
            ' Empty coordinate instance created whenever the base class needs a blank value.
            Return New GH_LonLatCoordinate()
        End Function


        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Hidden exposure keeps this parameter off the toolbar panels. It can still be
                ' created in code or loaded from files.
                Return GH_Exposure.hidden
            End Get
        End Property


        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identity used to recognise this parameter type in saved definitions.
                Return New Guid("{87391AF3-35FE-4A40-B001-2BD4547CCD45}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Location_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName As String
            Get
                ' The type name shown to users, for example in menu texts built from TypeName.
                Return "Location"
            End Get
        End Property

        #End Region

        #Region "Custom UI methods"
        ''' <summary>
        ''' This region overrides any UI elements on the standard context menu.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LonLatCoordinate)) As GH_GetterResult
            ' Command-line entry is not offered, so any request for several values ends as cancel.
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
            ' A single value cannot be picked either; the request returns cancel immediately.
            Return GH_GetterResult.cancel
        End Function


        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            ' The multiline text editor is the only manual way to set values here.
            Return Menu_CreateMultilineTextEditItem()
        End Function
        #End Region

    End Class

End Namespace
