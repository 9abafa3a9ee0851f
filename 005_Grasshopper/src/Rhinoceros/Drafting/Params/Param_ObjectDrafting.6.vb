Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Drafting.Params

    ''' <summary>
    ''' Represents a Rhino object drafting parameter, holding object drafting attribute collections.
    ''' </summary>
    Public Class Param_ObjectDrafting
        Inherits GH_ModelDataParam(Of GH_ObjectDrafting)

#Region " Component Ovject "

        ''' <summary>
        ''' Gets the unique ID for this object.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions refer to this parameter by this ID, so it must not change.
                Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
            End Get
        End Property

        ''' <summary>
        ''' Gets the exposure of this parameter.
        ''' This parameter is hidden.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

#End Region

#Region " Component Icon "

        ''' <summary>
        ''' Provides an Icon for the component.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
            End Get
        End Property

#End Region

#Region " Component Constructor "

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_ObjectDrafting" /> class.
        ''' </summary>
        Sub New()
            ' The full and short names here are what the canvas and menus show for this parameter.
            MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Rhino", "Objects"))
        End Sub

#End Region

#Region " Optional Functions "

        ''' <summary>
        ''' Cast an object to a <see cref="GH_ObjectDrafting" /> instance.
        ''' </summary>
        ''' <param name="data">Data to cast.</param>
        ''' <returns>New object drafting instance on success, Nothing on error.</returns>
        Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDrafting
            ' Only Attributes instances convert, through the conversion defined on
            ' GH_ObjectDrafting; any other input reaches that conversion as Nothing.
            Return CType(TryCast(data, GH_ObjectDrafting.Attributes), GH_ObjectDrafting)
        End Function

#End Region

    End Class

End Namespace
