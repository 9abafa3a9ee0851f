' Carries vector-field goo between components as a plain, non-persistent parameter, with viewport
' preview as its only extra behaviour. The clipping box is the union of the boxes of all valid,
' non-null fields, and only the wire pass draws anything, through the base helper. The hidden flag
' is the only state kept for preview.
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a parameter holding a collection of vector fields.
  ''' </summary>
  Public Class Param_Field
    Inherits GH_Param(Of Types.GH_Field)
    Implements IGH_PreviewObject

    '================================================================================
    '   CONSTRUCTOR
    '================================================================================

    ''' <summary>
    ''' Initializes a new instance of the Param_Field class.
    ''' </summary>
    Public Sub New()
      ' Arguments are the display name, nickname, description, category and subcategory, in that
      ' order.
      MyBase.New(New GH_InstanceDescription("场", "Field", "包含一组向量场", "参数", "几何"))
    End Sub

    ''' <summary>
    ''' Backing field for Hidden; it defaults to False, so fields are drawn unless the user hides
    ''' them.
    ''' </summary>
    Private m_hidden As Boolean = False

    '================================================================================
    '   OVERRIDES
    '================================================================================

    ''' <summary>
    ''' Icon override for this param.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Field_24x24
      End Get
    End Property

    ''' <summary>
    ''' Exposure override for this param.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' OR-ed flags put the parameter in the septenary section, inside a dropdown.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3175E3EB-1AE0-4d0b-9395-53FD3E8F8A28}")
      End Get
    End Property

#Region "IGH_PreviewObject"
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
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

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Starting from Empty makes the first union return that field's box, and an empty box is
        ' returned when no field qualifies.
        Dim bbox As BoundingBox = BoundingBox.Empty
        If m_data.IsEmpty Then Return bbox

        ' Null entries are skipped by NonNulls and invalid fields by the IsValid check. For
        ' example, valid fields spanning x 0..1 and x 5..6 give a box spanning x 0..6.
        For Each fld As Types.GH_Field In m_data.NonNulls
          If fld.IsValid Then bbox.Union(fld.ClippingBox)
        Next
        Return bbox
      End Get
    End Property

    ''' <summary>
    ''' Fields add no shaded geometry, so the mesh pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' All visible output comes from this wire pass through the base helper.
      Preview_DrawWires(args)
    End Sub
#End Region

  End Class
End Namespace
