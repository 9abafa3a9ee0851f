' Defines a persistent parameter that holds circular arcs, lets the user pick them in the
' viewport, and draws them as a preview. Prompt_Singular and Prompt_Plural both go through the
' shared GetArc, which runs the host's arc getter with deformable output and typed numbers turned
' off. Plural picking repeats until a pick does not succeed, shows each picked arc as a temporary
' curve on the active conduit, and appends to the caller's list only if at least one arc was
' picked. The preview caches a curve bucket built from the volatile data, and ClearData drops that
' cache so the next BakePreview builds it again.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.Display
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Arc : Inherits GH_PersistentParam(Of GH_Arc)
    ''' <summary>
    ''' Cached preview bucket; BakePreview creates it when it is Nothing, and it is reset to Nothing
    ''' by ClearData or when the data is empty.
    ''' </summary>
    Protected m_ArcBucket As GH_CurveBucket

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Circular Arc", "Arc", "Represents a list of 3D Arcs", "Params", "Geometry"), False)
    End Sub
    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc
    End Function
    ''' <summary>
    ''' Fills an existing value in place, otherwise creates a new one; a "nothing" result is passed
    ''' through, and any other non-success result is reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As IRhinoCommand.result
      Dim P As OnArc = Nothing
      Select Case GetArc(P)
        Case IRhinoCommand.result.success
          If value IsNot Nothing Then
            value.Set(P)
          Else
            value = New GH_Arc(P)
          End If
          Return IRhinoCommand.result.success
        Case IRhinoCommand.result.[nothing]
          Return IRhinoCommand.result.[nothing]
        Case Else
          Return IRhinoCommand.result.cancel
      End Select
    End Function

    Protected Overrides Function Prompt_Plural(ByVal values As List(Of GH_Arc)) As IRhinoCommand.result
      Dim Cnd As GH_Conduit = GH_InstanceServer.ActiveConduit
      ' Picks are gathered here first, so the caller's list stays untouched when no arc is picked
      ' and cancel is returned.
      Dim L As New List(Of GH_Arc)
      Do
        Dim A As OnArc = Nothing
        ' Success adds the arc and asks again; any other result, including nothing and cancel,
        ' ends the loop.
        Select Case GetArc(A)
          Case IRhinoCommand.result.success
            L.Add(New GH_Arc(A))

            If Cnd IsNot Nothing Then
              Cnd.AddTempCurve(New OnArcCurve(A))
              ' Regenerating the active document redraws the viewport, so the temporary arc is
              ' visible before the next pick.
              RhUtil.RhinoApp().ActiveDoc().Regen()
            End If


          Case Else : Exit Do
        End Select
      Loop

      If L.Count = 0 Then
        Return IRhinoCommand.result.cancel
      Else
        values.AddRange(L)
        Return IRhinoCommand.result.success
      End If
    End Function


    Public Shared Function GetArc(ByRef iPickSegment As OnArc) As IRhinoCommand.result

      ' A new OnArc is supplied when the caller passes Nothing, so the getter has a target to
      ' fill, and it comes back through the ByRef argument.
      If iPickSegment Is Nothing Then iPickSegment = New OnArc

      Dim ArcArgs As New MArgsRhinoGetArc
      ArcArgs.SetAllowDeformable(False)
      ArcArgs.SetAcceptNumber(False)

      Return RhUtil.RhinoGetArc(ArcArgs, iPickSegment)

    End Function

#Region "Preview"
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      m_ArcBucket = Nothing
    End Sub
    Public Overrides Sub BakePreview(ByVal iConduit As Display.GH_Conduit)
      If iConduit Is Nothing Then Return
      If VolatileData.IsEmpty Then
        m_ArcBucket = Nothing
        Return
      End If

      Dim L As New List(Of OnCurve)
      For Each A As GH_Arc In m_VolatileData
        ' Null entries are skipped, so the bucket can hold fewer curves than the data has items.
        If A Is Nothing Then Continue For
        L.Add(New OnArcCurve(A))
      Next

      ' An existing bucket is kept as it is; only a Nothing bucket is built from the current list.
      If m_ArcBucket Is Nothing Then m_ArcBucket = New GH_CurveBucket(Me, L)
      If m_ArcBucket Is Nothing Then Return

      iConduit.AddBucket(m_ArcBucket)
    End Sub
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

#Region "UI"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As New GH_HtmlFormatter(Me)

      H.Title = "Arc parameter"
      H.Description = "Represents a list of Circular Arc primitives. Arcs are stored as parametric (non-nurbs) curves internally and can thus not be linked to arc-like curve objects in the Rhino model since arcs in Rhino are not guaranteed to remain arcs; both linear transforms and morphs might turn them into elliptical arcs or nurbs curves. " & _
      "<BR> <BR> " & lf & "Arc parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      H.ContactURI = "support@plugin-team.example"

      H.AddRemark("Arcs can instantiate themselves from other parametric circles and arcs and from arc-like curves. " & _
        "Although Arc parameters do not accept Rhino object references, they are able to recognize arc-like nurbs curves when they are offered as input. " & _
        "This means you can sometimes feed arcs and circles through components that accept and output curve geometry and still end up with valid arcs on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return H.HtmlFormat
    End Function
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_ArcParameter
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
      End Get
    End Property
#End Region

  End Class
End Namespace
