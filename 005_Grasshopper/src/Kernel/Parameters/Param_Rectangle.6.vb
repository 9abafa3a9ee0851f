Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Grasshopper.GUI.HTML

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Rectangle parameter class, this class knows everything about Rectangle data.
    ''' </summary>
    Public Class Param_Rectangle
        Inherits GH_PersistentParam(Of GH_Rectangle)
        Implements IGH_BakeAwareObject
        Implements IGH_PreviewObject

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the Param_Rectangle class.
        ''' </summary>
        Public Sub New()
            ' Name, nickname, description, category and subcategory shown in the interface for
            ' this parameter.
            MyBase.New(New GH_InstanceDescription("矩形", "Rec", "包含一组矩形", "Params", "Geometry"))
        End Sub

#End Region
        ''' <summary>
        ''' This region overrides the typical Component Guid generator. Please do not modify.
        ''' </summary>
#Region "Format Tag (Guid)"
        ''' <summary>
        ''' A fixed id, not a generated one. It identifies this parameter type, so changing it stops
        ''' saved objects from matching this class.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
            End Get
        End Property
#End Region

#Region "Registrations"

        ''' <summary>
        ''' When asked to create a new attributes management object, return our custom class. 
        ''' </summary>
        Public Overrides Sub CreateAttributes()
            m_attributes = New Param_RectangleAttributes(Me)
        End Sub

#End Region

#Region "Custom UI"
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
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Rectangles draw no meshes.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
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
                ' Bake is offered whenever the tree holds any item, even if every item is null and
                ' the bake adds nothing.
                Return (Not m_data.IsEmpty)
            End Get
        End Property
        ''' <summary>
        ''' Bakes the geometry of this parameter to a Rhino document.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Bakes the geometry of this parameter to a Rhino document.
        ''' </summary>
        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' A null attribute set falls back to the document defaults. The two-argument overload
            ' always takes this path.
            If att Is Nothing Then att = doc.CreateDefaultAttributes()
            For Each item As IGH_BakeAwareData In m_data
                ' Null items are skipped, so a gap in the tree does not stop the rest from baking.
                If item Is Nothing Then Continue For
                Dim objectId As Guid
                ' Only ids of items that report success are added. obj_ids is appended to and
                ' never cleared, so the caller's existing entries remain.
                If item.BakeGeometry(doc, att, objectId) Then obj_ids.Add(objectId)
            Next
        End Sub
#End Region


        Protected Overloads Overrides Function InstantiateT() As GH_Rectangle
            Return New GH_Rectangle()
        End Function
        Protected Overloads Overrides Function PreferredCast(data As Object) As GH_Rectangle
            ' Only a raw Rectangle3d has a direct conversion here. Any other input gets Nothing,
            ' meaning no preferred conversion applies.
            If TypeOf data Is Rectangle3d Then
                Return New GH_Rectangle(CType(data, Rectangle3d))
            End If

            Return Nothing
        End Function

        Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
            value = GH_RectangleGetter.GetRectangle()
            ' A cancelled pick returns Nothing and is reported as cancel.
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        Protected Overloads Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
            values = GH_RectangleGetter.GetRectangles()
            ' An empty selection counts as cancel, the same as no selection at all.
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

#Region "UI related methods"

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
            End Get
        End Property

#End Region

#Region "HTML Help"
        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' The help page is built from the title, the description and the remarks below, in the
            ' order they are added.
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

            html.Title = "矩形（Rectangle）参数"
            html.Description = "表示一组基础矩形。矩形在内部存储为参数（非nurbs）曲线，因此不能链接到Rhino模型中的矩形曲线对象，因为Rhino中的矩形不能保证保持矩形; 线性变换和变形都可能将它们变成平行四边形或nurbs曲线。<BR> <BR> " & System.Environment.NewLine & "矩形参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@vendor.example"

            html.AddRemark("矩形的定义区间总是从0到4。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("矩形可以从其他参数矩形和矩形曲线中实例化。虽然矩形参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别矩形nurbs曲线。 这意味着你有时可以通过输出曲线几何体的电池来提供矩形，并在矩形参数输出端仍然会出现有效的矩形。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function
#End Region

    End Class 'End class

End Namespace 'End namespace
