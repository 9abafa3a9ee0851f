' Exposes Rhino mesh settings as a Grasshopper component. Ten inputs (three toggles, two grid
' counts and five numbers) are read by position in SolveInstance and copied into a new
' MeshingParameters object. That object leaves through the single output, wrapped as
' GH_MeshingParameters. The input order registered in RegisterInputParams must match the indices
' SolveInstance reads. Each solve builds a fresh settings object, so nothing is shared between
' solves.
Imports Grasshopper.Kernel
Imports GH = Grasshopper
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports SurfaceComponents
Imports Rhino.Geometry

Namespace SurfaceComponents.MeshComponents

Public Class Component_MeshSettingsCustom
    Inherits GH_Component

    Public Sub New()
        ' The arguments are the name, nickname and description, followed by the Mesh tab and Util
        ' panel where the component appears.
        MyBase.New("Settings (Custom)", "Custom Mesh Settings", "Represents custom mesh settings.", "Mesh", "Util")
    End Sub

    ''' <summary>
    ''' Every input has a default, so the component produces settings even when nothing is
    ''' connected. The registration order sets the indices 0 to 9 that SolveInstance reads.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddBooleanParameter("Stitch Seams", "Stitch", "Edges of adjacent faces are matched up if True.", GH_ParamAccess.item, True)
        pManager.AddBooleanParameter("Simple Planes", "Planes", "Planar faces are meshed with a minimum amount of triangles.", GH_ParamAccess.item, False)
        pManager.AddBooleanParameter("Refine", "Refine", "Refine the initial grid if it exceeds tolerance accuracy.", GH_ParamAccess.item, True)
        pManager.AddIntegerParameter("Min Count", "Min", "Minimum number of quads in the initial grid per face.", GH_ParamAccess.item, 16)
        pManager.AddIntegerParameter("Max Count", "Max", "Maximum number of quads in the initial grid per face.", GH_ParamAccess.item, 400)
        pManager.AddNumberParameter("Aspect Ratio", "Aspect", "Maximum aspect ratio of quads in the initial grid.", GH_ParamAccess.item, 20.0)
        ' The distance and both edge limits default to 0.0, and those values are passed to the
        ' mesh settings unchanged.
        pManager.AddNumberParameter("Max Distance", "Max Dist", "Maximum allowed distance between center of edges and underlying surface.", GH_ParamAccess.item, 0.0)
        pManager.AddNumberParameter("Max Angle", "Max Angle", "Maximum allowed angle (in degrees) between the normals of two adjacent quads.", GH_ParamAccess.item, 20.0)
        pManager.AddNumberParameter("Min Edge", "Min Edge", "Minimum allowed edge length.", GH_ParamAccess.item, 0.0)
        pManager.AddNumberParameter("Max Edge", "Max Edge", "Maximum allowed edge length.", GH_ParamAccess.item, 0.0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        ' The output uses the mesh-parameters parameter type so that it carries the
        ' GH_MeshingParameters value set in SolveInstance.
        Dim p As New Param_MeshParameters
        pManager.AddParameter(p, "Settings", "S", "Smooth mesh settings", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Reads the inputs in index order. If any read fails, the nested checks stop and nothing is
    ''' written to the output for that solve.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim jagged As Boolean
        Dim planar As Boolean
        Dim refine As Boolean
        Dim min As Int32
        Dim max As Int32
        Dim aspect As Double
        Dim tolerance As Double
        Dim angle As Double
        Dim minedge As Double
        Dim maxedge As Double

        If DA.GetData(0, jagged) Then
            If DA.GetData(1, planar) Then
                If DA.GetData(2, refine) Then
                    If DA.GetData(3, min) Then
                        If DA.GetData(4, max) Then
                            If DA.GetData(5, aspect) Then
                                If DA.GetData(6, tolerance) Then
                                    If DA.GetData(7, angle) Then
                                        If DA.GetData(8, minedge) Then
                                            If DA.GetData(9, maxedge) Then
                                                Dim mp As New MeshingParameters
                                                ' The input says whether seams are stitched, while
                                                ' the property says whether they stay jagged, so the
                                                ' flag is negated: True in gives JaggedSeams False.
                                                mp.JaggedSeams = Not jagged
                                                mp.RefineGrid = refine
                                                mp.SimplePlanes = planar
                                                mp.GridAspectRatio = aspect
                                                mp.MaximumEdgeLength = maxedge
                                                mp.MinimumEdgeLength = minedge
                                                ' The input is in degrees but GridAngle takes
                                                ' radians, so the default of 20 becomes PI * 20 /
                                                ' 180, about 0.349.
                                                mp.GridAngle = Math.PI * (angle / 180.0)
                                                ' Minimum and relative tolerances are set to zero,
                                                ' so the only tolerance this component sets is the
                                                ' Max Distance input.
                                                mp.MinimumTolerance = 0.0
                                                mp.RelativeTolerance = 0.0
                                                mp.Tolerance = tolerance
                                                mp.GridMaxCount = max
                                                mp.GridMinCount = min
                                                ' Wraps the settings in the Grasshopper goo type
                                                ' that matches the Param_MeshParameters output.
                                                DA.SetData(0, New GH_MeshingParameters(mp))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper matches saved definitions to this component by this fixed identifier, so
            ' changing it breaks existing files.
            Return New Guid("{4A0180E5-D8F9-46e7-BD34-CED804601462}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.MeshSettingsCustom_24x24
        End Get
    End Property
End Class

End Namespace
