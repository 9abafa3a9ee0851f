' Holds values of any goo type, converts incoming objects to goo, and labels itself with a short
' type name taken from the first non-null collected item. After volatile data is collected,
' OnVolatileDataCollected maps that item's runtime type name to the Message shown on the object.
' The user can enter values through a prompt record, through a single-value text box parsed with
' UseDegrees, or through a multi-value editor; text that parses expires the solution. Viewport
' wires and meshes draw nothing here, while the clipping box and baking go to base-class helpers.
' A shared routine removes invalid items and emptied branches from a goo tree.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry
Imports Rhino
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a generic Data parameter
  ''' </summary>
  Public Class Param_GenericObject
    Inherits GH_PersistentParam(Of IGH_Goo)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Data", "Data", "Contains a collection of generic data", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' Any request for a blank instance throws InvalidCastException, so values must come from
      ' casting, the prompts or the menu editors rather than from a default instance.
      Throw New InvalidCastException("This method was not supposed to be called")
    End Function

    Protected Overrides Function PreferredCast(data As Object) As IGH_Goo
      ' Null input gives Nothing without reaching GH_Convert.ToGoo; every other object goes
      ' through that converter, and its result, which may itself be Nothing, is returned
      ' unchanged.
      Return If(data Is Nothing, Nothing, GH_Convert.ToGoo(data))
    End Function

    Protected Overrides Sub CollectVolatileData_FromSources()
      MyBase.CollectVolatileData_FromSources()
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      ' An empty tree, or one holding only null items, returns before the Select, so this method
      ' leaves Message as it was.
      If m_data.IsEmpty Then Return

      Dim item As IGH_Goo = m_data.FirstNonNull
      If item Is Nothing Then Return

      ' Matching is by the runtime type name string, not by type, so a subclass with a different
      ' name falls through to Case Else. For example, a first item of type GH_Complex shows "2D
      ' Vector", while an unlisted GH_Line shows "GH_Line".
      Select Case item.[GetType]().Name
        Case "GH_Vector"
          Message = "3D Vector"
        Case "GH_Point"
          Message = "3D Point"
        Case "GH_PointCloud"
          Message = "Cloud"
        Case "GH_Integer"
          Message = "Integer"
        Case "GH_Boolean"
          Message = "Boolean"
        Case "GH_Number"
          Message = "Number"
        Case "GH_String"
          Message = "Text"
        Case "GH_Complex"
          Message = "2D Vector"
        Case "GH_Curve"
          Message = "Curve"
        Case "GH_Surface"
          Message = "Surface"
        Case "GH_SubD"
          Message = "SubD"
        Case "GH_Brep"
          Message = "Brep"
        Case "GH_Plane"
          Message = "Plane"
        Case "GH_Box"
          Message = "Box"
        Case Else
          Message = item.[GetType]().Name
      End Select
    End Sub

    ''' <summary>
    ''' Walks the paths from last to first and, inside each branch, the items from last to first, so
    ''' RemoveAt never shifts an index that is still to be visited. Null items are kept, and only
    ''' non-null items whose IsValid is False are removed. A branch left empty loses its path. Once
    ''' an item removal and a path removal have both happened, each branch visited after that, if it
    ''' is not empty, is removed and appended again under the same path.
    ''' </summary>
    Public Shared Sub GenericDataCleanup(data As GH_Structure(Of IGH_Goo))
      Dim tree_modified As Boolean = False
      Dim flat_modified As Boolean = False
      Dim len As Integer = data.PathCount

      For i As Integer = 0 To len - 1

        Dim path As GH_Path = data.Paths(len - i - 1)
        Dim tmp As List(Of IGH_Goo) = data.Branches(len - i - 1)

        For j As Integer = tmp.Count - 1 To 0 Step -1
          Dim obj As IGH_Goo = tmp(j)
          If obj Is Nothing Then Continue For
          If obj.IsValid Then Continue For

          tmp.RemoveAt(j)
          flat_modified = True
        Next

        ' Both flags latch: once set they stay True for every branch that remains, because nothing
        ' resets them inside the loop.
        If tmp.Count = 0 Then
          data.RemovePath(path)
          tree_modified = True
        ElseIf flat_modified AndAlso tree_modified Then
          data.RemovePath(path)
          data.AppendRange(tmp, path)
        End If
      Next
    End Sub

#End Region

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return MyBase.TypeName
      End Get
    End Property
#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_generic
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Goo
    End Function

#End Region

#Region "Menu"

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
    End Sub

    Public Property AngleParameter As Boolean

    ''' <summary>
    ''' UseDegrees is handed to ParseGenericObjectText whenever text is typed into the single-value
    ''' menu item.
    ''' </summary>
    Public Property UseDegrees As Boolean

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Return MyBase.StateTags
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Despite the plural signature, one value is gathered through a GH_GenericObjectInputRecord;
    ''' on success the list is emptied and holds just that GenericValue. Any other result returns
    ''' before values is touched, so a cancelled prompt leaves the caller's list as it was.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_Goo)) As GH_GetterResult
      Dim i As New GH_GenericObjectInputRecord()

      Dim rc As GH_GetterResult = GH_ParamUtil.PromptGeneric(Me, i)
      If rc <> GH_GetterResult.success Then Return rc

      values.Clear()
      values.Add(i.GenericValue)
      ClearRuntimeMessages()

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Reuses the plural prompt with a fresh list. value is assigned only when that prompt succeeds
    ''' and yields at least one item; otherwise the incoming value stays.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As IGH_Goo) As GH_GetterResult
      Dim values As New List(Of IGH_Goo)
      Dim rc As GH_GetterResult = Prompt_Plural(values)
      If rc = GH_GetterResult.success AndAlso values.Count > 0 Then value = values(0)
      Return rc
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The menu item is built over m_data and reports edits back through the two handlers below.
      Dim item As New Menu_GenericObjectItem(m_data, AddressOf Menu_SingleGenericValueTextChanged, AddressOf Menu_SingleGenericValueKeyDown)
      Return item
    End Function

    Protected Sub Menu_SingleGenericValueTextChanged(sender As GH_MenuTextBox, iText As String)
      ClearRuntimeMessages()

      ' Runtime messages are cleared before parsing, so even text that fails to parse wipes
      ' earlier messages. The solution expires only when ParseGenericObjectText reports success.
      If ParseGenericObjectText(iText, m_data, UseDegrees) Then
        ExpireSolution(True)
      End If
    End Sub

    Protected Sub Menu_SingleGenericValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Marking Enter handled and suppressing the key press stops it being passed on. The value
      ' itself is committed by the text-changed handler, not here.
      If e.KeyCode = Keys.Enter Then
        e.SuppressKeyPress = True
        e.Handled = True
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The multi-value editor gets no text-changed handler (Nothing), only the Enter key handler,
      ' and is labelled with m_name. GH_MenuCustomItem wraps it so it can be returned as a
      ' ToolStripMenuItem.
      Dim editor As New Menu_MultiValueEditor(m_data, Nothing, AddressOf Menu_MultiValueKeyDown, m_name)
      Dim host As New GH_MenuCustomItem(editor)

      Return host
    End Function

    Protected Sub Menu_MultiValueKeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)
      If e.KeyCode = Keys.Enter Then
        e.SuppressKeyPress = True
        e.Handled = True
      End If
    End Sub

#Region "Preview"

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Computed by the base helper on every read; nothing is cached here.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Both draw methods are empty, so this parameter draws nothing in the viewport itself even
    ''' though IsPreviewCapable returns True.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
    End Sub

    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements Kernel.IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

#Region "Bake"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Both overloads forward to Preview_DoBake, handing on the caller's obj_ids list. The second
    ''' overload also passes the caller's ObjectAttributes.
    ''' </summary>
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, att, obj_ids)
    End Sub

#End Region

#Region "General"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid is built on every read, but always with the same value, so the identity of
        ' this parameter type never changes.
        Return New Guid("{B2AC2813-D6B0-4f9b-A11B-14C0B30ACDE9}")
      End Get
    End Property
#Region "Serialization"
    ''' <summary>
    ''' Writes all persistent parameters.
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Reads in all persistent parameters.
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)

    End Function
#End Region
#End Region

  End Class
End Namespace
