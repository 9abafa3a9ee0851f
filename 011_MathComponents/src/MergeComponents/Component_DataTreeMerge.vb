' Merges several data-tree inputs into one output tree. Component_AbstractMerge does all the work.
' Each fixed-size subclass supplies only its input letters, display names, icon, exposure and
' identifier, and the base class builds one optional tree input per letter. Component_MergeN does
' the same merge over a user-adjustable number of inputs, numbered from 0 and renumbered after
' every change. Both SolveInstance versions run once per solution and write every input tree, in
' input order, straight into the single output's volatile data.
Imports Grasshopper.Kernel

Namespace MergeComponents

    ''' <summary>
    ''' Base class for the fixed-size merge components. A subclass sets the input count through
    ''' InputVariableNames and must supply an icon and a unique ComponentGuid.
    ''' </summary>
    Public MustInherit Class Component_AbstractMerge
        Inherits GH_Component

#Region " Constructor "
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String)
            MyBase.New(sName, sAbbreviation, sDescription, "Sets", "Tree")
        End Sub
#End Region

#Region " Registration "
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

            ' The subclasses below return a fresh literal array, so no instance state is needed at
            ' registration time.
            Dim cParameters() As String = InputVariableNames()

            ' A Nothing array registers no inputs, and the component then outputs an empty tree.
            If (cParameters IsNot Nothing) Then

                Dim iIndex As Integer = 0
                For Each sName As String In cParameters
                    iIndex += 1
                    ' iIndex is 1-based in the description, so the letter "A" becomes "Input
                    ' stream #1".
                    pManager.Register_GenericParam(String.Format("Stream {0}", sName), sName, "Input stream #" & iIndex, GH_ParamAccess.list)
                Next

                ' Switches every registered input from list to tree access and makes it optional,
                ' so whole trees arrive and any input may be left empty.
                For Each param As IGH_Param In Params.Input
                    param.Optional = True
                    param.Access = GH_ParamAccess.tree
                Next

            End If

        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)

            pManager.Register_GenericParam("Stream", "S", "Merged stream")

        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' One input is created per entry, and each entry is used as that input's nickname.
        ''' </summary>
        Protected MustOverride ReadOnly Property InputVariableNames() As String()
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected MustOverride Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Public MustOverride Overrides ReadOnly Property ComponentGuid() As System.Guid
#End Region

#Region " Solution "
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

            ' The whole input trees are merged in one pass, so any further iteration would only
            ' redo the same work.
            If (DA.Iteration > 0) Then Return

            DA.DisableGapLogic()

            ' The merged result is built directly in the output parameter's volatile data instead
            ' of through DA.
            Dim DOut As Data.GH_Structure(Of Types.IGH_Goo) = Params.Output(0).VolatileData
            ' Cleared first so that only this solution's merge is left in the output.
            DOut.Clear()

            For i As Integer = 0 To Params.Input.Count - 1
                Dim DStructure As Data.GH_Structure(Of Types.IGH_Goo) = Params.Input(i).VolatileData
                ' Inputs are merged in order. Items under a path that is already present are added
                ' to that branch, so A {0}:[1, 2] followed by B {0}:[3] gives {0}:[1, 2, 3].
                DOut.MergeStructure(DStructure)
            Next

        End Sub
#End Region

    End Class

#Region "Input Merge Components"
#Region " 2-stream "
    ''' <summary>
    ''' Two-input merge. It keeps the base class's secondary exposure, while the larger variants
    ''' below are hidden.
    ''' </summary>
    Public Class Component_Merge2
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge", "Merge", "Merge two streams into one.")
        End Sub
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B"}
            End Get
        End Property
        ''' <summary>
        ''' Identifies the component in saved documents. It must stay fixed and differ from every
        ''' other component's identifier.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{86866576-6CC0-485a-9CD2-6F7D493F57F7}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge2
            End Get
        End Property
    End Class
#End Region

#Region " 3-stream "
    Public Class Component_Merge3
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 03", "M3", "Merge three streams into one.")
        End Sub
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{481F0339-1299-43ba-B15C-C07891A8F822}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge3
            End Get
        End Property
    End Class
#End Region

#Region " 4-stream "
    Public Class Component_Merge4
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 04", "M4", "Merge four streams into one.")
        End Sub
        ''' <summary>
        ''' Hidden, so this variant does not appear in the toolbar, while existing documents that
        ''' use its identifier still load.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C", "D"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{B5BE5D1F-717F-493c-B958-816957F271FD}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge4
            End Get
        End Property
    End Class
#End Region

#Region " 5-stream "
    Public Class Component_Merge5
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 05", "M5", "Merge five streams into one.")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C", "D", "E"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{F4B0F7B4-5A10-46c4-8191-58D7D66FFDFF}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge5
            End Get
        End Property
    End Class
#End Region

#Region " 6-stream "
    Public Class Component_Merge6
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 06", "M6", "Merge six streams into one.")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C", "D", "E", "F"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{AC9B4FAF-C9D5-4f6a-A5E9-58C0C2CAC116}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge6
            End Get
        End Property
    End Class
#End Region

#Region " 8-stream "
    Public Class Component_Merge8
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 08", "M8", "Merge eight streams into one.")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C", "D", "E", "F", "G", "H"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{A70AA477-0109-4e75-BA73-78725DCA0274}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge8
            End Get
        End Property
    End Class
#End Region

#Region " 10-stream "
    Public Class Component_Merge10
        Inherits Component_AbstractMerge

        Public Sub New()
            MyBase.New("Merge 10", "M10", "Merge ten streams into one.")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J"}
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{22F66FF6-D281-453c-BD8C-36ED24026783}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge10
            End Get
        End Property
    End Class
#End Region


    ''' <summary>
    ''' Merge with a variable number of tree inputs. Its solution is the same as
    ''' Component_AbstractMerge's, but its inputs are managed through IGH_VarParamComponent rather
    ''' than a fixed letter list.
    ''' </summary>
    Public Class Component_MergeN
        Inherits GH_Component
        Implements IGH_VarParamComponent

#Region " Constructor "
        Public Sub New()
            MyBase.New("Merge Multiple", "Merge", "Merge multiple input streams into one", "Sets", "Tree")
        End Sub
#End Region

#Region " Registration "
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' The inputs are numbered from 0 by nickname, while descriptions count from 1. The
            ' same scheme is applied by FixParameterFields to every input added later.
            pManager.Register_GenericParam("Stream 0", "0", "Input stream #1", GH_ParamAccess.tree)
            pManager.Register_GenericParam("Stream 1", "1", "Input stream #2", GH_ParamAccess.tree)

            ' Nicknames hold the input's position, so user edits would be overwritten on the next
            ' renumbering.
            pManager(0).MutableNickName = False
            pManager(1).MutableNickName = False
            pManager(0).Optional = True
            pManager(1).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Stream", "S", "Merged stream")
        End Sub
#End Region

#Region " Properties "
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{0B6C5DAC-6C93-4158-B8D1-CA3187D45F25}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Merge5
            End Get
        End Property
#End Region

#Region " Solution "
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

            ' The whole trees are merged on the first iteration, as in Component_AbstractMerge.
            If (DA.Iteration > 0) Then Return

            DA.DisableGapLogic()

            Dim DOut As Data.GH_Structure(Of Types.IGH_Goo) = Params.Output(0).VolatileData
            DOut.Clear()

            For i As Integer = 0 To Params.Input.Count - 1
                Dim DStructure As Data.GH_Structure(Of Types.IGH_Goo) = Params.Input(i).VolatileData
                DOut.MergeStructure(DStructure)
            Next

        End Sub
#End Region

#Region " IGH_VarParamComponent "
        Public ReadOnly Property IsInputVariable() As Boolean Implements IGH_VarParamComponent.IsInputVariable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsOutputVariable() As Boolean Implements IGH_VarParamComponent.IsOutputVariable
            Get
                Return False
            End Get
        End Property

        Private Sub FixParameterFields(ByVal param As IGH_Param, ByVal index As Integer)
            ' For an index of 2, this gives nickname "2", name "Stream 2" and description "Input
            ' stream #3".
            param.NickName = String.Format("{0}", index)
            param.Name = String.Format("Stream {0}", index)
            param.Description = String.Format("Input stream #{0}", index + 1)
            param.MutableNickName = False
            param.Optional = True
            param.Access = GH_ParamAccess.tree
        End Sub
        Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
            If (e.Side = GH_VarParamSide.Output) Then Return False
            ' Indices 0 and 1 are refused, so the two registered inputs always stay in place.
            If (e.Index <= 1) Then Return False
            Return True
        End Function

        Public Function ConstructVariable(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
            ' Only inputs are variable. The output side returns Nothing, and IsVariableParam
            ' already refuses it.
            If (e.Side = GH_VarParamSide.Input) Then
                Dim param As New Grasshopper.Kernel.Parameters.Param_GenericObject
                FixParameterFields(param, e.Index)
                Return param
            End If
            Return Nothing
        End Function
        Public Sub ManagerConstructed(ByVal side As Grasshopper.Kernel.GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
            'Do Nothing
        End Sub

        ''' <summary>
        ''' Renumbers every input from its current position. For example, removing input 2 from 0,
        ''' 1, 2, 3 turns the old input 3 into "2", "Stream 2", "Input stream #3", so the numbers
        ''' stay contiguous.
        ''' </summary>
        Public Sub ParametersModified(ByVal side As Grasshopper.Kernel.GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified

            If side = GH_VarParamSide.Output Then Return
            For index As Integer = 0 To Params.Input.Count - 1
                FixParameterFields(Params.Input(index), index)
            Next

        End Sub
#End Region

    End Class
#End Region

End Namespace
