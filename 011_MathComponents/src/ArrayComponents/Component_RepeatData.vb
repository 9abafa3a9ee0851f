' Builds a list of a requested length by cycling through the input pattern from its start.
' SolveInstance reads the length and rejects negatives with an error message. It then reads the
' pattern and returns without output if the pattern is empty.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Namespace ArrayComponents
Public Class Component_RepeatData
    Inherits GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
        MyBase.New("Repeat Data", "Repeat", _
                   "Repeat a pattern until it reaches a certain length.", _
                   "Sets", "Sequence")
    End Sub

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
        ' Init code is assigned to input 1, the target length.
        MyBase.AssignInitCodeToInputParameter(1, code)
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Data", "D", "Pattern to repeat", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Length", "L", "Length of final pattern")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Data", "D", "Repeated data")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim i As Int32 = 0
        Dim j As Int32 = 0

        Dim G_length As Int32
        If Not DA.GetData(1, G_length) Then Return
        If G_length < 0 Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Pattern length cannot be negative")
            Return
        End If

        Dim G_obj As New List(Of IGH_Goo)
        If Not DA.GetDataList(0, G_obj) Then Return

        ' An empty pattern ends the solve with no output, because G_obj(j) below would otherwise
        ' have no index to read.
        If G_obj.Count = 0 Then Return

        'create the arrays
        Dim G_branch As New List(Of IGH_Goo)

        ' j starts at -1 so its first increment lands on index 0, and it wraps to 0 on reaching
        ' the pattern count. For {A, B, C} with length 5 this yields A, B, C, A, B, and a length
        ' of 0 gives an empty list.
        j = -1
        For i = 1 To G_length
            j += 1
            If j = G_obj.Count Then j = 0
            G_branch.Add(G_obj(j))
        Next

        DA.SetDataList(0, G_branch)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_RepeatPattern
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{C40DC145-9E36-4a69-AC1A-6D825C654993}")
        End Get
    End Property
End Class
End Namespace
