' Declares a hidden persistent parameter for object drafting attributes, built on the model-data
' parameter base. Its identity, names, icon and panel placement are fixed values. All incoming
' data is converted by handing it to ObjectDrafting.Cast.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Drafting.Params
    ' A preset class to handle the object drafting attributes.
    Public NotInheritable Class Param_ObjectDrafting
        Inherits ModelDataParam(Of ObjectDrafting)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("AE26C08C-3CA4-4FD5-AF73-497DBCD626A3")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Hidden exposure keeps the parameter off the toolbar panels.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
        End Sub

        ''' <summary>
        ''' Whatever ObjectDrafting.Cast returns, including Nothing, is the result.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectDrafting
            Return ObjectDrafting.Cast(data)
        End Function
    End Class
End Namespace
