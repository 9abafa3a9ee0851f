Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Base class for persistent parameters that hold geometry. Geometry may be stored inside the
  ''' parameter or referenced from the host document by id; referenced items are loaded when the
  ''' data is collected.
  ''' </summary>
  ''' <typeparam name="T">Geometry goo type.</typeparam>
  Public MustInherit Class GH_PersistentGeometryParam(Of T As {Class, IGH_GeometricGoo})
    Inherits GH_PersistentParam(Of T)
    Implements IGH_RemoteIDsAwareObject

#Region "constructors"
    Protected Sub New(nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub

    <Obsolete("This constructor is Obsolete and will be removed in future versions of Grasshopper.")>
    Protected Sub New(nTag As GH_InstanceDescription, bIsListParam As Boolean)
      MyBase.New(nTag)
      MyBase.Access = If(bIsListParam, GH_ParamAccess.list, GH_ParamAccess.item)
    End Sub

    Protected Sub New(name As String, nickname As String, description As String, category As String, subcategory As String)
      MyBase.New(name, nickname, description, category, subcategory)
    End Sub
#End Region

    Protected Overrides Function InstantiateT() As T
      If GetType(T).IsAbstract OrElse GetType(T).IsInterface Then Return Nothing
      Return Activator.CreateInstance(Of T)()
    End Function

    ''' <summary>
    ''' A change of a host object expires this parameter when one of its items references that object.
    ''' </summary>
    Protected Friend Overridable Function RemoteIdExpired(document As Rhino.RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean Implements IGH_RemoteIDsAwareObject.RemoteIdExpired
      For Each item As T In m_data.AllData(True)
        If item IsNot Nothing AndAlso item.IsReferencedGeometry AndAlso item.ReferenceID = id Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' Loads all referenced geometry in the collected data from the host document. Items whose
    ''' document object cannot be found are reported.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Dim doc As GH_Document = OnPingDocument()
      Dim rhinoDoc As Rhino.RhinoDoc = If(doc Is Nothing, Rhino.RhinoDoc.ActiveDoc, doc.RhinoDocument)
      Dim missing As Integer = 0

      For Each branch As List(Of T) In m_data.Branches
        For Each item As T In branch
          If item Is Nothing Then Continue For
          If Not item.IsReferencedGeometry Then Continue For
          If item.IsGeometryLoaded Then Continue For
          If Not item.LoadGeometry(rhinoDoc) Then missing += 1
        Next
      Next

      If missing = 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A referenced object could not be found in the Rhino document")
      ElseIf missing > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("{0} referenced objects could not be found in the Rhino document", missing))
      End If

      MyBase.OnVolatileDataCollected()
    End Sub

    ''' <summary>
    ''' Gets the number of persistent items that reference host document objects.
    ''' </summary>
    Public ReadOnly Property ReferenceCount As Integer
      Get
        Dim count As Integer = 0
        For Each item As T In PersistentData.AllData(True)
          If item.IsReferencedGeometry Then count += 1
        Next
        Return count
      End Get
    End Property
  End Class
End Namespace
