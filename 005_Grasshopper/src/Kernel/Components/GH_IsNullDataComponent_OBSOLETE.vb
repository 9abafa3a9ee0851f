Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Components
    ''' <summary>
    ''' Obsoleted: Use GH_IsNullDataComponent instead.
    ''' </summary>
    Public Class GH_IsNullDataComponent_OBSOLETE
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the GH_IsNullDataComponent_OBSOLETE class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Null Check", "Null", "Test all items in a data tree for null.", "Sets", "Tree")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("Data", "D", "Data tree to test", GH_ParamAccess.tree)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddBooleanParameter("Null", "N", "True if corresponding item is null", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            ' This hidden test reports, per item, whether the entry is null.
            If DA.Iteration > 0 Then Exit Sub

            ' Output is written straight into VolatileData, so gap filling is turned off.
            DA.DisableGapLogic()

            Dim source = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
            ' The output is a Boolean parameter, so its volatile data is cast to GH_Structure(Of
            ' GH_Boolean).
            Dim target = CType(Params.Output(0).VolatileData, GH_Structure(Of GH_Boolean))

            target.Clear()
            For i2 As Integer = 0 To source.PathCount - 1
                Dim P As GH_Path = source.Path(i2)
                Dim I As IList = source.Branch(i2)

                Dim nulls As New List(Of GH_Boolean)
                ' One Boolean is written per item under the same path, so flag i lines up with
                ' item i of the input branch.
                For i3 As Integer = 0 To I.Count - 1
                    ' Only Nothing counts as null. Non-null invalid items are reported as False.
                    If I(i3) Is Nothing Then
                        nulls.Add(New GH_Boolean(True))
                    Else
                        nulls.Add(New GH_Boolean(False))
                    End If
                Next
                target.AppendRange(nulls, P)
            Next
        End Sub

        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_IsNull_24x24
            End Get
        End Property

        ''' <summary>
        ''' Each component must have a unique Guid to identify it.
        ''' It is vital this Guid doesn't change otherwise old ghx files
        ''' that use the old ID will partially fail during loading.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{E6859D1E-2B3D-4704-93EA-32714ACAE176}")
            End Get
        End Property
    End Class

End Namespace
