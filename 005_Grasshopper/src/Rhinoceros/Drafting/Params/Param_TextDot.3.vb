Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting.Params
Imports Rhino.Geometry

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Parameter for text dots. The interface members use Overloads, which hides the base members of
  ''' the same signature while mapping them to the interfaces, and they forward to the base.
  ''' </summary>
  Public Class Param_TextDot
    Inherits GH_PersistentGeometryParam(Of GH_TextDot)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Boilerplate Overrides"

    ''' <summary>
    ''' Provides an instance of the data type that can be handled by this goo class
    ''' instance.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function InstantiateT() As GH_TextDot
      ' Supplies an empty text dot goo that the base fills when it reads persistent data.
      Return New GH_TextDot()
    End Function


#End Region

#Region "Value Overriding"

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_TextDot
      ' These overrides only forward to the base.
      Return MyBase.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextDot) As GH_GetterResult
      Return MyBase.Prompt_Singular(value)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextDot)) As GH_GetterResult
      Return MyBase.Prompt_Plural(values)
    End Function

#End Region

#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("A5BB5615-CBC9-4279-8AAF-769CBC04B99D")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.secondary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    ''' <inheritdoc/>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Help text shown for this parameter.
      Return "<html>
<p>Manage a collection of Rhino Dimensions line styles.</p>
<p>Use this to pass Rhino modeling dimension line style objects to other components.</p>
</html>"
    End Function

    ''' <summary>
    ''' Reading is left entirely to the base.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

#Region "IGH_PreviewObject Methods"

    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.Hidden"/>
    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        ' Forwards to the base, so hiding and showing behave as in the base parameter.
        Return MyBase.Hidden
      End Get
      Set(value As Boolean)
        MyBase.Hidden = value
      End Set
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.IsPreviewCapable"/>
    Public Overloads ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview support and the clipping box come from the base.
        Return MyBase.IsPreviewCapable
      End Get
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.ClippingBox"/>
    Public Overloads ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return MyBase.ClippingBox
      End Get
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.DrawViewportMeshes(IGH_PreviewArgs)"/>
    Public Overloads Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      MyBase.DrawViewportMeshes(args)
    End Sub
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.DrawViewportWires(IGH_PreviewArgs)"/>
    Public Overloads Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      MyBase.DrawViewportWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Methods"

    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Geometry.IsBakeCapable"/>
    Public Overloads ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return MyBase.IsBakeCapable
      End Get
    End Property

    ''' <summary>
    ''' Bake all TextDot Line stored by this parameter.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="obj_ids">Roster of object Ids to append to.</param>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Baking of each stored text dot is left to the base.
      MyBase.BakeGeometry(doc, obj_ids)
    End Sub
    ''' <summary>
    ''' Bake all TextDot Line stored by this parameter.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="att">
    ''' Attributes that should be assigned to all baked geometry.
    ''' </param>
    ''' <param name="obj_ids">Roster of object Ids to append to.</param>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The attributes given apply to every baked object.
      MyBase.BakeGeometry(doc, att, obj_ids)
    End Sub

#End Region

  End Class
End Namespace
