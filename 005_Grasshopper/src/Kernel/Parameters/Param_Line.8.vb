' Defines a Grasshopper parameter that holds 3D line values. It can also ask the user to pick
' lines in Rhino, draw a cached preview and produce a help page. Prompt_Singular and Prompt_Plural
' both go through the shared GetLine. GetLine asks for a start point, then an end point through
' MRhinoGetLineEnd, so a rubber-band segment follows the cursor. BakePreview builds a line bucket
' once from the flattened volatile data and reuses it until ClearData discards it. LineThroughBox
' is a standalone helper that fits a line to the extent of a bounding box.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Display

Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Line : Inherits GH_PersistentParam(Of GH_Line)

#Region " Constructors "
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Line", "Line", "Represents a list of 3D Lines", "Params", "Geometry"), False)
    End Sub
    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line
    End Function
#End Region

#Region " Prompting "
    ''' <summary>
    ''' Prompts for one line. value is only replaced on success, so Enter or Escape leave the
    ''' caller's value as it was. Any result other than success or nothing is reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As IRhinoCommand.result
      Dim iLine As New GH_Line, rc As IRhinoCommand.result

      rc = GetLine("Start of line segment", "End of line segment", iLine)

      Select Case rc
        Case IRhinoCommand.result.success
          value = iLine
          Return IRhinoCommand.result.success
        Case IRhinoCommand.result.nothing
          Return IRhinoCommand.result.nothing
        Case Else
          Return IRhinoCommand.result.cancel
      End Select
    End Function

    ''' <summary>
    ''' Collects lines until the user presses Enter. Escape at any point returns cancel, discards
    ''' the lines already picked and leaves values untouched. Enter with no lines picked also counts
    ''' as cancel, so values only grows when at least one line was accepted.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal values As List(Of GH_Line)) As IRhinoCommand.result
      ' The loop below writes temporary geometry into the active conduit, so the conduit has to
      ' exist before prompting starts.
      If (GH_InstanceServer.ActiveConduit Is Nothing) Then ASSERT(New System.Guid("{A32C7EE4-59D1-440e-B99A-7CE75DD4C66B}"), "Pipeline is not instantiated")

      'Input proc
      Dim Lines As New List(Of GH_Line)
      Dim tlp As String, tln As String, temp As GH_Line

      While True
        ' A new GH_Line is needed each pass because temp itself is stored in Lines. Reusing one
        ' instance would make every entry the same object.
        temp = New GH_Line

        Select Case Lines.Count
          Case 0 : tlp = "Start of first line segment" : tln = "End of first line segment"
          ' After the first line the prompts give the next ordinal and mention Enter as the way to
          ' finish. For example, with two lines stored they ask for segment #3.
          Case Else : tlp = String.Format("Start of line segment #{0} or press Enter to complete", Lines.Count + 1) : tln = String.Format("End of line segment #{0} or press Enter to complete", Lines.Count + 1)
        End Select

        Select Case GetLine(tlp, tln, temp)
          Case IRhinoCommand.result.success
            'returned successfully
            Lines.Add(temp)

            'add vertices to conduit
            GH_InstanceServer.ActiveConduit.AddTempLine(temp)
            ' Both endpoints are marked alongside the segment. Regen then redraws the document so
            ' all picks so far stay visible during the next prompt.
            GH_InstanceServer.ActiveConduit.AddTempPoint(temp.from)
            GH_InstanceServer.ActiveConduit.AddTempPoint(temp.to)

            RhUtil.RhinoApp.ActiveDoc.Regen()
          Case IRhinoCommand.result.nothing : Exit While
          Case IRhinoCommand.result.cancel : Return IRhinoCommand.result.cancel
        End Select
      End While

      If (Lines.Count = 0) Then Return IRhinoCommand.result.cancel

      values.AddRange(Lines)
      Return IRhinoCommand.result.success
    End Function

    ''' <summary>
    ''' Asks for two points and reports success, nothing (Enter) or cancel. When iPickSegment is
    ''' Nothing, the picked points are not handed back. Otherwise its from and to are overwritten
    ''' only on success, so an aborted pick leaves it unchanged.
    ''' </summary>
    Public Shared Function GetLine(Optional ByVal iPromptStart As String = "Start of line segment", _
     Optional ByVal iPromptEnd As String = "End of line segment", _
     Optional ByRef iPickSegment As GH_Line = Nothing) As IRhinoCommand.result

      'Input proc
      Dim gPt1 As New MRhinoGetPoint
      gPt1.SetCommandPrompt(iPromptStart)
      ' Accepting an empty answer is what lets Enter end Prompt_Plural's loop instead of being
      ' treated as cancel.
      gPt1.AcceptNothing(True)

      Select Case gPt1.GetPoint()
        Case IRhinoGet.result.point
        Case IRhinoGet.result.nothing : Return IRhinoCommand.result.nothing
        Case Else : Return IRhinoCommand.result.cancel
      End Select

      ' The first point becomes the base point of the second getter, so the live preview segment
      ' is anchored there.
      Dim gPt2 As New MRhinoGetLineEnd(iPromptEnd, gPt1.Point())
      gPt2.AcceptNothing(True)

      Select Case gPt2.GetPoint()
        Case IRhinoGet.result.point
          If _
           Not (iPickSegment Is Nothing) Then
            iPickSegment.from = New On3dPoint(gPt1.Point())
            iPickSegment.to = New On3dPoint(gPt2.Point())
          End If

          Return IRhinoCommand.result.success
        Case IRhinoGet.result.nothing : Return IRhinoCommand.result.nothing
        Case Else : Return IRhinoCommand.result.cancel
      End Select
    End Function
#End Region

#Region " Settings "

#End Region

#Region " Data Flow & Preview "
    Private m_LineBucket As GH_LineBucket
    ''' <summary>
    ''' Dropping the cached bucket forces BakePreview to rebuild it from whatever data arrives next.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      m_LineBucket = Nothing
    End Sub
    ''' <summary>
    ''' The bucket is built once from the flattened data tree and reused on later redraws. When the
    ''' data is empty, the cache is discarded so no stale lines are drawn.
    ''' </summary>
    Public Overrides Sub BakePreview(ByVal iConduit As GH_Conduit)
      If (iConduit Is Nothing) Then Return

      If (Me.VolatileData.IsEmpty) Then
        If Not (m_LineBucket Is Nothing) Then m_LineBucket = Nothing
      Else
        If (m_LineBucket Is Nothing) Then m_LineBucket = New GH_LineBucket(Me, m_VolatileData.FlattenData)

        If (m_LineBucket Is Nothing) Then Return
        iConduit.AddBucket(m_LineBucket)
      End If
    End Sub
#End Region

#Region " Object Representation & Attributes "
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_LineParameter
      End Get
    End Property
    Public Overrides ReadOnly Property IsBakeCapable() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Line"
      End Get
    End Property
    ''' <summary>
    ''' Builds the help page for this parameter. The title and description come first, then the
    ''' remarks in the order they are added.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Line parameter"
      html.Description = "Represents a list of Line primitives. Lines are stored as parametric (non-nurbs) curves internally and can thus not be " & _
       "linked to linear curve objects in the Rhino model since lines in Rhino are not guaranteed to remain lines. " & _
       "<BR> <BR>" & lf & _
       "Line parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

      html.ContactURI = "support@plugin.example"

      html.AddRemark("Lines always have a domain from zero to one (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Note that lines are treated as finite segments by some components and as infinite rays by others. Read the help topics of these components when in doubt.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Lines can instantiate themselves from other parametric lines and from linear curves. " & _
       "Although Line parameters do not accept Rhino object references, they are able to recognize linear nurbs curves when they are offered as input. " & _
       "This means you can sometimes feed lines through components that accept and output curve geometry and still end up with valid lines on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{8529DBDF-9B6F-42e9-8E1F-C7A2BDE56A70}")
      End Get
    End Property
#End Region

#Region " Data Casting Methods "
    ''' <summary>
    ''' Point getter for the second endpoint of a line. It draws a live segment from the base point
    ''' to the cursor while the user moves the mouse.
    ''' </summary>
    Public Class MRhinoGetLineEnd : Inherits MRhinoGetPoint
      Protected m_Start As IOn3dPoint
      Protected m_Line As OnLine

      Public Sub New(ByVal iPrompt As String, ByVal iLineStart As IOn3dPoint)
        MyBase.New()
        MyBase.SetCommandPrompt(iPrompt)
        MyBase.SetBasePoint(iLineStart)
      End Sub
      ''' <summary>
      ''' Each mouse move rebuilds m_Line from the base point to the cursor position, and
      ''' DynamicDraw then paints it.
      ''' </summary>
      Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInteger, ByVal point As IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
        MyBase.OnMouseMove(vp, nFlags, point, view_wnd_point)
        m_Line = New OnLine(MyBase.BasePoint(), point)
      End Sub

      Public Overrides Sub DynamicDraw(ByVal hdc As System.IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As IOn3dPoint)
        viewport.DrawPoint(MyBase.BasePoint())
        viewport.DrawActivePoint(pt)

        ' m_Line stays Nothing until the first mouse move, so before then only the two points are
        ' drawn.
        If Not (m_Line Is Nothing) Then
          viewport.DisplayPipeline.DrawLine(m_Line.from, m_Line.to, GH_Conduit.PreviewWireColour, 2)
        End If
      End Sub

      ''' <summary>
      ''' Gives the last segment built during mouse movement, or Nothing if the mouse has not moved
      ''' yet.
      ''' </summary>
      Public ReadOnly Property Line() As OnLine
        Get
          Return m_Line
        End Get
      End Property
    End Class

#End Region

#Region " Scene Solution "
    ''' <summary>
    ''' Returns a segment on P's line covering the box's extent. Each box corner is projected to a
    ''' parameter on P, and the result runs from the lowest to the highest of those parameters.
    ''' Returns Nothing if either input is invalid.
    ''' </summary>
    Public Shared Function LineThroughBox(ByVal P As IOnLine, ByVal B As IOnBoundingBox) As OnLine
      If Not (P.IsValid) Then Return Nothing
      If Not (B.IsValid) Then Return Nothing

      'declare data on stack
      Dim cis(7) As Double
      ' cis holds one line parameter per box corner, covering all eight combinations of minimum
      ' and maximum in x, y and z.
      P.ClosestPointTo(B.Corner(0, 0, 0), cis(0))
      P.ClosestPointTo(B.Corner(1, 0, 0), cis(1))
      P.ClosestPointTo(B.Corner(1, 1, 0), cis(2))
      P.ClosestPointTo(B.Corner(0, 1, 0), cis(3))
      P.ClosestPointTo(B.Corner(0, 0, 1), cis(4))
      P.ClosestPointTo(B.Corner(1, 0, 1), cis(5))
      P.ClosestPointTo(B.Corner(1, 1, 1), cis(6))
      P.ClosestPointTo(B.Corner(0, 1, 1), cis(7))

      ' Starting from Double.MaxValue and Double.MinValue means the first corner parameter
      ' replaces both bounds.
      Dim cij() As Double = {Double.MaxValue, Double.MinValue}
      For i As Integer = 0 To 7
        cij(0) = Math.Min(cij(0), cis(i)) 'find lowest
        cij(1) = Math.Max(cij(1), cis(i)) 'find highest
      Next

      ' For example, if the corner parameters range from 2 to 5, the result runs from P.PointAt(2)
      ' to P.PointAt(5), regardless of where P's own endpoints lie.
      Dim Line As New OnLine(P.PointAt(cij(0)), P.PointAt(cij(1)))

      Return Line
    End Function
#End Region

  End Class
End Namespace
