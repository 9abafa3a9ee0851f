' Lets the user pick a single curve in the Rhino document and turns it into source text that
' rebuilds the same path through an EH_GDI_PolyArc. The curve must be a polycurve. Each line
' segment becomes an AppendLine call and each arc segment becomes an AppendArc call, and any other
' segment type is skipped. Only X and Y are written, so Z is dropped. The finished lines are
' joined and placed on the Windows clipboard.
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Special
Imports Grasshopper.Evaluation
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Compilers.Helpers

Namespace Grasshopper.Plugin

Public Class EH_GrasshopperConvertCommand
    Inherits RMA.Rhino.MRhinoTestCommand

    ''' <summary>
    ''' Rhino uses this fixed GUID to identify the command, so changing it makes Rhino treat this as
    ''' a different command.
    ''' </summary>
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{2610327a-1c17-4d1c-8780-e0cf26036096}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "GrasshopperConvertPolyArcToSourceCode"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

        'Fetch polyarc from Rhino Document.
        '######################
        Dim goPolyArc As New RMA.Rhino.MRhinoGetObject()
        goPolyArc.SetCommandPrompt("PolyArc to parse")
        goPolyArc.SetGeometryFilter(RMA.Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.curve_object)

        ' GetObjects(1, 1) asks for exactly one object; if the user escapes or gets anything other
        ' than an object, the command cancels and the clipboard is left untouched.
        If (goPolyArc.GetObjects(1, 1) <> RMA.Rhino.IRhinoGet.result.object) Then
            Return RMA.Rhino.IRhinoCommand.result.cancel
        End If

        Dim orhinoCurve As RMA.OpenNURBS.IOnCurve = goPolyArc.Object(0).Curve()
        If orhinoCurve Is Nothing Then
            Return RMA.Rhino.IRhinoCommand.result.nothing
        End If

        ' A single line or arc that is not wrapped in a polycurve ends the command here with
        ' result nothing.
        If (Not orhinoCurve.IsKindOf(RMA.OpenNURBS.OnPolyCurve.m_ON_PolyCurve_class_id)) Then
            Return RMA.Rhino.IRhinoCommand.result.nothing
        End If
        'Construct script and assign to text variable.
        '#############################################

        'Define a new list of script lines.
        Dim script As New List(Of String)
        ' The generated script always opens by declaring path, and every following line calls a
        ' method on it.
        script.Add("Dim path As New EH_GDI_PolyArc()")

        'Cast polyarc as an actual polycurve.
        Dim ppolyArc As RMA.OpenNURBS.OnPolyCurve = RMA.OpenNURBS.OnPolyCurve.Cast(orhinoCurve.DuplicateCurve())

        'Add lines from polyarc.
        For i As Integer = 0 To ppolyArc.Count - 1

            ' Segments are visited in polycurve order, so the emitted calls rebuild the path in
            ' the same sequence.
            Dim seg_crv As RMA.OpenNURBS.OnCurve = ppolyArc.SegmentCurve(i)

            If seg_crv.IsKindOf(RMA.OpenNURBS.OnLineCurve.m_ON_LineCurve_class_id) Then
                Dim ln_crv As RMA.OpenNURBS.OnLineCurve = RMA.OpenNURBS.OnLineCurve.Cast(seg_crv)
                ' Coordinates are rounded to three decimals, so a segment from (0, 0) to (1.23456,
                ' 2) is written as path.AppendLine(0.000, 0.000, 1.235, 2.000).
                script.Add(String.Format("path.AppendLine({0:0.000}, {1:0.000}, {2:0.000}, {3:0.000})", ln_crv.PointAtStart().x, ln_crv.PointAtStart().y, _
                                                                                                       ln_crv.PointAtEnd().x, ln_crv.PointAtEnd().y))
            ElseIf seg_crv.IsKindOf(RMA.OpenNURBS.OnArcCurve.m_ON_ArcCurve_class_id) Then
                Dim ArcCurve As RMA.OpenNURBS.OnArcCurve = RMA.OpenNURBS.OnArcCurve.Cast(seg_crv)
                ' The last two arguments are the arc's tangent at the start of its domain, and
                ' this start direction is what separates the arc from other arcs through the same
                ' two endpoints.
                script.Add(String.Format("path.AppendArc({0:0.000}, {1:0.000}, {2:0.000}, {3:0.000}, {4:0.000}, {5:0.000})", ArcCurve.PointAtStart().x, ArcCurve.PointAtStart().y, _
                                                                                                                             ArcCurve.PointAtEnd().x, ArcCurve.PointAtEnd().y, _
                                                                                                                             ArcCurve.TangentAt(ArcCurve.Domain().Min).x, ArcCurve.TangentAt(ArcCurve.Domain().Min).y))
            End If

        Next

        Dim str As String
        ' Lines are joined with ASSERT_Util.lf, so the clipboard text has no trailing line break.
        str = String.Join(ASSERT_Util.lf, script.ToArray())

        'Place in the clipboard.
        Clipboard.SetText(str)

        'Display some info.
        RMA.Rhino.RhUtil.RhinoApp().Print("Source code has been placed in the clipboard" + ASSERT_Util.lf)

        Return RMA.Rhino.IRhinoCommand.result.success

    End Function

End Class
End Namespace
