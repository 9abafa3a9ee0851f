' Stands in for a parameter whose type could not be created on load. It reports the type id and
' name it was given and restores only placement, instance id and source wiring from the saved
' data. It keeps a copy of every saved value so Write can emit the same chunk again. Read must
' follow CreateAttributes for the placement to stick.
Imports System.Drawing
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Defines a placeholder parameter standing in for a
  ''' parameter that has failed to load.
  ''' </summary>
  Friend NotInheritable Class GH_PlaceholderParameter
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_PlaceholderObject

    Private ReadOnly _objectGuid As Guid
    Private ReadOnly _objectName As String
    Private _PluginInfo As GH_Document.PluginInfo
    ''' <summary>
    ''' Copy taken by the last successful Read; Nothing before any Read or after a failed one.
    ''' </summary>
    Private _chunk As GH_Chunk

    Public Sub New(ByVal objectTypeGuid As Guid, ByVal objectTypeName As String, ByVal plugin As GH_Document.PluginInfo)
      MyBase.New("", "", "", "", "", GH_ParamAccess.tree)
      _objectGuid = objectTypeGuid
      _objectName = objectTypeName
      _PluginInfo = plugin
    End Sub

    Public Overrides Sub CreateAttributes()
      If (m_attributes Is Nothing) Then
        m_attributes = New GH_PlaceholderFloatingAttributes(Me)
      End If
    End Sub

    ''' <summary>
    ''' The setter discards the value, so the name is always the type name given to the constructor.
    ''' </summary>
    Public Overrides Property Name As String
      Get
        Return _objectName
      End Get
      Set(ByVal value As String)
        'Nope.
      End Set
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return _objectGuid
      End Get
    End Property

    Friend ReadOnly Property PluginInfo As GH_Document.PluginInfo Implements IGH_PlaceholderObject.PluginInfo
      Get
        Return _PluginInfo
      End Get
    End Property

    Friend ReadOnly Property OriginalChunk As GH_Chunk Implements IGH_PlaceholderObject.OriginalChunk
      Get
        Return _chunk
      End Get
    End Property

    ''' <summary>
    ''' Reads the instance id, then pivot and bounds from the "Attributes" sub-chunk, then one proxy
    ''' source for each of the "SourceCount" entries named "Source". Any exception leaves _chunk
    ''' empty and returns False.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      _chunk = Nothing
      Try
        Dim root As GH_Chunk = TryCast(reader, GH_Chunk)
        If root Is Nothing Then Return False

        Dim r_root As GH_IReader = root
        Dim r_attributes As GH_IReader = r_root.FindChunk("Attributes")

        Dim iid As Guid = r_root.GetGuid("InstanceGuid")
        Dim pivot As PointF = r_attributes.GetDrawingPointF("Pivot")
        Dim bounds As RectangleF = r_attributes.GetDrawingRectangleF("Bounds")

        NewInstanceGuid(iid)
        ' Placement is applied only when the attributes are the floating kind made by
        ' CreateAttributes; otherwise pivot and bounds are dropped.
        Dim attr As GH_PlaceholderFloatingAttributes = TryCast(m_attributes, GH_PlaceholderFloatingAttributes)
        If (attr IsNot Nothing) Then
          attr.Pivot = pivot
          attr.Bounds = bounds
        End If

        Dim srcCount As Integer = reader.GetInt32("SourceCount")
        Sources.Clear()

        For i As Integer = 0 To srcCount - 1
          Dim srcguid As Guid = reader.GetGuid("Source", i)
          AddSource(New GH_ProxyParameter(srcguid))
        Next

        ' The copy is taken last, so it exists only when every earlier step succeeded.
        _chunk = root.CopyValuesToChunk()
        Return True

      Catch ex As Exception
        _chunk = Nothing
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Replays the copied values into the writer unchanged; without a successful Read there is
    ''' nothing to write, so it returns False.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If _chunk IsNot Nothing Then
        Dim root As GH_Chunk = TryCast(writer, GH_Chunk)
        root.CopyValuesFromChunk(_chunk)
        Return True
      Else
        Return False
      End If
    End Function

  End Class

End Namespace
