' Stores a script's source text, additional source and referenced assembly strings, and
' round-trips them through GH_IO serialization. Write saves only non-empty sources, then a count
' and indexed "Reference" items. Read restores these, falling back to a "UserCode" chunk's
' "Source" item for the script.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports GH_IO
Imports GH_IO.Serialization


Namespace ScriptComponents
    Public Class Script_UserData
        Implements GH_ISerializable

        ''' <summary>
        ''' Empty or Nothing sources are not written, so after Read they come back as String.Empty.
        ''' </summary>
        Public m_script_source, m_additional_source As String
        Public m_ref_assemblies As List(Of String)

        Public Sub New()
            m_ref_assemblies = New List(Of String)
        End Sub

        Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            If Not String.IsNullOrEmpty(m_script_source) Then writer.SetString("ScriptSource", m_script_source)
            If Not String.IsNullOrEmpty(m_additional_source) Then writer.SetString("AdditionalSource", m_additional_source)
            ' The count is written even when zero, so Read knows how many indexed items to fetch;
            ' two references give ReferenceCount 2 and Reference indices 0 and 1.
            writer.SetInt32("ReferenceCount", m_ref_assemblies.Count)
            For i As Integer = 0 To m_ref_assemblies.Count - 1
                writer.SetString("Reference", i, m_ref_assemblies(i))
            Next
            Return True
        End Function

        Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            If reader.ItemExists("ScriptSource") Then
                m_script_source = reader.GetString("ScriptSource")
            ElseIf reader.ChunkExists("UserCode") Then
                m_script_source = reader.FindChunk("UserCode").GetString("Source")
            Else
                m_script_source = String.Empty
            End If
            If reader.ItemExists("AdditionalSource") Then
                m_additional_source = reader.GetString("AdditionalSource")
            Else
                m_additional_source = String.Empty
            End If
            ' Clearing first stops a repeated Read from appending to references already loaded.
            m_ref_assemblies.Clear()
            If reader.ItemExists("ReferenceCount") Then
                Dim reference_count As Integer = reader.GetInt32("ReferenceCount")
                For i As Integer = 0 To reference_count - 1
                    m_ref_assemblies.Add(reader.GetString("Reference", i))
                Next
            End If
            Return True
        End Function
    End Class
End Namespace
