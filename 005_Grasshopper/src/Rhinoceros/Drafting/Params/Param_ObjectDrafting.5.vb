Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Hidden parameter that carries object drafting attributes.
  ''' </summary>
  Public Class Param_ObjectDrafting
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_ObjectDrafting)

#Region "Fundamentals"

    ''' <summary>
    ''' Gets the unique ID for this parameter instance.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ObjectDrafting"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
    End Sub

#End Region

    ''' <summary>
    ''' This is the method that actually does the data cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDrafting
      ' Only GH_ObjectDrafting.Attributes is converted. For other inputs TryCast yields Nothing
      ' before the conversion is applied.
      Return CType(TryCast(data, GH_ObjectDrafting.Attributes), GH_ObjectDrafting)
    End Function

  End Class

End Namespace
