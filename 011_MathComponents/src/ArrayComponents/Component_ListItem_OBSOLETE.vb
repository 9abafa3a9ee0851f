' Hidden legacy component that returns one list item by index. It reads the index first and warns
' on a negative value before it fetches the list.
Imports Grasshopper.Kernel
Imports System

Namespace ArrayComponents
  Public Class Component_ListItem_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("List item [OBSOLETE]", "Item", "This component is obsolete. It has been replaced with a new ITEM component", "Sets", "List")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden ' Obsolete components should remain hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_GenericParam("List", "L", "The input list", GH_ParamAccess.list)
      pManager.Register_IntegerParam("Index", "i", "The index to retrieve")
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_GenericParam("Element", "E", "The element at L(i)")
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' The initial MinValue is never tested, because a failed read returns before the index is
      ' checked.
      Dim index As Int32 = Int32.MinValue

      If Not DA.GetData(1, index) Then Return

      ' Negative indices are refused outright and there is no wrap option, so for a three-item
      ' list only 0 to 2 produce output.
      If index < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Negative index supplied, no possible solution")
        Return
      End If

      Dim _L As New List(Of Object)
      If Not DA.GetDataList(0, _L) Then Return

      ' An empty list returns with neither output nor warning.
      If _L.Count = 0 Then Return

      If index >= _L.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too high, no possible solution")
        Return
      End If

      DA.SetData(0, _L(index))
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{6E2BA21A-2252-42f4-8D3F-F5E0F49CC4EF}")
      End Get
    End Property
  End Class
End Namespace
