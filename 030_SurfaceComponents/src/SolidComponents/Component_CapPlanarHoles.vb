' Closes the planar openings of a Brep and outputs the result, passing input that is already solid
' straight through. When capping succeeds, the result is turned to face outward and its kinked
' faces are split before output. When capping returns nothing, a runtime error is raised and no
' Brep is output.
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel
Imports GH = Grasshopper
Imports Rhino.Geometry

Namespace SurfaceComponents.SolidComponents

    Public Class Component_CapPlanarHoles
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_CapPlanarHoles class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Cap Holes", "Cap", _
                       "Cap all planar holes in a Brep.", _
                       "Surface", "Util")
        End Sub


        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddBrepParameter("Brep", "B", "Brep to cap", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddBrepParameter("Brep", "B", "Capped Brep", GH_ParamAccess.item)
        End Sub


        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As GH.Kernel.IGH_DataAccess)
            Dim brep As Brep = Nothing
            If Not DA.GetData(0, brep) Then Return

            If brep.IsSolid Then
                ' Early exit for closed Brep
                DA.SetData(0, brep)
            Else
                ' Capping uses the document tolerance, so the tolerance set in the Rhino document
                ' decides which openings are treated as planar.
                Dim capped As Brep = brep.CapPlanarHoles(DocumentTolerance())
                If capped Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Capping algorithm failed to return a result.")
                Else
                    ' An inward-facing solid is flipped so that its face normals point out of the
                    ' enclosed volume.
                    If capped.SolidOrientation = BrepSolidOrientation.Inward Then
                        capped.Flip()
                    End If
                    ' Faces that contain kinks are split along those kinks into separate faces
                    ' before output.
                    capped.Faces.SplitKinkyFaces()
                    DA.SetData(0, capped)
                End If
            End If
        End Sub


        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{B648D933-DDEA-4e75-834C-8F6F3793E311}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_CapPlanarHoles
            End Get
        End Property
    End Class

End Namespace
