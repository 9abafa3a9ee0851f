' Persistent rectangle parameter. It converts incoming data to Rectangle3d, picks rectangles from
' Rhino through helper prompts, previews and bakes its volatile data, and publishes itself to the
' remote control panel. InstantiateT, PreferredCast and the prompts feed the data, while the
' preview and bake members read VolatileData. CreateAttributes installs Param_RectangleAttributes,
' which supplies a rectangle gumball. The two autocomplete attributes pair the parameter with one
' component id on the input side and another on the output side.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a rectangle parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D93100B6-D50B-40b2-831A-814659DC38E3}")> _
  <ParameterAutocomplete(GH_ParameterSide.Output, "{E5C33A79-53D5-4F2B-9A97-D3D45C780EDC}")> _
  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle()
    End Function

#Region "Casting"

    ''' <summary>
    ''' Input that GH_Convert can turn into a Rectangle3d under GH_Conversion.Both is wrapped in a
    ''' new GH_Rectangle.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Rectangle
      Dim buf As Object = Nothing
      If GH_Convert.ToRectangle3D(data, buf, GH_Conversion.Both) Then
        Return New GH_Rectangle(CType(buf, Rhino.Geometry.Rectangle3d))
      End If
      ' Returning Nothing tells the caller that this preferred route failed.
      Return Nothing
    End Function

#End Region

#Region "Data"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      ' The Rhino getter fills value by reference, and its result code, such as cancel, is
      ' returned unchanged.
      Return Rhino_Object_GetHelpers.GetRectangle(value)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
      ' Works like the single prompt but fills a list; the getter decides how many rectangles are
      ' added.
      Return Rhino_Object_GetHelpers.GetRectangles(values)
    End Function

#End Region

#Region "UI"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the primary group and also flagged obscure.
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

#End Region

#Region "Preview"

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Icon_Rectangle
      End Get
    End Property


#End Region

    Public Overrides Sub CreateAttributes()
      ' These attributes add the rectangle gumball on top of the floating geometry attribute
      ' behaviour.
      m_attributes = New Param_RectangleAttributes(Me)
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is used. Otherwise the bundled rectangle page goes through ReplacePageContent.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_rectangle
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Parsed from the same literal on every call, so the id never changes between instances.
        Return New Guid("{CBAFD88E-4A3D-45ec-AF2B-0713E9264AFA}")
      End Get
    End Property

#Region "IGH_PreviewObject Members"
    ''' <summary>
    ''' Auto-implemented flag, False by default, with no logic of its own here.
    ''' </summary>
    Public Property Hidden As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements Grasshopper.Kernel.IGH_PreviewObject.ClippingBox
      Get
        ' Computed from the current preview data on each read.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable As Boolean Implements Grasshopper.Kernel.IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Reports bakeable as soon as there is any volatile data, whether or not an item will bake
        ' successfully.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Forwards Nothing as the attributes, which makes the other overload fall back to document
      ' defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Default attributes are created once per call and shared by all items.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      For Each goo As IGH_Goo In VolatileData.AllData(True)
        Dim bake_data As IGH_BakeAwareData = TryCast(goo, IGH_BakeAwareData)
        ' Items that cannot bake are skipped silently.
        If bake_data Is Nothing Then Continue For
        Dim id As Guid
        ' An id is added only when that item's bake succeeds. The list is appended to, not reset.
        If bake_data.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub

#End Region
#End Region

    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Each call creates a new remote panel item wrapping this parameter.
      Return New RcpRectangleItem(Me)
    End Function
  End Class
End Namespace
