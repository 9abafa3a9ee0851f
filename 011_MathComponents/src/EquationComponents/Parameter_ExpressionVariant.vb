Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace EquationComponents
  ''' <summary>
  ''' An expression variable input. Whatever comes in is held as a GH_ParserVariantType, so the
  ''' components can read it as a GH_Variant and bind it to a variable of the expression under the
  ''' parameter's nickname.
  ''' </summary>
  Public Class Parameter_ExpressionVariant
    Inherits GH_Param(Of GH_ParserVariantType)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Variant", "V", "Expression variable", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_VariantParameter
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{6F3D1C1E-5B7A-4F61-9E0B-2B8E7C4A9D21}")
      End Get
    End Property
  End Class
End Namespace
