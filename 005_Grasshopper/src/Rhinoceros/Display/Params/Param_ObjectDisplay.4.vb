Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects.Tables
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  '''     Parameter that contains the display attributes of Rhino objects.
  ''' </summary>
  Public Class Param_ObjectDisplay
    Inherits GH_ModelDataParam(Of GH_ObjectDisplay)
    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This Guid identifies the parameter type in saved definitions, so it must never change.
        Return New Guid("{CE3D0672-FBED-4332-84B9-6F895DAD48FA}")
      End Get
    End Property
    ''' <value>Always Returns GH_Exposure.hidden.</value>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    ''' <summary>
    ''' Gets the module icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ObjectDisplay" /> class.
    ''' </summary>
    Sub New()
      ' Unlike the content parameters, this class overrides no prompt or menu members, so the base
      ' class behaviour applies.
      MyBase.New(New GH_InstanceDescription("Object Display", "Display", "Contains a collection of object display attributes", "Params", "Objects"))
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDisplay
      ' Conversion of incoming data is left entirely to GH_ObjectDisplay.PreferredCast.
      Return GH_ObjectDisplay.PreferredCast(data)
    End Function
  End Class
End Namespace
