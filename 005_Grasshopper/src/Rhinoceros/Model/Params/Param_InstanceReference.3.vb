' A hidden persistent parameter for GH_InstanceReference values that offers no prompting, no
' preview drawing and no default instance of its own. Its clipping box merges the boxes of every
' item in its volatile data. It reports baking as possible whenever it holds data, and it is
' marked hidden after every read.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Rhinoceros.Model.Params
  ''' <summary>
  ''' Represents a Rhino instance reference parameter.
  ''' </summary>
  Public Class Param_InstanceReference
    Inherits GH_PersistentGeometryParam(Of GH_InstanceReference)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Protected Overrides Function InstantiateT() As GH_InstanceReference
      Return Nothing
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_InstanceReference
      ' Returns Nothing for any input, so no preferred conversion is offered.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_InstanceReference) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_InstanceReference)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region " Interface "
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("ee589017-6093-4b5c-bcfb-19ed742996b0")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Resources.ParamModelInstanceReference
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim tag = ComponentGuid.ToString("D")
      ' Reuses the base help source and replaces each occurrence of this parameter's id, in D
      ' format, with another id string.
      Dim source = MyBase.HtmlHelp_Source().Replace(tag, "6d200a1a-2bfb-40db-87db-b1fa9f06d845")

      Return source
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      MyBase.Read(reader)
      ' Sets this shadowing Hidden to True after every read, so the parameter always comes back
      ' hidden.
      Hidden = True

      Return True
    End Function

    ''' <summary>
    ''' Shadows the base Hidden with its own auto-property, and this property is the one
    ''' IGH_PreviewObject sees.
    ''' </summary>
    Public Shadows Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is reported only in shaded preview mode.
        Return PreviewMode = GH_PreviewMode.Shaded
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Collects every GH_InstanceReference in all branches, skipping other items, and unions
        ' their clipping boxes starting from an empty box. With no items the result stays empty.
        Dim boxes = VolatileData.
                    AllData(True).
                    OfType(Of GH_InstanceReference).
                    Select(Function(item) item.ClippingBox)
        Dim box As BoundingBox = BoundingBox.Empty
        For Each itemBox In boxes
          box.Union(itemBox)
        Next

        Return box
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    End Sub
#End Region

#Region " Baking "
    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered as soon as any volatile item exists.
        Return VolatileDataCount > 0
      End Get
    End Property

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Uses the document's default attributes and passes them on to the overload that takes
      ' attributes.
      Dim att = doc.CreateDefaultAttributes
      BakeGeometry(doc, att, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    End Sub
#End Region

  End Class
End Namespace
