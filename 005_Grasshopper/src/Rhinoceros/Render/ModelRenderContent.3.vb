' Marks render contents as tracked by storing a key string in a field named by TrackingKeyField,
' then reads, matches, updates or removes that field. Equality and hashing of the attributes skip
' this field, so tracking never changes identity.
Imports System.Runtime.CompilerServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
Partial Public MustInherit Class ModelRenderContent

#Region "Enabler"
    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelRenderContent,
                                                    TContent As RenderContent)

        Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)
        Protected Sub New()
        End Sub

        Protected Overridable Function IsContentTracked(content As TContent) As Boolean
            Return content.Fields.ContainsField(ModelContentEnabler.TrackingKeyField)
        End Function
        ''' <summary>
        ''' Content without the field is never tracked under any key; key matching ignores case.
        ''' </summary>
        Friend Overridable Function IsContentTracked(content As TContent, key As String) As Boolean
            Dim cKey As String = Nothing
            If Not content.Fields.TryGetValue(ModelContentEnabler.TrackingKeyField, cKey) Then
                Return False
            End If

            Return String.Equals(cKey, key, StringComparison.InvariantCultureIgnoreCase)
        End Function
        Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
            Return content.Fields.TryGetValue(ModelContentEnabler.TrackingKeyField, key)
        End Function
        ''' <summary>
        ''' Updates the field when present, otherwise adds it.
        ''' </summary>
        Protected Overrides Sub SubTrackContent(content As TContent, key As String)
            If key IsNot Nothing Then
                If content.Fields.ContainsField(ModelContentEnabler.TrackingKeyField) Then
                    content.Fields.Set(ModelContentEnabler.TrackingKeyField, key)
                Else
                    content.Fields.Add(ModelContentEnabler.TrackingKeyField, key)
                End If
            Else
                ' A Nothing key untracks the content by removing the field.
                content.Fields.RemoveField(ModelContentEnabler.TrackingKeyField)
            End If
        End Sub

    End Class
#End Region

End Class
End Namespace
