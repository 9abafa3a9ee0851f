' Defines a persistent geometry parameter for surfaces. Surfaces can be picked interactively, are
' previewed as both meshes and wires, and can be passed to rendering and baked. The class adds one
' option of its own, Reparameterize. That option is a menu toggle kept in m_reparameterize; it is
' shown as a state tag, saved with the document and cleared by RemoveEffects. When the flag is
' set, OnVolatileDataCollected runs after the base collection. It replaces every surface whose
' face domain is not already 0 to 1 in both directions with a duplicate that has unit domains. The
' preview, render and bake members all read that same rewritten m_data tree.
Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Linq
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Surface", "Srf", "Contains a collection of generic surfaces", "Params", "Geometry"))
    End Sub

#End Region

    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface
    End Function

#Region "Menu creation"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      ' Delegates to the interactive surface getter. Nothing means the user aborted.
      value = GH_SurfaceGetter.GetSurface()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      values = GH_SurfaceGetter.GetSurfaces()
      ' An empty selection counts as a cancel, so success always carries at least one surface.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Surface Unitize"
    ''' <summary>
    ''' The Reparameterize option. It is off by default, and Read resets it to off unless the
    ''' document says otherwise.
    ''' </summary>
    Private m_reparameterize As Boolean = False

    Public Overrides Sub RemoveEffects()
      ' Resetting the flag here makes it one of the effects removed together with the base class's
      ' own.
      MyBase.RemoveEffects()
      m_reparameterize = False
    End Sub

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The tag appears only while the option is on, so the canvas shows that the data is being
        ' remapped.
        If m_reparameterize Then tags.Add(New GH_StateTag_Reparameterize())
        Return tags
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The item is created checked when the option is on. It is then passed to Menu_MoveItem
      ' together with the names of the other data-modifier items.
      Menu_MoveItem(Menu_AppendItem(menu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_reparameterize), "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Toggling flips the flag. For an output parameter the owning component is expired too, so
      ' its data is produced again and passes through the new setting.
      m_reparameterize = (Not m_reparameterize)
      If (Me.Kind = GH_ParamKind.output) Then Me.ExpireOwner()
      Me.ExpireSolution(True)
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Surface"
      End Get
    End Property
#End Region

#Region "Help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Surface parameter"
      html.Description = "Represents a collection of Surface geometry. Surface geometry is the common denominator of all surface types in Grasshopper."
      html.ContactURI = "support@maker.example"
      html.AddRemark("Surface data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing " & _
      "surface object, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Surface geometry in Grasshopper supports trim curves, which differentiates it from OpenNurbs surfaces. " & _
      "Components that deal with surfaces, are often smart enough to take trims into account as well. If you want to operate " & _
      "on the underlying base surface, you must first untrim it using the Untrim Component.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Surface geometry can have any intrinsic parameter domain, depending on what subtype of surface is represented and the method of creation that was used. " & _
      "However, by enabling the 'Reparameterize' option in Parameter menu, all local surfaces will be forced unit domains in both u and v directions (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Surface geometry can instantiate itself from all other surface types such as Spheres, Cylinders Single-Face Breps and Cones (incomplete list).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function
#End Region


#Region "IGH_PreviewObject Members"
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
      ' Surfaces add a mesh preview as well as the wires drawn below.
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_RenderAwareObject Members"
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements Grasshopper.Kernel.IGH_RenderAwareObject.AppendRenderGeometry
      ' Render geometry is produced by the base helper over the same stored data.
      Render_AppendGeometry(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree holds at least one item.
        Return (Not m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing as the attributes, which the next overload replaces with the
      ' document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' Null entries are skipped. Each successful bake appends its id to obj_ids, so the list may
      ' end up shorter than the item count.
      For Each obj As IGH_BakeAwareData In m_data
        If obj Is Nothing Then
          Continue For
        End If

        Dim id As Guid
        If obj.BakeGeometry(doc, att, id) Then
          obj_ids.Add(id)
        End If
      Next
    End Sub
#End Region

#Region "Unit Override"
    Protected Overrides Sub OnVolatileDataCollected()
      ' The base collection runs first, so the loop below works on freshly collected data.
      MyBase.OnVolatileDataCollected()

      ' With the option off, the collected data is left exactly as collected.
      If (Not (m_reparameterize)) Then Return

      Dim tracker As List(Of GH_Surface)
      ' Items are replaced in place inside each branch list, so the tree structure and item counts
      ' do not change.
      For Each tracker In m_data.Branches

        For i As Integer = 0 To tracker.Count - 1

          Dim box As GH_Surface = tracker(i)
          ' Null items and surfaces with no face are left untouched.
          If (box Is Nothing) Then Continue For
          If (box.Face Is Nothing) Then Continue For

          Dim u_dom As Interval = box.Face.Domain(0)
          Dim v_dom As Interval = box.Face.Domain(1)

          ' A surface already on 0 to 1 in both directions is kept as is, avoiding a needless
          ' copy. For example, a face with u 0 to 10 and v 0 to 1 fails this test and is
          ' duplicated.
          If (u_dom.T0 = 0 AndAlso u_dom.T1 = 1 AndAlso v_dom.T0 = 0 AndAlso v_dom.T1 = 1) Then Continue For

          ' Changing a duplicate leaves the original surface object's domains unchanged.
          Dim dup As GH_Surface = box.DuplicateSurface
          dup.Face.SetDomain(0, New Interval(0, 1))
          dup.Face.SetDomain(1, New Interval(0, 1))
          ' Clearing the reference id detaches the remapped copy from any referenced model object.
          dup.ReferenceID = Guid.Empty

          ' Writing back by index is why this loop uses an index instead of For Each.
          tracker(i) = dup
        Next
      Next
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier linking saved documents to this parameter type; it must stay unchanged.
        Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property

#Region "IO"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The flag is written only when true, and Read treats a missing entry as false.
      If Me.m_reparameterize Then writer.SetBoolean("Reparameterize", Me.m_reparameterize)

      Return rc
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' Starts from false before looking for either key.
      Me.m_reparameterize = False

      ' A 'UnitizeStream' entry takes precedence when present. Otherwise TryGetBoolean reads
      ' 'Reparameterize', and the flag stays false if that entry is absent.
      If reader.ItemExists("UnitizeStream") = True Then
        Me.m_reparameterize = reader.GetBoolean("UnitizeStream")
      Else
        reader.TryGetBoolean("Reparameterize", Me.m_reparameterize)
      End If

      Return rc
    End Function

#End Region

  End Class

End Namespace
