' Provides the parameter that holds plane data, together with the interactive Rhino prompts for
' setting planes by hand and the preview of stored planes. GetPlane picks a plane in three stages:
' an origin point or a world-plane option, then an x-direction, then a y-direction held
' perpendicular to that x-direction. Two nested getter classes draw a live construction-plane grid
' while the cursor moves. Prompt_Plural repeats Prompt_Singular, which wraps GetPlane, until the
' user ends input. BakePreview caches a plane bucket built from the flattened volatile data, and
' ClearData discards it so that a later preview rebuilds it.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Display
Imports Grasshopper.Kernel.Types

Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Plane : Inherits GH_PersistentParam(Of GH_Plane)

#Region " Members "

    ''' <summary>
    ''' Cached preview bucket: BakePreview creates it from the flattened volatile data when it is
    ''' missing, and sets it back to Nothing when the data is empty, as ClearData also does.
    ''' </summary>
    Protected m_PlaneBucket As GH_PlaneBucket

#End Region

#Region " Contruction & Destruction "

    Public Sub New()
      ' The description arguments give the display name, nickname, description, and the tab and
      ' panel the parameter appears under.
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Represents a list of 3D Planes", "Params", "Geometry"), False)
    End Sub

#End Region

#Region " IGH_PreviewObject "

    ''' <summary>
    ''' Gets the default parameter icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_PlaneParameter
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

#End Region

#Region " IGH_Param "

    ''' <summary>
    ''' Instantiates a new type of data.
    ''' </summary>
    Protected Overloads Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the exposure of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Writes into iPlane only on success, and leaves it as passed in otherwise. Returns nothing
    ''' when the user presses Enter or a picked direction is degenerate, and cancel for Escape or
    ''' any other get result.
    ''' </summary>
    Public Shared Function GetPlane(ByRef iPlane As GH_Plane) As IRhinoCommand.result
      Dim gp1 As New MRhinoGetPoint
      gp1.SetCommandPrompt("Plane origin")
      gp1.AddCommandOption(New MRhinoCommandOptionName("WorldXY"))
      gp1.AddCommandOption(New MRhinoCommandOptionName("WorldXZ"))
      gp1.AddCommandOption(New MRhinoCommandOptionName("WorldYZ"))
      ' Pressing Enter at the origin prompt ends the whole pick with the nothing result.
      gp1.AcceptNothing(True)

      Dim gp2 As MRhinoGetPlane_X
      Dim gp3 As MRhinoGetPlane_Y

      Dim pt_origin As On3dPoint = Nothing
      Select Case gp1.GetPoint()

        Case IRhinoGet.result.point
          pt_origin = gp1.Point()

        Case IRhinoGet.result.option
          ' Options are matched by their English names, so these strings must equal the names
          ' registered above.
          Dim option_name As String = gp1.Option().m_english_option_name
          If option_name = "WorldXY" Then
            ' World planes sit at the origin with two fixed axes: XY uses x (1,0,0) and y (0,1,0),
            ' while XZ and YZ both take world Z as their second axis.
            iPlane = New GH_Plane(New On3dPoint(0, 0, 0), New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))
            Return IRhinoCommand.result.success
          End If
          If option_name = "WorldXZ" Then
            iPlane = New GH_Plane(New On3dPoint(0, 0, 0), New On3dVector(1, 0, 0), New On3dVector(0, 0, 1))
            Return IRhinoCommand.result.success
          End If
          If option_name = "WorldYZ" Then
            iPlane = New GH_Plane(New On3dPoint(0, 0, 0), New On3dVector(0, 1, 0), New On3dVector(0, 0, 1))
            Return IRhinoCommand.result.success
          End If

        Case IRhinoGet.result.nothing
          Return IRhinoCommand.result.nothing

        Case Else
          Return IRhinoCommand.result.cancel

      End Select

      Dim pt_xaxis As On3dPoint = Nothing
      Dim vec_xaxis As On3dVector = Nothing

      ' vec_xaxis keeps the length it was picked with and is passed on unchanged to the
      ' y-direction getter and to the final plane.
      gp2 = New MRhinoGetPlane_X("Plane x-direction", pt_origin)
      Select Case gp2.GetPoint()

        Case IRhinoGet.result.point
          pt_xaxis = gp2.Point()
          vec_xaxis = pt_xaxis - pt_origin
          ' A pick on or very near the origin gives no direction, so the prompt ends as nothing
          ' instead of going on to the y-direction stage.
          If vec_xaxis.IsTiny() Then
            Return IRhinoCommand.result.nothing
          End If

        Case IRhinoGet.result.nothing
          Return IRhinoCommand.result.nothing

        Case Else
          Return IRhinoCommand.result.cancel

      End Select

      ' The y-direction getter is constrained to the plane through the origin whose normal is the
      ' x-axis, so the picked y-direction is perpendicular to vec_xaxis.
      gp3 = New MRhinoGetPlane_Y("Plane y-direction", pt_origin, vec_xaxis)
      Select Case gp3.GetPoint()

        Case IRhinoGet.result.point
          ' The plane is built from the accepted point, whether it was clicked or typed.
          Dim pt_yaxis As On3dPoint = gp3.Point()
          Dim vec_yaxis As On3dVector = pt_yaxis - pt_origin
          ' A zero-length y-axis ends the prompt with nothing.
          If (vec_yaxis.IsTiny() Or vec_yaxis.IsZero()) Then
            Return IRhinoCommand.result.nothing
          End If
          vec_yaxis.Unitize()
          ' Example: origin (0,0,0), x-pick (3,0,0) and y-pick (0,2,0) give vec_xaxis (3,0,0) and,
          ' after Unitize, vec_yaxis (0,1,0), so the plane spans world XY at the origin.
          iPlane = New GH_Plane(New OnPlane(pt_origin, vec_xaxis, vec_yaxis))
          Return IRhinoCommand.result.success

        Case IRhinoGet.result.nothing
          Return IRhinoCommand.result.nothing

        Case Else
          Return IRhinoCommand.result.cancel

      End Select

    End Function

#End Region

#Region " Interaction "

    ''' <summary>
    ''' Collects planes one at a time until the user ends input. Each accepted plane is shown at
    ''' once as a temporary plane in the active conduit, and the document is regenerated so that
    ''' earlier picks stay visible. A cancel at any point discards every pick and leaves value
    ''' untouched, and ending with no picks also returns cancel. The picks are appended to value
    ''' only on success.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByVal value As List(Of GH_Plane)) As IRhinoCommand.result

      ' Verify Pipeline
      If (GH_InstanceServer.ActiveConduit Is Nothing) Then ASSERT(New Guid("{8166CB77-AB01-461f-BD5D-D55A652C8842}"), "Pipeline is not instantiated")

      Dim myPlanes As New List(Of GH_Plane)
      Dim myResult As IRhinoCommand.result

      Dim myPlane As GH_Plane

      While (True)
        ' A fresh GH_Plane is created on each pass because the list keeps a reference to every
        ' accepted one.
        myPlane = New GH_Plane
        myResult = Me.Prompt_Singular(myPlane)

        Select Case (myResult)

          Case RMA.Rhino.IRhinoCommand.result.success
            myPlanes.Add(myPlane)
            GH_InstanceServer.ActiveConduit.AddTempPlane(myPlane)
            RhUtil.RhinoApp.ActiveDoc.Regen()

          Case RMA.Rhino.IRhinoCommand.result.nothing
            Exit While

          Case RMA.Rhino.IRhinoCommand.result.cancel
            Return IRhinoCommand.result.cancel

        End Select
      End While

      If myPlanes.Count = 0 Then Return IRhinoCommand.result.cancel

      value.AddRange(myPlanes)
      Return IRhinoCommand.result.success

    End Function

    ''' <summary>
    ''' Wraps GetPlane, assigning value only on success; any result other than success or nothing is
    ''' reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As RMA.Rhino.IRhinoCommand.result

      Dim myPlane As New GH_Plane
      Dim myResult As IRhinoCommand.result = Param_Plane.GetPlane(myPlane)

      Select Case myResult

        Case IRhinoCommand.result.success
          value = myPlane
          Return RMA.Rhino.IRhinoCommand.result.success

        Case IRhinoCommand.result.nothing
          Return RMA.Rhino.IRhinoCommand.result.nothing

        Case Else
          Return RMA.Rhino.IRhinoCommand.result.cancel

      End Select

    End Function

    ''' <summary>
    ''' Drops the cached preview bucket along with the data, so the next BakePreview builds a new
    ''' one from the data that arrives.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      Me.m_PlaneBucket = Nothing
    End Sub

    ''' <summary>
    ''' Adds the plane bucket to the conduit. The bucket is created on first use from all branches
    ''' flattened into one list, then reused until ClearData or an empty-data pass clears it. When
    ''' there is no data and no bucket, nothing happens.
    ''' </summary>
    Public Overrides Sub BakePreview(ByVal iConduit As Grasshopper.Display.GH_Conduit)
      ' If there is nothing to draw, we should return immediately
      If (iConduit Is Nothing) Then Return

      ' If there is no data, take down the bucket and return
      If (Me.VolatileData.IsEmpty) Then
        If (Me.m_PlaneBucket IsNot Nothing) Then
          Me.m_PlaneBucket = Nothing
          Return
        End If
      Else
        ' If there is data, but no bucket, create it and fill it.
        If (Me.m_PlaneBucket Is Nothing) Then
          Me.m_PlaneBucket = New GH_PlaneBucket(Me, Me.m_VolatileData.FlattenData())
        End If

        ' Make sure to check in case we have a bucket that is still not created.
        If (Me.m_PlaneBucket Is Nothing) Then Return
        iConduit.AddBucket(Me.m_PlaneBucket)
      End If
    End Sub

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Builds a plane surface on P that covers box B as seen in P's coordinates. Each of the eight
    ''' corners is projected to P's (x, y) parameters, the range of each coordinate is taken, and
    ''' both ranges are widened by 1 on each side. Returns Nothing when either input is invalid.
    ''' </summary>
    Public Shared Function PlaneThroughBox(ByVal P As IOnPlane, ByVal B As IOnBoundingBox) As OnPlaneSurface

      If Not P.IsValid() Then Return Nothing
      If Not B.IsValid() Then Return Nothing

      ' Despite their names, zmin holds the minimum and maximum of the projected x values, and
      ' zmax holds those of the y values.
      Dim ix(7), iy(7), zmin(1), zmax(1) As Double
      Dim num As Integer

      P.ClosestPointTo(B.Corner(0, 0, 0), ix(0), iy(0))
      P.ClosestPointTo(B.Corner(1, 0, 0), ix(1), iy(1))
      P.ClosestPointTo(B.Corner(1, 1, 0), ix(2), iy(2))
      P.ClosestPointTo(B.Corner(0, 1, 0), ix(3), iy(3))
      P.ClosestPointTo(B.Corner(0, 0, 1), ix(4), iy(4))
      P.ClosestPointTo(B.Corner(1, 0, 1), ix(5), iy(5))
      P.ClosestPointTo(B.Corner(1, 1, 1), ix(6), iy(6))
      P.ClosestPointTo(B.Corner(0, 1, 1), ix(7), iy(7))

      ' Each minimum is seeded with MaxValue and each maximum with MinValue, so the first corner
      ' replaces both.
      zmin(0) = Double.MaxValue : zmin(1) = Double.MinValue
      zmax(0) = Double.MaxValue : zmax(1) = Double.MinValue

      For num = 0 To 7
        zmin(0) = Math.Min(zmin(0), ix(num))
        zmin(1) = Math.Max(zmin(1), ix(num))
        zmax(0) = Math.Min(zmax(0), iy(num))
        zmax(1) = Math.Max(zmax(1), iy(num))
      Next

      ' Example: corners that project to x from -2 to 3 and y from 0 to 4 give extents [-3, 4] and
      ' [-1, 5].
      Dim RC As New OnPlaneSurface(P)
      RC.SetExtents(0, New OnInterval(zmin(0) - 1, zmin(1) + 1), True)
      RC.SetExtents(1, New OnInterval(zmax(0) - 1, zmax(1) + 1), True)

      Return RC

    End Function

#End Region

    ''' <summary>
    ''' Assembles the help page for this parameter from a title, a description and a set of remarks,
    ''' then returns it formatted as HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim HTML As New GH_HtmlFormatter(Me)

      HTML.Title = "Plane parameter"
      HTML.Description = "Represents a list of Plane primitives. Planes are defined by an origin point and three axis vectors. They represent local coordinate-systems which are often used in transformation operations. <BR> " & lf & _
                         "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

      HTML.ContactURI = "author@plugin.example"

      HTML.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented by a point can also be represented by a plane." & _
                     "When confronted with point data (p), a new plane parallel to the World XY plane is created with the origin at (p). Planes can also be instantiated from planar curves and surfaces.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return HTML.HtmlFormat()
    End Function

#Region " Guid "
    ''' <summary>
    ''' Identifies this parameter type across saved documents, so the value must stay constant.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
      End Get
    End Property
#End Region

#Region " Point getters "
    ''' <summary>
    ''' Point getter for the x-direction stage. It fixes the base point at the origin and accepts
    ''' Enter. After each mouse move it stores a preview plane, which DynamicDraw renders as a grid.
    ''' </summary>
    Public Class MRhinoGetPlane_X : Inherits MRhinoGetPoint

      Protected m_Plane As OnPlane

      Public Sub New(ByVal iPrompt As String, ByVal iOrigin As On3dPoint)
        MyBase.SetCommandPrompt(iPrompt)
        MyBase.SetBasePoint(iOrigin)
        MyBase.AcceptNothing(True)
      End Sub

      Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInteger, ByVal iPoint As IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
        MyBase.OnMouseMove(vp, nFlags, iPoint, view_wnd_point)
        Dim myXAxis As On3dVector = New On3dPoint(iPoint) - MyBase.BasePoint()

        ' With the cursor on the origin there is no direction, so the preview plane is removed.
        If (myXAxis.IsTiny() Or myXAxis.IsZero()) Then
          m_Plane = Nothing
          Return
        End If

        myXAxis.Unitize()
        Dim myUnit As On3dVector
        ' The helper axis can never be parallel to the x-axis: world X is used when the x-axis is
        ' vertical, and world Z otherwise. This keeps their cross product from being zero.
        If (myXAxis.x = 0 And myXAxis.y = 0) Then
          myUnit = New On3dVector(1, 0, 0)
        Else
          myUnit = New On3dVector(0, 0, 1)
        End If

        ' The cross product becomes the preview's second axis. For x-axis (1,0,0) with helper
        ' (0,0,1) it is (0,-1,0), so a horizontal drag previews a plane lying in world XY. For
        ' x-axis (0,0,1) with helper (1,0,0) it is (0,1,0).
        Dim myNormal As On3dVector = OnUtil.ON_CrossProduct(myXAxis, myUnit)
        m_Plane = New OnPlane(MyBase.BasePoint(), myXAxis, myNormal)

      End Sub

      ''' <summary>
      ''' Draws the origin and the cursor point. While a preview plane exists, it also draws a grid
      ''' of 10 lines at spacing 1, with a thick line every fifth, in the preview wire colour.
      ''' </summary>
      Public Overrides Sub DynamicDraw(ByVal hdc As System.IntPtr, ByVal viewport As RMA.Rhino.MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
        viewport.DrawPoint(MyBase.BasePoint())
        viewport.DrawActivePoint(pt)
        If (m_Plane IsNot Nothing) Then
          Dim cp As New On3dmConstructionPlane
          cp.m_plane = m_Plane
          cp.m_grid_line_count = 10
          cp.m_grid_spacing = 1
          cp.m_grid_thick_frequency = 5
          viewport.DrawConstructionPlane(cp, True, True, Grasshopper.Display.GH_Conduit.PreviewWireColour, Grasshopper.Display.GH_Conduit.PreviewWireColour)
        End If
      End Sub

      ''' <summary>
      ''' Latest preview plane, or Nothing before the first mouse move and while the cursor sits on
      ''' the origin.
      ''' </summary>
      Public ReadOnly Property Plane() As OnPlane
        Get
          Return m_Plane
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Point getter for the y-direction stage, which previews the plane through the origin built
    ''' from the fixed x-axis and the direction to the cursor.
    ''' </summary>
    Public Class MRhinoGetPlane_Y : Inherits MRhinoGetPoint

      Protected m_Plane As OnPlane
      Protected m_XAxis As On3dVector

      Public Sub New(ByVal iPrompt As String, ByVal iOrigin As On3dPoint, ByVal iXAxis As On3dVector)
        MyBase.SetCommandPrompt(iPrompt)
        MyBase.SetBasePoint(iOrigin)

        ' A plane made from a point and a vector has that vector as its normal, so cursor points
        ' are held in the plane perpendicular to the x-axis.
        Dim myConstraint As New OnPlane(iOrigin, iXAxis)
        MyBase.Constrain(myConstraint)
        ' Kept because OnMouseMove needs the x-axis to build each preview plane.
        m_XAxis = iXAxis

        MyBase.AcceptNothing(True)
      End Sub

      Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInteger, ByVal iPoint As IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
        MyBase.OnMouseMove(vp, nFlags, iPoint, view_wnd_point)
        Dim myYAxis As On3dVector = New On3dPoint(iPoint) - MyBase.BasePoint()

        If (myYAxis.IsTiny() Or myYAxis.IsZero()) Then
          m_Plane = Nothing
          Return
        End If

        myYAxis.Unitize()
        m_Plane = New OnPlane(MyBase.BasePoint(), m_XAxis, myYAxis)

      End Sub

      ''' <summary>
      ''' Draws the same grid preview as the x-direction getter, only while a preview plane exists.
      ''' </summary>
      Public Overrides Sub DynamicDraw(ByVal hdc As System.IntPtr, ByVal viewport As RMA.Rhino.MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
        viewport.DrawPoint(MyBase.BasePoint())
        viewport.DrawActivePoint(pt)
        If (m_Plane IsNot Nothing) Then
          Dim cp As New On3dmConstructionPlane
          cp.m_plane = m_Plane
          cp.m_grid_line_count = 10
          cp.m_grid_spacing = 1
          cp.m_grid_thick_frequency = 5
          viewport.DrawConstructionPlane(cp, True, True, Grasshopper.Display.GH_Conduit.PreviewWireColour, Grasshopper.Display.GH_Conduit.PreviewWireColour)
        End If
      End Sub

      Public ReadOnly Property Plane() As OnPlane
        Get
          Return m_Plane
        End Get
      End Property

    End Class
#End Region

  End Class

End Namespace
