' Exposes path-to-mask matching as a component: each solve reads one data-tree path and one mask
' string, parses the string into an EH_Pattern, and outputs True when the path fits the mask. The
' mask is parsed again on every SolveInstance call. A malformed mask produces an error message
' instead of an output value.
Option Strict On

Imports System
Imports System.Linq
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Components


    Public Class EH_PathCompareComponent
        Inherits EH_Component


        Public Sub New()
            MyBase.New("Path Compare", "Compare", _
                "Compare a path to a mask pattern", _
                "Logic", "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_InputParamManager)
            pManager.Register_PathParam("Path", "P", "Path to compare", False)
            ' The default mask "*" is a lone wildcard that fits every path, so leaving this input
            ' at its default yields True.
            pManager.Register_StringParam("Pattern", "M", "Comparison pattern (Mask)", "*", False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_OutputParamManager)
            pManager.Register_BooleanParam("Comparison", "C", "Comparison (True = Match, False = Mismatch)")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            Dim gh_path As EH_StructurePath
            Dim gh_pattern As EH_String

            gh_path = Nothing
            gh_pattern = Nothing
            ' If either input is missing, the solve ends without setting the Comparison output.
            If Not DA.GetData(Of EH_StructurePath)(0, gh_path) Then Return
            If Not DA.GetData(Of EH_String)(1, gh_pattern) Then Return

            Dim ihp_pat As EH_Pattern
            Dim msg As String

            ihp_pat = New EH_Pattern
            msg = Nothing
            ' FromString reports why it rejected the mask through msg, and that reason becomes
            ' part of the error text.
            If Not ihp_pat.FromString(gh_pattern.Value, msg) Then
                Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, _
                    String.Concat("Invalid pattern format: ", msg))
                Return
            End If

            ' The mixed-type = operator tests whether the path fits the mask rather than comparing
            ' objects. It only runs on a mask that parsed successfully, because a failed parse
            ' returns above.
            DA.SetData(0, New EH_Boolean(ihp_pat = gh_path.Value))
        End Sub


        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_PathCompare
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Dim g As New Guid("{1D8B0E2C-E772-4fa9-B7F7-B158251B34B8}")
                Return g
            End Get
        End Property


    End Class


End Namespace
