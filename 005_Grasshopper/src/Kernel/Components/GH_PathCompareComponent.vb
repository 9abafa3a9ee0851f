Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    ''' <summary>
    ''' Path Compare Component Class.
    ''' </summary>
    Public Class GH_PathCompareComponent
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the GH_PathCompareComponent class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Path Compare", "Compare",
                       "Compare a path to a mask pattern",
                       "Sets", "Tree")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddPathParameter("Path", "P", "Path to compare", GH_ParamAccess.item)
            ' With "*" as the default mask, the component still runs when only a path is
            ' connected.
            pManager.AddTextParameter("Mask", "M", "Comparison mask", GH_ParamAccess.item, "*")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddBooleanParameter("Comparison", "C", "Comparison (True = Match, False = Mismatch)", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
        ''' to store data in output parameters.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)

            Dim gh_path As Data.GH_Path = Nothing
            Dim mask As String = Nothing

            ' If either input has no data, nothing is written to the output for this solve.
            If DA.GetData(0, gh_path) AndAlso DA.GetData(1, mask) Then
                Dim err As String = Nothing
                ' FromString reports parse problems through err rather than by throwing. The error
                ' and the returned rule are checked separately, because one does not imply the
                ' other.
                Dim rule As GH_TreeRules = GH_TreeRules.FromString(mask, err)
                If (err IsNot Nothing) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, err)

                ' When no rule could be built, the output is left unset, so an invalid mask
                ' produces no value instead of False.
                If (rule IsNot Nothing) Then
                    DA.SetData(0, rule.Apply(gh_path))
                End If
            End If

        End Sub

        ''' <summary>
        ''' Gets the Exposure of this component in the ribbon.
        ''' Ribbon exposure controls where in the ribbon interface this component 
        ''' is visible.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.septenary Or GH_Exposure.dropdown
            End Get
        End Property

        ''' <summary>
        ''' Gets the unique ID for this component. Do not change this ID after release.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{1D8B0E2C-E772-4fa9-B7F7-B158251B34B8}")
            End Get
        End Property

        ''' <summary>
        ''' Gets the icon for this component.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As Global.System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_PathCompare_24x24
            End Get
        End Property

    End Class
End Namespace
