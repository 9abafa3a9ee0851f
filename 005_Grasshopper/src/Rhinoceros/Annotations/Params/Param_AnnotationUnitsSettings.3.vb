Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  ''' <summary>
  ''' Model data parameter for GH_AnnotationUnitsSettings values.
  ''' </summary>
  Public Class Param_AnnotationUnitsSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationUnitsSettings)

#Region "Object Identity"
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' Each call builds a fresh Guid from this fixed literal, so the result never changes; the
        ' literal identifies this parameter type and must stay distinct from other parameters'
        ' IDs.
        Return New Guid("{3931453F-7CF4-47DF-BE27-7ED0812FC420}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' With hidden exposure the parameter does not appear in the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_units_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Only GH_AnnotationUnitsSettings instances, including derived types, pass. Any other input
    ''' returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationUnitsSettings
      Select Case True
        ' The first True case wins, and DirectCast cannot fail after the matching TypeOf test.
        Case TypeOf data Is GH_AnnotationUnitsSettings : Return DirectCast(data, GH_AnnotationUnitsSettings)
        ' Nothing and values of unrelated types both reach this branch, because TypeOf on Nothing
        ' evaluates to False.
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
