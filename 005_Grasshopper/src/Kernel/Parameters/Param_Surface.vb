Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Getters

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Documentation
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Surface parameters handles collections of <see cref="GH_Surface"/> data types. 
  ''' </summary>
  Public Class Param_Surface
    Inherits GH_PersistentGeometryParam(Of GH_Surface)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    ''' <summary>
    ''' Registers the parameter as "Surface" with nickname "Srf", under the Params tab and its
    ''' Geometry subcategory.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Surface", "Srf", "Contains a collection of generic surfaces", "Params", "Geometry"))
    End Sub

    ''' <summary>
    ''' Supplies the generic base with a blank GH_Surface. No PreferredCast override is defined
    ''' here, so conversion is left to the base class.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Surface
      Return New GH_Surface()
    End Function

#Region "User Interface"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
      ' Only a Nothing result maps to cancel. Any surface the getter returns is accepted as is.
      value = GH_SurfaceGetter.GetSurface()
      If (value Is Nothing) Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
      values = GH_SurfaceGetter.GetSurfaces()
      ' A null list and an empty list are both treated as cancel, so success always means at least
      ' one surface was returned.
      If (values Is Nothing OrElse values.Count = 0) Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function
    Public Overrides Sub RemoveEffects()
      ' Base effects are removed first. The flag is then cleared directly, which does not expire
      ' the solution.
      MyBase.RemoveEffects()
      ' Clearing effects also turns off reparameterization.
      Reparameterize = False
    End Sub

    ''' <summary>
    ''' Setting this property only stores the flag. Unlike the menu toggle, it does not expire the
    ''' owner or the solution, so a caller must trigger recomputation before the change reaches the
    ''' data.
    ''' </summary>
    Public Property Reparameterize() As Boolean
      Get
        Return m_reparameterize
      End Get
      Set(value As Boolean)
        m_reparameterize = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' The base tag list is extended rather than replaced, so tags added by the base class
        ' remain in it.
        Dim list As GH_StateTagList = MyBase.StateTags
        ' The state tag marks the parameter on the canvas whenever the option is on.
        If (m_reparameterize) Then
          list.Add(New GH_StateTag_Reparameterize())
        End If
        Return list
      End Get
    End Property

    ''' <summary>
    ''' Defaults to False. It is read by the menu, the state tags, data collection and Write, and
    ''' Read resets it before loading.
    ''' </summary>
    Private m_reparameterize As Boolean = False
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The new item is a checked toggle that reflects the current flag. Menu_MoveItem repositions
      ' it using the names of the existing Simplify, Graft, Flatten and Reverse items.
      GH_DocumentObject.Menu_MoveItem(GH_DocumentObject.Menu_AppendItem(menu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_reparameterize), "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    Private Sub Menu_ReparameterizeClicked(sender As Object, e As EventArgs)
      ' The flag flips before any expiry, so the recomputation triggered below already sees the
      ' new value.
      m_reparameterize = Not m_reparameterize
      ' An output's data comes from its owner, so the owner must also expire to recompute with the
      ' new setting.
      If (Kind = GH_ParamKind.output) Then
        ExpireOwner()
      End If
      ' Expiring with True requests a new solution, so the data is collected again under the new
      ' setting.
      ExpireSolution(True)
    End Sub
#End Region

#Region "Icon and Descriptions"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Only the tertiary flag is used here, without the dropdown flag that the SubD parameter
        ' adds.
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
      End Get
    End Property
    ''' <summary>
    ''' Backed by m_hidden, which is declared further down in the preview region. VB allows a field
    ''' to be used before its declaration.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set
        m_hidden = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Returns the fixed type name "Surface", which matches the name given in the constructor.
        Return "Surface"
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' The help page is assembled from a title, a description and a sequence of remarks, then
      ' rendered by HtmlFormat at the end.
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Surface parameter",
        .Description = "Represents a collection of Surface geometry. Surface geometry is the common denominator of all surface types in Grasshopper.",
        .ContactURI = "https://forum.example/"
      }
      ' All five remarks use the same black and white palette pair and differ only in their text.
      html.AddRemark(
        "Surface data can either be inherited from other components inside the Grasshopper Network, or they can be referenced " +
        "objects in the Rhino model. If you reference an existing surface object, this Grasshopper Network becomes dependent to " +
        "your current Rhino model.",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark(
        "Surface geometry in Grasshopper supports trim curves, which differentiates it from OpenNurbs surfaces. " +
        "Components that deal with surfaces, are often smart enough to take trims into account as well. If you want to operate " +
        "on the underlying base surface, you must first untrim it using the Untrim Component.",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      ' This remark describes the Reparameterize option that OnVolatileDataCollected applies
      ' below.
      html.AddRemark(
        "Surface geometry can have any intrinsic parameter domain, depending on what subtype of surface is represented and the method " +
        "of creation that was used. However, by enabling the 'Reparameterize' option in Parameter menu, all local surfaces will be " +
        "forced unit domains in both u and v directions (0.0 ~ 1.0).",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark(
        "Surface geometry can instantiate itself from all other surface types such as Spheres, Cylinders Single-Face Breps and " +
        "Cones (incomplete list).",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark(
        "If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
        GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
#End Region

#Region "IGH_PreviewObject"
    ''' <summary>
    ''' Backing field for the Hidden property above. It starts False.
    ''' </summary>
    Dim m_hidden As Boolean = False
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Delegates to the base helper on each read. This class keeps no box of its own.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "IGH_RenderAwareObject"
    <System.Obsolete>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "IGH_BakeAwareObject"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Follows the same rule as the SubD parameter: an empty data tree disables baking.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards Nothing as the attributes to the three-argument overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bakeutil As New GH_BakeUtility(OnPingDocument())
      ' Because m_data is baked, surfaces that reparameterization replaced are baked in their
      ' unit-domain form.
      bakeutil.BakeObjects(m_data, att, doc)
      ' New IDs are appended, leaving any IDs already in the caller's list in place.
      obj_ids.AddRange(bakeutil.BakedIds)
    End Sub
#End Region

#Region "Special Methods: Preview Filter"
    ''' <summary>
    ''' The base runs first, then reparameterization works on the collected data. Only surfaces
    ''' whose u or v domain is not exactly 0 to 1 are replaced. For example, u from 2.5 to 7.0
    ''' becomes 0 to 1, and u = 4.75 maps to 0.5.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' The base call fills m_data first. Reparameterizing before it would have nothing to work
      ' on.
      MyBase.OnVolatileDataCollected()
      If (m_reparameterize) Then
        ' Only items within each branch list are replaced. The branch collection itself is not
        ' changed while it is enumerated.
        For Each branch As List(Of GH_Surface) In m_data.Branches
          For k As Integer = 0 To (branch.Count - 1)
            Dim gh As GH_Surface = branch(k)
            ' Null items and items without a Face are skipped and stay in the branch unchanged.
            If (gh IsNot Nothing AndAlso gh.Face IsNot Nothing) Then
              ' In RhinoCommon, Domain(0) is the u direction of the face and Domain(1) is the v
              ' direction.
              Dim du As Interval = gh.Face.Domain(0)
              Dim dv As Interval = gh.Face.Domain(1)
              ' The comparison is exact, so domains that differ from 0 or 1 by any amount are also
              ' reset.
              If (du.T0 <> 0.0 OrElse du.T1 <> 1.0 OrElse dv.T0 <> 0.0 OrElse dv.T1 <> 1.0) Then
                ' The domains are set on the object returned by DuplicateSurface and stored into
                ' the branch slot, not on gh itself.
                Dim dp As GH_Surface = gh.DuplicateSurface()
                ' Each direction is rescaled independently. For example, with v from -3.0 to 3.0,
                ' setting 0 to 1 maps v = 0.0 to 0.5 and v = 3.0 to 1.0.
                dp.Face.SetDomain(0, New Interval(0, 1))
                dp.Face.SetDomain(1, New Interval(0, 1))
                ' The reparameterized surface is no longer tied to the referenced model object.
                dp.ReferenceID = Guid.Empty
                ' The slot now holds dp, so downstream data sees the reparameterized surface.
                branch(k) = dp
              End If
            End If
          Next
        Next
      End If
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Built from a fixed literal on each call, so the identifier stays the same across calls
        ' and sessions.
        Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
      End Get
    End Property
#Region "Serialization (IO)"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The base result is kept and returned unchanged. Writing the extra flag does not affect it.
      Dim result As Boolean = MyBase.Write(writer)
      ' The key is written only when the option is on. Read treats a missing key as False.
      If (m_reparameterize) Then
        writer.SetBoolean("Reparameterize", m_reparameterize)
      End If
      Return result
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim result As Boolean = MyBase.Read(reader)
      ' Resetting first ensures that a value held before the read does not survive when the stream
      ' has no matching key.
      m_reparameterize = False
      ' "UnitizeStream", when present, takes precedence over "Reparameterize". With neither key
      ' the option stays off.
      If (reader.ItemExists("UnitizeStream")) Then
        ' For example, a stream holding UnitizeStream True and Reparameterize False loads as True,
        ' because the Else branch is never reached.
        m_reparameterize = reader.GetBoolean("UnitizeStream")
      Else
        reader.TryGetBoolean("Reparameterize", m_reparameterize)
      End If
      ' The returned result is the base class's result. The flag keys read above do not change it.
      Return result
    End Function

#End Region


  End Class
End Namespace
