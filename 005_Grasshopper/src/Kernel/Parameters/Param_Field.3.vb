' Defines a viewport-previewable parameter that holds vector field values. Preview is wire-only:
' the mesh pass draws nothing, and the wire pass hands off to the shared base drawing routine. The
' clipping box is built here from the stored fields so the viewport can frame them.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports My.Resources
Imports Grasshopper
Imports System.Data.OleDb
Imports System

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Field
  Inherits GH_Param(Of GH_Field)
  Implements IGH_PreviewObject
    ' Constructors
    Public Sub New()
    MyBase.New(New GH_InstanceDescription("Field", "Field", "Contains a collection of vector fields", "Params", "Geometry"))
  End Sub

  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return Res_ObjectIcons.Param_Field_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' The exposure flags are combined bitwise, so the object sits in the seventh toolbar tier
      ' and is shown inside a dropdown.
      Return GH_Exposure.septenary Or GH_Exposure.dropdown
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
        Return New Guid("{3175E3EB-1AE0-4d0b-9395-53FD3E8F8A28}")
    End Get
  End Property

  Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return m_hidden
    End Get
    Set(value As Boolean)
      m_hidden = value
    End Set
  End Property
    ''' <summary>
    ''' Backing store for Hidden; new instances start visible in the preview.
    ''' </summary>
    Private m_hidden As Boolean = False

  Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get

      ' Starts from the empty box, so unioning the first valid field simply adopts that field's
      ' box.
      Dim bbox = BoundingBox.Empty
      ' With no data at all, the empty box is returned and the viewport has nothing to fit.
      If m_data.IsEmpty Then Return bbox
      For Each fld As GH_Field In m_data.NonNulls
        ' NonNulls already skips null entries; invalid fields are skipped here so their boxes do
        ' not distort the result.
        If fld.IsValid Then
          bbox.Union(fld.ClippingBox)
        End If
      Next
      Return bbox
    End Get
  End Property

  ''' <summary>
  ''' Fields contribute no shaded geometry; their whole preview is drawn in the wire pass.
  ''' </summary>
  Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    'none
  End Sub


  Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Preview_DrawWires(args)
  End Sub

  End Class
End Namespace
