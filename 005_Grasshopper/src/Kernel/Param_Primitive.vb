' Persists the Hidden and Locked flags of a parameter inside a "NullAttributes" chunk next to the
' base attribute data, and declares an empty geometry proxy that inherits all of its editing
' behaviour from the generic goo proxy.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel

  Partial Public Class GH_ComponentParamServer
    Implements GH_IO.GH_ISerializable, IEnumerable(Of IGH_Param)

#Region "Attributes"
    Public Class NullParamAttributes
      Inherits GH_Attributes(Of IGH_Param)

      Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        Dim flag As Boolean = MyBase.Write(writer)
        ' The chunk is written whatever the base write returned, and that base result alone is
        ' passed back to the caller.
        Dim chunk As GH_IWriter = writer.CreateChunk("NullAttributes")
        chunk.SetBoolean("Hidden", Me.Owner.Hidden)
        chunk.SetBoolean("Locked", Me.Owner.Locked)
        Return flag
      End Function

      Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        Dim flag As Boolean = MyBase.Read(reader)
        Dim chunk As GH_IReader = reader.FindChunk("NullAttributes")
        ' A missing chunk turns both flags off rather than leaving the owner's current values in
        ' place.
        Me.Owner.Hidden = (chunk IsNot Nothing AndAlso chunk.GetBoolean("Hidden"))
        Me.Owner.Locked = (chunk IsNot Nothing AndAlso chunk.GetBoolean("Locked"))
        Return flag
      End Function

    End Class

#End Region

  End Class

End Namespace

Namespace Grasshopper.Kernel.Parameters

  Partial Public Class Param_Geometry
    Inherits GH_PersistentGeometryParam(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "UI Bindings"
    ''' <summary>
    ''' Declares no members of its own, so all behaviour comes from GH_GooProxy for geometric goo.
    ''' </summary>
    Public Class GH_GeometryProxy
      Inherits GH_GooProxy(Of IGH_GeometricGoo)

    End Class
#End Region

  End Class

End Namespace
