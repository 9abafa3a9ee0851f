' Stores obsolete per-object user data as GH_LooseChunk entries keyed by Guid in a sorted
' dictionary. GH_UserDataAccess uses reflection to reach the dictionary on an owner goo. It looks
' for an instance field named m_userdata (any case, public or not) whose type can hold a
' GH_UserData. It then reads, creates, replaces or deletes entries in that dictionary. If the
' owner has no such field, queries return False or Nothing and entries can't be created. The
' dictionary itself is created only on the first CreateEntry.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Types

  <System.Obsolete("UserData has been discontinued for the time being")> _
  Public NotInheritable Class GH_UserData
    Inherits SortedDictionary(Of Guid, GH_LooseChunk)

#Region "Non-Persistent UserData field access"
    ''' <summary>
    ''' This cached type is what GetUDField checks the field's declared type against.
    ''' </summary>
    Private Shared s_type As Type = GetType(GH_UserData)
    Public Shared ReadOnly Property UD_Type() As Type
      Get
        Return s_type
      End Get
    End Property
#End Region

  End Class

#Region "GH_UserDataAccess"
  'Decoupling enabler to allow reading/writing specif types.
  <System.Obsolete("UserData has been discontinued for the time being")> _
  Public NotInheritable Class GH_UserDataAccess
    Private m_owner As IGH_Goo
    Private m_owner_type As Type
    Private m_owner_field As System.Reflection.FieldInfo
    Public Sub New(ByVal owner As IGH_Goo)
      If (owner Is Nothing) Then Throw New ArgumentNullException("owner")
      m_owner = owner
      m_owner_type = owner.GetType
      ' The field is resolved once here, and every later call reads or writes the same FieldInfo.
      m_owner_field = GetUDField()
    End Sub

    Public ReadOnly Property IsUserData() As Boolean
      Get
        Dim ud As GH_UserData = GetUDInstance()
        If (ud Is Nothing) Then Return False
        ' An existing but empty dictionary counts as having no user data.
        If (ud.Count = 0) Then Return False
        Return True
      End Get
    End Property

    Public Function IsEntry(ByVal id As Guid) As Boolean
      Dim ud As GH_UserData = GetUDInstance()
      If (ud Is Nothing) Then Return False
      Return ud.ContainsKey(id)
    End Function
    Public Function GetEntry(ByVal id As Guid) As GH_IO.Serialization.GH_Chunk
      Dim ud As GH_UserData = GetUDInstance()
      If (ud Is Nothing) Then Return Nothing

      Dim entry As GH_LooseChunk = Nothing
      ' On a missing id, TryGetValue leaves entry as Nothing, which is what gets returned.
      ud.TryGetValue(id, entry)
      Return entry
    End Function
    ''' <summary>
    ''' Any existing entry under id is removed first, so this always yields a new empty chunk named
    ''' after the Guid's string form. It puts a new dictionary into the owner's field if none is
    ''' there yet.
    ''' </summary>
    Public Function CreateEntry(ByVal id As Guid) As GH_IO.Serialization.GH_Chunk
      Dim ud As GH_UserData = GetUDInstance()
      If (ud Is Nothing) Then ud = CreateUDInstance()
      If (ud Is Nothing) Then Return Nothing

      ud.Remove(id)
      Dim entry As New GH_LooseChunk(id.ToString)
      ud.Add(id, entry)

      Return entry
    End Function
    Public Function GetOrCreateEntry(ByVal id As Guid) As GH_IO.Serialization.GH_Chunk
      Dim ud As GH_UserData = GetUDInstance()
      ' This falls back to CreateEntry both when the dictionary is missing and when the id is
      ' absent, so a missing dictionary is created on the way.
      If (ud Is Nothing) Then Return CreateEntry(id)

      Dim entry As GH_LooseChunk = Nothing
      If (ud.TryGetValue(id, entry) = True) Then
        Return entry
      Else
        Return CreateEntry(id)
      End If
    End Function
    Public Function DeleteEntry(ByVal id As Guid) As Boolean
      Dim ud As GH_UserData = GetUDInstance()
      If (ud Is Nothing) Then Return False

      Return ud.Remove(id)
    End Function

    Private Function GetUDField() As System.Reflection.FieldInfo
      If (m_owner Is Nothing) Then Return Nothing
      If (m_owner_type Is Nothing) Then Return Nothing

      Dim field As System.Reflection.FieldInfo = m_owner_type.GetField("m_userdata", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
      If (field Is Nothing) Then Return Nothing

      ' A field declared as GH_UserData, or as a base type such as Object, qualifies. A field
      ' declared as String does not, and is treated as having no field.
      If Not (field.FieldType.IsAssignableFrom(GH_UserData.UD_Type)) Then Return Nothing

      Return field
    End Function
    Private Function GetUDInstance() As GH_UserData
      If (m_owner_field Is Nothing) Then Return Nothing
      Dim value As Object = m_owner_field.GetValue(m_owner)
      If (value Is Nothing) Then Return Nothing

      Return DirectCast(value, GH_UserData)
    End Function
    Private Function CreateUDInstance() As GH_UserData
      If (m_owner_field Is Nothing) Then Return Nothing
      Dim ud As New GH_UserData
      m_owner_field.SetValue(m_owner, ud)

      Return ud
    End Function
    Private Sub DestroyUDInstance()
      If (m_owner_field Is Nothing) Then Return
      m_owner_field.SetValue(m_owner, Nothing)
    End Sub
  End Class
#End Region
End Namespace
