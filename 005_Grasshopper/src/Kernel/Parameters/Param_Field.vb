' Defines a Grasshopper parameter that stores vector fields and previews them in Rhino viewports.
' Unlike the persistent geometry parameters, it has no picking or casting overrides; it supplies
' only identity, UI placement and preview. Preview bounds are gathered here by uniting the
' clipping boxes of the valid, non-null fields. Wire drawing is passed to the inherited helper,
' and no shaded meshes are drawn.
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Field
    Inherits GH_Param(Of GH_Field)
    Implements IGH_PreviewObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Field", "Field", "Contains a collection of vector fields", "Params", "Geometry"))
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Field_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3175E3EB-1AE0-4d0b-9395-53FD3E8F8A28}")
      End Get
    End Property

#Region "Preview"

    ''' <summary>
    ''' Flag, which allows disabling the preview of an IGH_PreviewObject.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set
        m_hidden = Value
      End Set
    End Property
    ''' <summary>
    ''' Starts as False, so previews show by default.
    ''' </summary>
    Private m_hidden As Boolean = False

    ''' <summary>
    ''' The IGH_PreviewObject interface exposes methods, which Grasshopper can call to preview an object in a Rhino Document.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Starting from BoundingBox.Empty means a set of fields that is empty or entirely invalid
        ' yields an empty box.
        Dim result As BoundingBox = BoundingBox.Empty

        If m_data.IsEmpty Then
          Return result
        End If

        For Each field In m_data.NonNulls
          ' Invalid fields are skipped so their boxes cannot widen the result; NonNulls has
          ' already excluded null entries.
          If Not field.IsValid Then
            Continue For
          End If

          result.Union(field.ClippingBox)
        Next field

        Return result
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Nothing to do, Field does not generate mesh preview geometry.
    End Sub

    ''' <summary>
    ''' Fields draw only as wires, through the inherited helper.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

  End Class
End Namespace
