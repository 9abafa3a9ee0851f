' Returns the item at a given index from the input list, and can wrap the index so that any
' integer lands inside the list. Index and Wrap are read first, then the list. An empty list ends
' the solution silently. An unwrapped index outside the list raises a warning and produces no
' output. The list is read as generic goo, so items of any type can be picked.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
    Public Class Component_ListItem
        Inherits GH_Component
        Implements IGH_InitCodeAware

        Sub New()
            MyBase.New("List Item", "Item", _
                "Retrieve a specific item from a list.", "Sets", "List")
        End Sub

        ''' <summary>
        ''' Init code is routed to input 1, the Index parameter.
        ''' </summary>
        Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
            Me.AssignInitCodeToInputParameter(1, code)
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("List", "L", "Base list", GH_ParamAccess.list)
            ' Index defaults to 0 and Wrap to False, so with only a list connected the first item
            ' is returned.
            pManager.AddIntegerParameter("Index", "i", "Item index", GH_ParamAccess.item, 0)
            pManager.AddBooleanParameter("Wrap", "W", "Wrap index to list bounds", GH_ParamAccess.item, False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddGenericParameter("Element", "E", "Item at {i'}", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim iIndex As GH_Integer = Nothing
            Dim bWrap As GH_Boolean = Nothing

            If DA.GetData(1, iIndex) = False Then Return
            If DA.GetData(2, bWrap) = False Then Return

            Dim lList As New List(Of IGH_Goo)
            If DA.GetDataList(0, lList) = False Then Return

            ' This check runs before wrapping because wrapping into a zero-length range has no
            ' valid result.
            If lList.Count = 0 Then Return
            ' With Wrap true, the index is replaced by one tiled into 0 to Count - 1, as
            ' HelpDescription states; for example, index -1 on a 5-item list maps to 4.
            If bWrap.Value = True Then iIndex = New GH_Integer(Grasshopper.Kernel.GH_MathUtil.WrapInteger(iIndex.Value, lList.Count))
            ' An index reaches these checks unchanged when Wrap is false. Valid indices run from 0
            ' to Count - 1, so index 5 on a 5-item list raises the upper warning.
            If iIndex.Value < 0 Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too low, no possible solution")
                Return
            ElseIf iIndex.Value >= lList.Count Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too high, no possible solution")
                Return
            End If

            DA.SetData(0, lList(iIndex.Value))
        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Default_24x24_ArrayIndex
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{285DDD8A-5398-4a3e-B3C2-361025711A51}")
            End Get
        End Property

        Protected Overrides ReadOnly Property HelpDescription As String
            Get
                Return MyBase.Description & " Elements in a list are identified by their index. " _
                    & "The first element is stored at index zero, the second element is stored at index one and so on and so forth. " _
                    & "This component allows you to extract a single item from a list by index. " _
                    & "<BR><BR> If Wrap equals true, then the index is always remapped (tiled) to be within " _
                    & "the valid range of indices."
            End Get
        End Property
    End Class
End Namespace
