' Provides the line parameter: it stores GH_Line values, prompts for lines through
' GH_ParamUtil.PromptLines, draws valid lines as dotted viewport wires, bakes through base helpers
' and publishes itself to the remote control panel. A shared helper clips a line to a bounding box
' with RhinoCommon's line-box intersection.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Rhino.Geometry
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_Line class, deals with matching Lines.
  ''' </summary>
  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

#Region "Name And Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Line", "Ln", "Contains a collection of line segments", "Params", "Geometry"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line()
    End Function
    Protected Overrides Function PreferredCast(data As Object) As GH_Line
      Return MyBase.PreferredCast(data)
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C6B5A329-CEA2-40ce-8D07-2B39C3C6C2F6}")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return MyBase.TypeName
      End Get
    End Property


#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_line
      End Get
    End Property


    ''' <summary>
    ''' Prompt_Plural receives a Nothing reference and may fill it. The first line becomes value
    ''' whenever a non-empty list comes back, and rc is returned as it is.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      Dim lines As List(Of GH_Line) = Nothing
      Dim rc As GH_GetterResult = Prompt_Plural(lines)
      If lines IsNot Nothing AndAlso lines.Count > 0 Then value = lines(0)
      Return rc
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Line)) As GH_GetterResult
      Return GH_ParamUtil.PromptLines(Me, values)
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Line
    End Function


    ''' <summary>
    ''' Method to clip a line P inside a bounding box B
    ''' </summary>
    Public Shared Function LineThroughBox(P As Line, B As BoundingBox) As Line
      If B.IsValid = False Then
        Return P
      End If
      Dim L2(1) As Point3d
      L2(0) = P.From
      L2(1) = P.To
      Dim L3 As New Line(L2(0), L2(1))
      Dim T1 As New Interval
      If Not Rhino.Geometry.Intersect.Intersection.LineBox(L3, B, 0.001, T1) Then
        Return Line.Unset
      End If

      Dim A = New Line(L3.PointAt(T1.T0), L3.PointAt(T1.T1))
      Return A
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    ''' <summary>
    ''' Parameters containing line data can always be previewed.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires

      ' Selection is read once, so every line in this pass gets the same colour: the selected wire
      ' colour from args, or cyan otherwise.
      Dim selected As Boolean = Attributes.Selected

      ' A null m_data leaves itm as Nothing and the loop never runs. Items that are Nothing or
      ' invalid are skipped without drawing.
      Dim itm As IEnumerator = (If(m_data Is Nothing, Nothing, m_data.AllData(True).GetEnumerator()))
      While itm IsNot Nothing AndAlso itm.MoveNext()
        Dim goo As GH_Line = DirectCast(itm.Current, GH_Line)
        If goo IsNot Nothing AndAlso goo.IsValid Then
          If selected Then
            args.Display.DrawDottedLine(goo.Value, args.WireColour_Selected)
          Else
            args.Display.DrawDottedLine(goo.Value, System.Drawing.Color.Cyan)
          End If
        End If
      End While
    End Sub
#End Region
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Both bake overloads forward to Preview_DoBake; the second also passes on the caller's
    ''' ObjectAttributes.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, att, obj_ids)
    End Sub

    ''' <summary>
    ''' The published item wraps this parameter's instance id, nickname, current data and relevance.
    ''' </summary>
    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Dim item = New Grasshopper.GUI.RemotePanel.Items.RcpGhObject(InstanceGuid, NickName, m_data, Relevance)

      Return item
    End Function

  End Class
End Namespace
