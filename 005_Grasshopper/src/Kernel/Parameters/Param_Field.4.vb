' Holds GH_Field values in a non-persistent parameter and shows them in the Rhino viewports
' through IGH_PreviewObject. The viewport asks ClippingBox for the region to draw in and then
' calls the two draw methods. Only DrawViewportWires hands work on, to the base Preview_DrawWires
' helper. m_hidden carries the show or hide choice for this instance.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Defines a param that can contain vector fields.
  ''' </summary>
  Public Class Param_Field
    Inherits GH_Param(Of GH_Field)
    Implements IGH_PreviewObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("场", "场", "包含场向量的集合", "参数", "几何"))
    End Sub

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Field_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3175E3EB-1AE0-4d0b-9395-53FD3E8F8A28}")
      End Get
    End Property


#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Preview visibility for this instance. It starts False, so a new field parameter is shown.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public Overloads ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim b_box As BoundingBox = BoundingBox.Empty
        ' With no data the loop is skipped and BoundingBox.Empty is returned unchanged.
        If m_data.IsEmpty Then
          Return b_box
        End If

        ' Only non-null fields that report IsValid grow the box. With three fields of which one is
        ' invalid, the result is the union of the other two boxes. If none qualify, the result
        ' stays BoundingBox.Empty.
        For Each f In m_data.NonNulls
          If f.IsValid Then
            b_box.Union(f.ClippingBox)
          End If
        Next
        Return b_box
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region
  End Class
End Namespace
