' Gives the null parameter attributes persistence methods that do nothing and report success.
' Writing stores no attribute data, and reading accepts any archive without inspecting it, so
' saving and loading never fail on these attributes.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports GH_IO

Namespace Grasshopper.Kernel
  Partial Public Class GH_ComponentParamServer : Implements GH_ISerializable, IEnumerable(Of IGH_Param)
    Partial Public Class NullParamAttributes
      Inherits GH_Attributes(Of IGH_Param)

      Public Overrides Function Write(writer As GH_IWriter) As Boolean
        Return True
      End Function
      Public Overrides Function Read(reader As GH_IReader) As Boolean
        Return True
      End Function

    End Class
  End Class
End Namespace
