' Defines the surface parameter. It stores GH_Surface items through the geometry-parameter base
' class, draws them as meshes and wires, bakes them into a Rhino document, and can prompt for
' surfaces in the viewport. An optional reparameterize flag is toggled from the context menu. When
' the flag is on, OnVolatileDataCollected replaces each surface whose face domain is not already
' [0,1]x[0,1] with a reparameterized copy. The flag appears as a state tag, is cleared by
' RemoveEffects, is written by Write, and is restored by Read, which accepts either of two key
' names.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Extensions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Getters
Imports Grasshopper.GUI.HTML

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Surface parameter class, this class knows everything about Surface data.
    ''' </summary>
    Public Class Param_Surface
        Inherits GH_PersistentGeometryParam(Of GH_Surface)
        Implements IGH_BakeAwareObject
        Implements IGH_PreviewObject

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the Param_Surface class.
        ''' </summary>
        Public Sub New()
            ' The description arguments are the display name, the nickname, the description text,
            ' and the category and subcategory ("Params", "Geometry").
            MyBase.New(New GH_InstanceDescription("曲面", "Srf", "包含一组通用曲面", "Params", "Geometry"))
        End Sub

#End Region

#Region "Preview"
        ''' <summary>
        ''' True if this parameter should not draw into the viewports.
        ''' </summary>
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(ByVal value As Boolean)
                m_hidden = value
            End Set
        End Property
        ''' <summary>
        ''' Starts visible. The hidden state is held per instance and exposed through
        ''' IGH_PreviewObject.Hidden.
        ''' </summary>
        Private m_hidden As Boolean = False
        ''' <summary>
        ''' True if this data type can be previewed.
        ''' </summary>
        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Returns the preview clipping box for this object.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' The box is recomputed by the inherited helper on every read of this property.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Draw all meshes for this object.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            ' Unlike a wire-only parameter, surfaces also get a shaded mesh pass from the
            ' inherited preview helper.
            Preview_DrawMeshes(args)
        End Sub
        ''' <summary>
        ''' Draw all wires for this object.
        ''' </summary>
        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub
#End Region

#Region "Baking"
        ''' <summary>
        ''' True if this parameter generates baking geometry, false if it does not.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Capability depends only on whether the data tree m_data is empty; the individual
                ' items are not checked here.
                Return (Not m_data.IsEmpty)
            End Get
        End Property
        ''' <summary>
        ''' Bakes the geometry of this parameter to a Rhino document.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Passing Nothing for the attributes makes the other overload substitute the
            ' document's default attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Bakes the geometry of this parameter to a Rhino document.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' A single attributes object, either supplied or created here once, is shared by every
            ' item baked in the loop below.
            If att Is Nothing Then att = doc.CreateDefaultAttributes()
            For Each item As IGH_BakeAwareData In m_data
                ' Null entries in the tree are skipped, so a tree with gaps can still be baked.
                If item Is Nothing Then Continue For
                Dim objectId As Guid
                ' Only items whose BakeGeometry returns True contribute an id, so obj_ids can end
                ' up shorter than the number of items.
                If item.BakeGeometry(doc, att, objectId) Then obj_ids.Add(objectId)
            Next
        End Sub
#End Region

        Protected Overloads Overrides Function InstantiateT() As GH_Surface
            Return New GH_Surface()
        End Function

        ''' <summary>
        ''' Runs the interactive surface getter. A Nothing result maps to cancel; any returned
        ''' surface counts as success.
        ''' </summary>
        Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_Surface) As GH_GetterResult
            value = GH_SurfaceGetter.GetSurface()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        Protected Overloads Overrides Function Prompt_Plural(ByRef values As List(Of GH_Surface)) As GH_GetterResult
            ' An empty list is treated the same as Nothing: both count as cancel.
            values = GH_SurfaceGetter.GetSurfaces()
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

#Region "Menu creation"
        ''' <summary>
        ''' Reparameterize option. When True, collected surfaces are normalised to the unit domain
        ''' in u and v. It starts False, is reset by RemoveEffects, and is written to file only when
        ''' True.
        ''' </summary>
        Private m_reparameterize As Boolean = False


        ''' <summary>
        ''' Clears the reparameterize flag together with the base class's own data effects, so that
        ''' resetting effects turns normalisation off.
        ''' </summary>
        Public Overrides Sub RemoveEffects()
            MyBase.RemoveEffects()
            m_reparameterize = False
        End Sub
        ''' <summary>
        ''' Adds a reparameterize tag on top of the base tags while the option is on, so that the
        ''' state is visible on the parameter.
        ''' </summary>
        Public Overrides ReadOnly Property StateTags() As Grasshopper.Kernel.GH_StateTagList
            Get
                Dim list = MyBase.StateTags
                If (m_reparameterize) Then list.Add(New GH_StateTag_Reparameterize())
                Return list
            End Get
        End Property

        ''' <summary>
        ''' Appends a checkable reparameterize item whose check mark mirrors m_reparameterize. It is
        ''' then repositioned relative to the existing simplify, graft, flatten and reverse items,
        ''' which are found by their menu texts.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(menu)

            Dim item As ToolStripMenuItem
            item = GH_DocumentObject.Menu_AppendItem(menu, "重参数化(&R)", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_reparameterize)

            GH_DocumentObject.Menu_MoveItem(item, "简化(&Simplify)", "升枝(&Graft)", "摊平(&Flatten)", "倒转(&Reverse)")
        End Sub
        ''' <summary>
        ''' Flips the flag. For an output parameter the owner is expired as well; in every case the
        ''' solution is then expired with recompute, so the new setting takes effect.
        ''' </summary>
        Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As EventArgs)
            m_reparameterize = Not m_reparameterize
            If (Kind = GH_ParamKind.output) Then
                ExpireOwner()
            End If
            ExpireSolution(True)
        End Sub
#End Region

#Region "UI related methods"

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Surface_24x24
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName() As String
            Get
                ' This fixed name is returned as the type name, for example where menu labels
                ' include Me.TypeName.
                Return "曲面"
            End Get
        End Property
#End Region

#Region "HTML Help"
        ''' <summary>
        ''' Assembles the help page: a title, a description, and remarks on referencing, trimming,
        ''' reparameterizing, sources of surfaces and failed conversions.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

            html.Title = "曲面（Surface）参数"
            html.Description = "表示一组曲面几何体。曲面几何体是Grasshopper中全部曲面类型的共同特征。"
            html.ContactURI = "support@vendor.example"

            html.AddRemark("曲面数据可以从Grasshopper网络中的其他电池继承，也可以在Rhino模型中引用对象。若你引用现有的曲面对象，则此Grasshopper网络将依赖于你当前的Rhino模型。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Grasshopper中的曲面几何体支持修剪曲线，将其与OpenNurbs曲面区分开来。处理曲面的电池往往可以处理已修剪曲面。若要操作底层基础曲面（未修剪的原曲面），则必须先使用取消修剪（Untrim）电池对其进行处理。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("曲面几何体可以具有任何内在参数区间，这取决于曲面的子类型和使用的创建方法。但是，通过在参数菜单中启用““重参数化””选项，全部本地曲面的u和v方向都将强制变为单位区间（0.0〜1.0）。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("曲面几何体可以从其他全部曲面类型实例化，例如球体，圆柱体，单面Brep和锥体等。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function
#End Region

        ''' <summary>
        ''' Runs after the base class has collected the volatile data, so the loop below works on
        ''' the freshly collected items.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()

            'Reparameter local surfaces to domain [0.0, 1.0]x[0.0, 1.0] if this option is enabled.
            If (m_reparameterize) Then
                ' Items are replaced by index because a For Each iteration variable cannot be
                ' assigned back into the list.
                For Each branch As List(Of GH_Surface) In m_data.Branches
                    For j As Integer = 0 To branch.Count - 1
                        Dim source As GH_Surface = branch(j)
                        ' Null items, and goo without a Face, have nothing to reparameterize and
                        ' are left as they are.
                        If (source Is Nothing) Then Continue For
                        If (source.Face Is Nothing) Then Continue For

                        Dim udom As Interval = source.Face.Domain(0)
                        Dim vdom As Interval = source.Face.Domain(1)
                        ' Surfaces already on [0,1] in both directions are skipped, so no copy is
                        ' made. For example, u=[0,10] with v=[0,1] is not skipped and ends up as
                        ' u=[0,1], v=[0,1].
                        If (udom.T0 = 0.0 AndAlso udom.T1 = 1.0 AndAlso vdom.T0 = 0.0 AndAlso vdom.T1 = 1.0) Then Continue For

                        ' The domains are changed on a duplicate, so the source goo object itself
                        ' is not modified.
                        Dim duplicate As GH_Surface = source.DuplicateSurface()
                        duplicate.Face.SetDomain(0, New Interval(0.0, 1.0))
                        duplicate.Face.SetDomain(1, New Interval(0.0, 1.0))
                        ' Clearing ReferenceID detaches the copy from any referenced Rhino object,
                        ' since its parameterisation no longer matches that object.
                        duplicate.ReferenceID = Guid.Empty
                        branch(j) = duplicate
                    Next
                Next
            End If
        End Sub

#Region "Serialization"

        ''' <summary>
        ''' This region overrides the typical Component Guid generator. Please do not modify.
        ''' </summary>
#Region "Format Tag (Guid)"
        ''' <summary>
        ''' Every instance returns this same literal Guid, so it identifies the type rather than an
        ''' individual object.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{DEAF8653-5528-4286-807C-3DE8B8DAD781}")
            End Get
        End Property
#End Region


        ''' <summary>
        ''' The flag is written only when True, which keeps files unchanged when the option is off.
        ''' A missing key is read back as False.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            Dim rc = MyBase.Write(writer)
            If (m_reparameterize) Then writer.SetBoolean("Reparameterize", m_reparameterize)

            Return rc
        End Function
        ''' <summary>
        ''' Read resets the flag to False first. It then prefers the UnitizeStream key when that key
        ''' is present, and otherwise tries Reparameterize. If neither key exists, the flag stays
        ''' False.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            Dim rc = MyBase.Read(reader)
            m_reparameterize = False

            If (reader.ItemExists("UnitizeStream")) Then
                m_reparameterize = reader.GetBoolean("UnitizeStream")
            Else
                reader.TryGetBoolean("Reparameterize", m_reparameterize)
            End If

            Return rc
        End Function

#End Region

    End Class 'End class

End Namespace 'End namespace
