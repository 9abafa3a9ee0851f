Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Display

Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Mesh parameter that can store persistent meshes, either referenced from the model or inherited
  ''' from other components.
  ''' </summary>
  Public Class Param_Mesh : Inherits GH_PersistentGeometryParam(Of GH_Mesh)

#Region " Constructors "
    ''' <summary>
    ''' The last argument, False, is passed to the base constructor unchanged, after the name,
    ''' nickname, description, category and subcategory strings.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh", "Mesh", "Represents a list of 3D Polygon Meshes", "Params", "Geometry"), False)
    End Sub
    ''' <summary>
    ''' Gives the generic base a new, empty GH_Mesh each time it asks for an instance of its item
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh
    End Function
#End Region

#Region " Prompting "
    ''' <summary>
    ''' Exactly one selected mesh succeeds. No result cancels, and any other count returns failure
    ''' with value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As IRhinoCommand.result
      ' Both flags are False here, while the plural prompt passes True for both; a Nothing result
      ' is treated as an aborted pick.
      Dim meshes As List(Of GH_Mesh) = GH_Mesh.GetMesh("Mesh object to reference", False, False)
      If meshes Is Nothing Then Return IRhinoCommand.result.cancel
      ' A count of zero also falls through to failure here, whereas the plural prompt treats an
      ' empty selection as a cancel.
      If meshes.Count = 1 Then
        value = meshes(0)
        Return IRhinoCommand.result.success
      End If

      Return IRhinoCommand.result.failure
    End Function
    ''' <summary>
    ''' A missing or empty selection cancels. Otherwise the meshes are appended to value without
    ''' clearing it.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal value As List(Of GH_Mesh)) As IRhinoCommand.result
      Dim meshes As List(Of GH_Mesh) = GH_Mesh.GetMesh("Mesh objects to reference", True, True)
      If meshes Is Nothing Then Return IRhinoCommand.result.cancel
      ' Because Nothing and zero both cancel and anything else succeeds, this prompt never returns
      ' failure.
      If meshes.Count = 0 Then Return IRhinoCommand.result.cancel

      ' Existing items stay in place, so a list already holding 2 meshes plus 3 new picks ends
      ' with 5 entries.
      value.AddRange(meshes)

      Return IRhinoCommand.result.success
    End Function
#End Region

#Region " Settings "

#End Region

#Region " Data Flow & Preview "

    ''' <summary>
    ''' Always True, so this parameter always reports itself as able to preview, and its preview
    ''' comes from CreatePreviewBucket.
    ''' </summary>
    Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Builds the preview from the current volatile data. Null items and items without an
    ''' underlying mesh are skipped, so the bucket may hold an empty list.
    ''' </summary>
    Protected Overrides Function CreatePreviewBucket() As IGH_ConduitBucket
      Dim mesh_list As New List(Of OnMesh)
      ' Each item yielded by the volatile data is checked twice before its mesh is collected.
      For Each mesh As GH_Mesh In Me.m_VolatileData
        If (mesh Is Nothing) Then Continue For
        ' A GH_Mesh wrapper can exist without an inner OnMesh, so this check is separate from the
        ' null check on the wrapper itself.
        If (mesh.Mesh Is Nothing) Then Continue For
        mesh_list.Add(mesh.Mesh)
      Next

      ' The bucket receives this parameter and the filtered list, so 3 items with one Nothing give
      ' it a list of 2 meshes.
      Dim iBucket As New GH_MeshBucket(Me, mesh_list)
      Return iBucket
    End Function

#End Region

#Region " Object Representation & Attributes "
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary exposure sets the tier of this parameter in the interface.
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_MeshParameter
      End Get
    End Property

    ''' <summary>
    ''' The formatter is bound to this parameter, then given a title, description, contact and four
    ''' remarks, each drawn black on white, before HtmlFormat renders the final string.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Mesh parameter"
      html.Description = "Represents a list of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. Meshes in Rhino consist solely of triangles and quads. " & _
       "Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. Meshes can optionally contain vertex texture coordinates and colours as well."

      html.ContactURI = "support@plugin.example"

      html.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' A new Guid is built on every read, but from the same literal, so the value stays the
        ' same as long as this string is left unchanged.
        Return New System.Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property
#End Region

  End Class
End Namespace
