' Defines the Surface parameter, which holds GH_Surface geometry that can be persisted, picked in
' Rhino, previewed as meshes and wires, and baked. It adds a Reparameterize option: a context-menu
' toggle flips m_reparameterize and expires the solution, and OnVolatileDataCollected then
' rewrites each collected surface whose face domain is not already 0 to 1 in both directions. The
' same flag adds a state tag to the parameter and is saved and restored through Write and Read,
' and Read also accepts an older key name.
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Runtime
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Constructor"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Surface", "Srf", "Represents a collection of 3D Surfaces", "Params", "Geometry"))
    End Sub
#End Region

#Region "Instantiate"
    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface
    End Function
#End Region

#Region "Prompt"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      value = GH_SurfaceGetter.GetSurface()
      ' A Nothing surface from the getter is reported as cancel.
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      values = GH_SurfaceGetter.GetSurfaces
      ' Both a Nothing list and an empty list are reported as cancel.
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
#End Region

#Region "UI/Appearance"
    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' While the option is on, the reparameterize marker is shown alongside the base tags.
        If m_reparameterize Then tags.Add(New GH_StateTag_Reparameterize)
        Return tags
      End Get
    End Property

    Public Overloads Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendDerivedItems(iMenu)

      ' Output parameters get no Reparameterize item, although the base items above are still
      ' appended.
      If (Kind = GH_ParamKind.output) Then Exit Sub
      GH_DocumentObject.Menu_AppendSeparator(iMenu)
      ' The item's checked state mirrors m_reparameterize, and clicking it calls
      ' Menu_ReparameterizeClicked.
      GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, Nothing, True, m_reparameterize)

    End Sub
    Private m_reparameterize As Boolean = False
    Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      m_reparameterize = Not m_reparameterize
      ' A new setting takes effect only when data is collected again, and this expiry makes that
      ' happen.
      Me.ExpireSolution(True)
    End Sub

    Public Overloads Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html_ As New GH_HtmlFormatter(Me)
      html_.Title = "Surface parameter"
      html_.Description = "Represents a collection of Surface geometry. Surface geometry is the common denominator of all surface types in Grasshopper."
      html_.ContactURI = "info@developer.example"

      html_.AddRemark("Surface data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing surface object, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("Surface geometry in Grasshopper supports trim curves, which differentiates it from OpenNurbs surfaces. Components that deal with surfaces, are often smart enough to take trims into account as well. If you want to operate on the underlying base surface, you must first untrim it using the Untrim Component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("Surface geometry can have any intrinsic parameter domain, depending on what subtype of surface is represented and the method of creation that was used. However, by enabling the 'Reparameterize' option in Parameter menu, all local surfaces will be forced unit domains in both u and v directions (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("Surface geometry can instantiate itself from all other surface types such as Spheres, Cylinders Single-Face Breps and Cones (incomplete list).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html_.HtmlFormat
    End Function
#End Region

#Region "Viewport Previews"
    Private m_hidden As Boolean = False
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
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Surfaces are shaded as well as drawn as wires.
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      Dim id As Guid
      ' Null slots are skipped, and an id is appended only when baking succeeds, so obj_ids can
      ' gain fewer entries than there are items.
      For Each item As IGH_BakeAwareData In m_data
        If item Is Nothing Then Continue For
        If item.BakeGeometry(doc, att, id) Then
          obj_ids.Add(id)
        End If
      Next
    End Sub
#End Region

    Protected Overrides Sub OnVolatileDataCollected()
      ' The base collection runs first, so m_data already holds the fresh surfaces before any
      ' domain is changed.
      MyBase.OnVolatileDataCollected()

      If (m_reparameterize) Then
        For Each branch As List(Of GH_Surface) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            Dim goo As GH_Surface = branch(i)
            ' Null slots in a branch are left untouched.
            If (goo Is Nothing) Then Continue For
            Dim du As Interval = goo.Face.Domain(0)
            Dim dv As Interval = goo.Face.Domain(1)
            ' Faces that already span exactly 0 to 1 in both u and v are skipped. The comparison
            ' is exact, so a domain such as 0 to 0.9999999 is still rewritten.
            If (du.T0 = 0.0 AndAlso du.T1 = 1.0 AndAlso dv.T0 = 0.0 AndAlso dv.T1 = 1.0) Then Continue For

            ' SetDomain is called on the duplicate rather than on goo, and the branch slot is then
            ' swapped to that duplicate. For example, a face with u from 2 to 7 and v from 0 to 3
            ' is replaced by a surface whose u and v both run from 0 to 1.
            Dim cp As GH_Surface = goo.DuplicateSurface()
            cp.Face.SetDomain(0, New Interval(0.0, 1.0))
            cp.Face.SetDomain(1, New Interval(0.0, 1.0))
            branch(i) = cp
          Next
        Next
      End If

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property

#Region "Serialization"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The key is written only when the option is on, so files saved with it off carry no entry
      ' and Read falls back to False.
      If m_reparameterize Then writer.SetBoolean("Reparameterize", m_reparameterize)
      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' The flag is reset first, so a file with neither key leaves the option off even if this
      ' instance had it on before reading.
      m_reparameterize = False
      ' The UnitizeStream key takes precedence when it exists; otherwise Reparameterize is tried,
      ' and if that key is absent the flag stays False.
      If (reader.ItemExists("UnitizeStream")) Then
        m_reparameterize = reader.GetBoolean("UnitizeStream")
      Else
        reader.TryGetBoolean("Reparameterize", m_reparameterize)
      End If
      Return rc
    End Function
#End Region
  End Class
End Namespace
