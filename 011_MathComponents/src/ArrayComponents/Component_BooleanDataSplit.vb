' Three Grasshopper components that route input data to one of two outputs according to boolean
' values. The first two are hidden from the toolbar. One sends a whole list to either its True or
' False output based on a single flag, and the other routes one item at a time. Component_Dispatch
' walks a list alongside a boolean pattern that repeats cyclically and collects the items into two
' lists. The classes share no state, and each solve reads its inputs, picks outputs and writes
' them on its own.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Namespace ArrayComponents

Public Class Component_BooleanDataSplit_OBSOLETE
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Split [OBSOLETE]", "Split", _
                    "This componet is OBSOLETE. It has ben replaced", _
                    "Sets", "Sequence")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar, while documents that already
            ' contain it still load and run.
            Return GH_Exposure.hidden
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' List access delivers the whole stream in one solve. The boolean is registered without an
        ' access argument, so it is read as a single item.
        pManager.Register_GenericParam("Data", "D", "Input data stream", GH_ParamAccess.list)
        pManager.Register_BooleanParam("Boolean", "B", "Boolean evaluation flag")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("False", "F", "Output stream in case of B = False")
        pManager.Register_GenericParam("True", "T", "Output stream in case of B = True")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim G_flag As Boolean = False
        ' The flag is read before the data, so a missing flag stops the solve before any list is
        ' collected.
        If Not DA.GetData(1, G_flag) Then Return

        'input data

        Dim G_input As New List(Of Object)
        If Not DA.GetDataList(0, G_input) Then Return

        ' Only one output is assigned per solve, and the other output receives no data in that
        ' solve.
        If G_flag Then
            DA.SetDataList(1, G_input)
        Else
            DA.SetDataList(0, G_input)
        End If

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' The GUID identifies this component type in saved documents, so changing it would
            ' stop existing files from matching it.
            Return New Guid("{FBCF0D42-C9A5-4ca5-8D5B-567FB54ABC43}")
        End Get
    End Property
End Class


Public Class Component_BooleanDataSplit_OBSOLETE_AS_WELL
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Separate List [OBSOLETE]", "Separate", _
                    "Separate the items in a list with a custom filter.", _
                    "Sets", "Streams")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' Both inputs use item access, so the solver runs SolveInstance once per item and pairs
        ' each item with a flag.
        pManager.Register_GenericParam("Data", "D", "Base list")
        pManager.Register_BooleanParam("Flag", "F", "Split redirection flag")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("True", "T", "Items for {F = True}")
        pManager.Register_GenericParam("False", "F", "Items for {F = False}")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim flag As GH_Boolean = Nothing
        If Not DA.GetData(1, flag) Then Return

        Dim data As IGH_Goo = Nothing
        If Not DA.GetData(0, data) Then Return

        ' True goes to output 0 and False to output 1, which is the reverse of the output order in
        ' the first class.
        If flag.Value Then
            DA.SetData(0, data)
        Else
            DA.SetData(1, data)
        End If

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_BooleanSplit
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{1D55B516-CEEC-4bf1-8864-08C895AB2A70}")
        End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
        Get
            Return Me.Description & " List separation is very similar to " & _
                    "the [Cull Pattern] component, with the exception that both lists " & _
                    "are provided as outputs."
        End Get
    End Property
End Class


Public Class Component_Dispatch
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Dispatch", "Dispatch", _
                   "Dispatch the items in a list into two target lists.", _
                     "Sets", "List")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("List", "L", "List to filter", GH_ParamAccess.list)
        ' The pattern uses list access so that all of its entries are available for cycling
        ' against the data list.
        pManager.Register_BooleanParam("Dispatch pattern", "P", "Dispatch pattern", GH_ParamAccess.list)

        ' When nothing is connected, the default pattern {True, False} alternates items between
        ' the two outputs.
        With DirectCast(Params.Input(1), Grasshopper.Kernel.Parameters.Param_Boolean)
            .AddPersistentData(CObj(True))
            .AddPersistentData(CObj(False))
        End With

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("List A", "A", "Dispatch target for True values")
        pManager.Register_GenericParam("List B", "B", "Dispatch target for False values")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim _list As New List(Of IGH_Goo)
        Dim pattern As New List(Of Types.GH_Boolean)

        If Not DA.GetDataList(0, _list) Then Return
        If Not DA.GetDataList(1, pattern) Then Return

        ' An empty list or an empty pattern ends the solve with no outputs set. An empty pattern
        ' would otherwise make pattern(P) fail at index 0.
        If _list.Count = 0 Then Return
        If pattern.Count = 0 Then Return

        ' P indexes the pattern and wraps to zero after the last entry, so a short pattern repeats
        ' across a longer list. For example, items A to E with pattern {True, False, False} send A
        ' and D to List A, and B, C and E to List B.
        Dim P As Int32 = 0
        Dim listTrue As New List(Of IGH_Goo)
        Dim listFalse As New List(Of IGH_Goo)

        For Each item As Types.IGH_Goo In _list
            ' A null pattern entry is replaced in the list by a False boolean. That item and every
            ' later item landing on the same position go to List B.
            If pattern(P) Is Nothing Then pattern(P) = New Types.GH_Boolean(False)

            If pattern(P).Value Then
                listTrue.Add(item)
            Else
                listFalse.Add(item)
            End If

            P += 1
            If P >= pattern.Count Then P = 0
        Next

        ' Both outputs are always set, even when one of the two lists ended up with no items.
        DA.SetDataList(0, listTrue)
        DA.SetDataList(1, listFalse)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_BooleanSplit
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{D8332545-21B2-4716-96E3-8559A9876E17}")
        End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
        Get
            Return Me.Description & " List dispatching is very similar to " & _
                    "the [Cull Pattern] component, with the exception that both lists " & _
                    "are provided as outputs." & _
                    "<BR><BR>" & vbCrLf & _
                    "Input:<BR><BR>" & vbCrLf & _
                    "List = {<i>A, B, C, D, E, F, G, H, I, J, K, L, M, N</i>}<BR>" & vbCrLf & _
                    "Dispatch pattern = {<i>True, False</i>}<BR><BR>" & vbCrLf & _
                    "Result:<BR><BR>" & vbCrLf & _
                    "List A = {A, C, E, G, I, K, M</i>}<BR>" & vbCrLf & _
                    "List B = {B, D, F, H, J, L, N</i>}"
        End Get
    End Property
End Class

End Namespace
