Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    ''' <summary>
    ''' Tree Split Component Class.
    ''' </summary>
    Public Class GH_TreeSplitComponent
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the GH_TreeSplitComponent class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Split Tree", "Split",
                       "Split a data tree into two parts using path masks.",
                       "Sets", "Tree")
        End Sub

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("Data", "D", "Tree to split", GH_ParamAccess.tree)
            pManager.AddTextParameter("Masks", "M", "Splitting masks", GH_ParamAccess.list)
            ' Flattening makes every mask arrive as one list in a single solve, whatever tree
            ' structure the M input carries.
            pManager(1).DataMapping = GH_DataMapping.Flatten
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddGenericParameter("Positive", "P", "Positive set of data (all branches that match any of the masks)", GH_ParamAccess.tree)
            pManager.AddGenericParameter("Negative", "N", "Negative set of data (all branches that do not match any of the masks", GH_ParamAccess.tree)
            ' This hides the Negative output from preview. Only the Positive set is drawn by
            ' default.
            pManager.HideParameter(1)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
        ''' to store data in output parameters.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)

            Dim gh_tree As Data.GH_Structure(Of IGH_Goo) = Nothing
            Dim masks As New List(Of String)()

            If DA.GetDataTree(Of IGH_Goo)(0, gh_tree) AndAlso DA.GetDataList(Of String)(1, masks) Then
                ' With no masks at all, nothing can match, so the whole input goes to Negative and
                ' Positive is an empty tree.
                If masks.Count = 0 Then
                    DA.SetDataTree(0, New Data.GH_Structure(Of IGH_Goo)())
                    DA.SetDataTree(1, gh_tree)
                    Return
                End If

                Dim mask_rules As New List(Of GH_TreeRules)()
                Dim had_item As Boolean = False
                For Each mask As String In masks
                    Dim err As String = Nothing
                    Dim rule As GH_TreeRules = GH_TreeRules.FromString(mask, err)

                    If (err IsNot Nothing) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, err)
                    ' An unparseable mask is skipped after its error is reported. If every mask
                    ' fails, no rule matches and all data ends up in Negative.
                    If (rule Is Nothing) Then Continue For
                    mask_rules.Add(rule)
                    ' One mask with an item rule switches the whole split to item level. Every
                    ' mask, including those without item rules, is then tested per item.
                    If rule.HasItemRule Then had_item = True
                Next

                Dim positive As New Data.GH_Structure(Of IGH_Goo)()
                Dim negative As New Data.GH_Structure(Of IGH_Goo)()

                For i As Integer = 0 To gh_tree.PathCount - 1
                    Dim gh_path As Data.GH_Path = gh_tree.Path(i)
                    Dim branch As List(Of IGH_Goo) = gh_tree.Branches(i)

                    ' In item mode, both outputs keep every branch at its full length. Nulls hold
                    ' the places of items sent to the other side, so indices stay aligned.
                    ' Example: with branch {a,b,c} where only index 1 matches, P gets
                    ' {null,b,null} and N gets {a,null,c}.
                    If had_item Then
                        Dim p_items As New List(Of IGH_Goo)()
                        Dim n_items As New List(Of IGH_Goo)()
                        For b As Integer = 0 To branch.Count - 1
                            Dim is_match As Boolean = False
                            ' Masks combine by OR: the first rule that matches decides, and the
                            ' rest are not tested.
                            For Each rule As Data.GH_TreeRules In mask_rules
                                If rule.Apply(gh_path, b) Then
                                    is_match = True
                                    Exit For
                                End If
                            Next

                            If is_match Then
                                p_items.Add(branch(b))
                                n_items.Add(Nothing)
                            Else
                                p_items.Add(Nothing)
                                n_items.Add(branch(b))
                            End If
                        Next
                        positive.AppendRange(p_items, gh_path)
                        negative.AppendRange(n_items, gh_path)
                    Else
                        ' In branch mode, each branch goes whole to exactly one of the two
                        ' outputs, keeping its path.
                        Dim branch_match As Boolean = False
                        For Each rule As Data.GH_TreeRules In mask_rules
                            If rule.Apply(gh_path) Then
                                branch_match = True
                                Exit For
                            End If
                        Next

                        If branch_match Then
                            positive.AppendRange(branch, gh_path)
                        Else
                            negative.AppendRange(branch, gh_path)
                        End If
                    End If
                Next
                DA.SetDataTree(0, positive)
                DA.SetDataTree(1, negative)
            End If

        End Sub

        ''' <summary>
        ''' Gets the Exposure of this component in the ribbon.
        ''' Ribbon exposure controls where in the ribbon interface this component 
        ''' is visible.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        ''' <summary>
        ''' Gets the unique ID for this component. Do not change this ID after release.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{D8B1E7AC-CD31-4748-B262-E07E53068AFC}")
            End Get
        End Property

        ''' <summary>
        ''' Gets the icon for this component.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As Global.System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_TreeMask_24x24
            End Get
        End Property

    End Class
End Namespace
