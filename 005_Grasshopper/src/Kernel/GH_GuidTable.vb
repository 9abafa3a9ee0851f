Imports System.Collections.Generic

Namespace Grasshopper.Kernel
''' <summary>
''' Defines a class capable of creating a UUID lut that can be used to look up objects.
''' </summary>
''' <remarks></remarks>
Public Class GH_GuidTable

#Region "Members"
    ''' <summary>
    ''' Defines a LUT key-value store.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_LUT As SortedDictionary(Of Guid, List(Of IGH_ActiveObject))

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Defines the default constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        'Instantiate a new lut.
        m_LUT = New SortedDictionary(Of Guid, List(Of IGH_ActiveObject))

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds a new class to the lut.
    ''' </summary>
    ''' <param name="nUUID">The UUID of the new object.</param>
    ''' <param name="owner">An IGH_ActiveObject instance that owns this UUID.</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal nUUID As Guid, ByVal owner As IGH_ActiveObject)

        'Check if the LUT contains this GUID.
        If Not m_LUT.ContainsKey(nUUID) Then

            'Add a new registry entry.
            Dim nLst As New List(Of IGH_ActiveObject)(1)
            ' The same owner may be registered twice under one ID; each UnRegisterGuid call
            ' removes only one occurrence.
            nLst.Add(owner)
            ' A key exists only while its list holds at least one owner; UnRegisterGuid drops
            ' emptied lists to keep this true.
            m_LUT.Add(nUUID, nLst)

        Else

            'Add a new item to the registry entry.
            m_LUT(nUUID).Add(owner)

        End If

    End Sub
    ''' <summary>
    ''' Remove a class from the lut.
    ''' </summary>
    ''' <param name="nUUID">The UUID of the removed object.</param>
    ''' <param name="owner">An IGH_ActiveObject instance that owns this UUID.</param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal nUUID As Guid, ByVal owner As IGH_ActiveObject)

        'Check if the LUT contains this GUID.
        If Not m_LUT.ContainsKey(nUUID) Then Exit Sub

        'Remove the item.
        Dim oLst As List(Of IGH_ActiveObject) = m_LUT(nUUID)
        ' An owner that is not in the list leaves the entry untouched.
        If Not oLst.Remove(owner) Then Exit Sub

        'If (oLst.Count = 0) then remove the entire list.
        If (oLst.Count = 0) Then m_LUT.Remove(nUUID)

    End Sub
    ''' <summary>
    ''' Tests if a given UUID is contained within the lut.
    ''' </summary>
    ''' <param name="id">The UUID to find.</param>
    ''' <returns>True if the UUID exists, false otherwise.</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Contains(ByVal id As Guid) As Boolean
        Get
            ' The default property returns a Boolean, so lut(id) only tests presence; use Objects
            ' to get the owners.
            Return m_LUT.ContainsKey(id)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the IGH_ActiveObject instances that own a given UUID.
    ''' </summary>
    ''' <param name="id">The UUID to query.</param>
    ''' <value></value>
    ''' <returns>The list of instances that matched the UUID on success, an empty list if the UUID was not found.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Objects(ByVal id As Guid) As List(Of IGH_ActiveObject)
        Get
            'Check if an entry exists.
            If Not m_LUT.ContainsKey(id) Then Return New List(Of IGH_ActiveObject)

            'Return the list.
            Return m_LUT(id)
        End Get
    End Property

    ''' <summary>
    ''' Afterwards every ID reads as absent and Objects returns empty lists.
    ''' </summary>
    Public Sub DestroyCache()
        'Clear the internal LUT.
        m_LUT.Clear()
    End Sub
    ''' <summary>
    ''' Removes all ids and owners.
    ''' </summary>
    Public Sub Clear()
        DestroyCache()
    End Sub
    ''' <summary>
    ''' Gets the number of ids in the table.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return m_LUT.Count
        End Get
    End Property
    ''' <summary>
    ''' Gets every owner registered under any id.
    ''' </summary>
    Public ReadOnly Property AllObjects As List(Of IGH_ActiveObject)
        Get
            Return FlattenObjectCache()
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list in Guid key order, then registration order within each ID; an owner under
    ''' several IDs, or registered twice, appears once per registration.
    ''' </summary>
    Public Function FlattenObjectCache() As List(Of IGH_ActiveObject)

        'Create a list that will contain absolutely all objects.
        Dim Curr As New List(Of IGH_ActiveObject)

        'Compose a large list containing every active object.
        Dim t As List(Of IGH_ActiveObject)
        For Each t In m_LUT.Values

            ' m_LUT is protected, so a derived class could store Nothing; RegisterGuid never does.
            If t Is Nothing Then Continue For               'Skip null lists.
            Curr.AddRange(t)                                'Add every object from each list.

        Next t


        'Release unused capacity.
        Curr.TrimExcess()

        Return Curr

    End Function

#End Region

End Class
End Namespace
