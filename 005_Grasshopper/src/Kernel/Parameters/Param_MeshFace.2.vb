' Provides the mesh face parameter, which casts data into GH_MeshFace, gathers faces through
' GH_ParamUtil.PromptMeshFaceIndices, and lets the user type a single face into a menu text box.
' Typed text first upgrades the persistent data and clears runtime messages, then
' ParseMeshFaceText writes it into m_data. The solution expires only when that parse succeeds.
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Class that describes a Param_MeshFace Parameter.
  ''' </summary>
  Public Class Param_MeshFace
    Inherits GH_PersistentParam(Of GH_MeshFace)


#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh Face", "Face", "Contains a collection of triangle and quad mesh faces", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_MeshFace
      Return New GH_MeshFace()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_MeshFace
      If data Is Nothing Then Return Nothing
      ' Gives Nothing for null input or for data that cannot be cast to a GH_MeshFace.
      Dim face As New GH_MeshFace()
      ' Each cast goes into a new GH_MeshFace, so the incoming object is never returned as it is.
      If face.CastFrom(data) Then Return face
      Return Nothing
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshFace)) As GH_GetterResult
      ' The result code and the list contents come from the helper, and this parameter adds no
      ' checks of its own.
      Return GH_ParamUtil.PromptMeshFaceIndices(Me, values)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshFace) As GH_GetterResult
      ' Passes a new list, so one face is requested through the same path as many.
      Dim values As New List(Of GH_MeshFace)
      Dim rc As GH_GetterResult = Prompt_Plural(values)
      ' value changes only when the plural prompt succeeds with at least one face.
      If rc = GH_GetterResult.success AndAlso values IsNot Nothing AndAlso values.Count > 0 Then value = values(0)
      Return rc
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As Menu_MeshFaceItem = New Menu_MeshFaceItem(m_data, AddressOf Menu_SingleMeshFaceValueTextChanged, AddressOf Menu_SingleMeshFaceValueKeyDown)
      Return item
    End Function
    Protected Sub Menu_SingleMeshFaceValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Runs on every text change, before parsing, even when the text then fails to parse.
      UpgradePersistentData()
      ClearRuntimeMessages()

      If ParseMeshFaceText(text, m_data) Then
        ExpireSolution(True)
      End If
    End Sub
    Protected Sub Menu_SingleMeshFaceValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Enter is marked handled and its key press suppressed; committing the face happens in the
      ' text-changed handler.
      If e.KeyCode = Keys.Enter Then
        e.SuppressKeyPress = True
        e.Handled = True
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomMultiValueItem()
    End Function

#End Region

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' A fixed display name, returned instead of the base class's TypeName.
        Return "Mesh Face"
      End Get
    End Property

#Region "Input And Output"


    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_meshface
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_MeshFace
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1ef72be9-de4f-4067-bebf-59f61e278989}")
      End Get
    End Property

  End Class
End Namespace
