' Resolves a type full name to a concrete IGH_Goo type from the component server's libraries. The
' first lookup builds the goo list, and resolved names are cached; Clear drops both caches so the
' next lookup rescans. An exact ordinal full-name match wins; otherwise a case-insensitive
' short-name match is used.
Namespace Grasshopper.Kernel.Data
  Friend Class GH_TypeCache
    Private Shared TypeNameTable As SortedDictionary(Of String, System.Type)
    Private Shared GooTable As List(Of System.Type)

    Public Shared Sub Clear()
      TypeNameTable = Nothing
      GooTable = Nothing
    End Sub

    Public Shared Function FindGooType(typeFullName As String) As System.Type
      If (GooTable Is Nothing) Then
        Dim assemblies As New List(Of System.Reflection.Assembly)()

        For Each [lib] As GH_AssemblyInfo In Grasshopper.Instances.ComponentServer.Libraries
          assemblies.Add([lib].Assembly)
        Next

        GooTable = New List(Of System.Type)

        Dim gooInterface As System.Type = GetType(Grasshopper.Kernel.Types.IGH_Goo)

        For Each assembly As System.Reflection.Assembly In assemblies
          Dim allTypes() As System.Type
          Try
            allTypes = assembly.GetExportedTypes
          Catch ex As Exception
            ' If an assembly's exported types cannot be read, that assembly is skipped instead of
            ' ending the whole scan.
            Continue For
          End Try

          For Each gooType As System.Type In allTypes
            If ((gooType.IsAbstract) OrElse (gooType.IsInterface)) Then Continue For
            If (Not gooInterface.IsAssignableFrom(gooType)) Then Continue For
            GooTable.Add(gooType)
          Next
        Next
      End If

      If (TypeNameTable Is Nothing) Then
        TypeNameTable = New SortedDictionary(Of String, System.Type)
      End If

      Dim found As System.Type = Nothing
      ' Only resolved names are stored, so a name that finds nothing is rescanned on every call.
      TypeNameTable.TryGetValue(typeFullName, found)
      If (found Is Nothing) Then
        ' With no dot, LastIndexOf returns -1 and the whole string is the short name;
        ' "A.B.GH_Point" gives "GH_Point".
        Dim point As Integer = typeFullName.LastIndexOf(".")
        Dim typeName As String = typeFullName.Substring(point + 1)
        Dim probable As System.Type = Nothing

        For Each gooType As System.Type In GooTable
          If gooType.FullName.Equals(typeFullName, StringComparison.Ordinal) Then
            TypeNameTable.Add(typeFullName, gooType)
            Return gooType
          End If

          ' Later matches overwrite earlier ones, so the last short-name match in scan order is
          ' kept.
          If (gooType.Name.Equals(typeName, StringComparison.OrdinalIgnoreCase)) Then probable = gooType
        Next

        If (probable IsNot Nothing) Then
          found = probable
          TypeNameTable.Add(typeFullName, found)
        End If
      End If

      Return found
    End Function
  End Class
End Namespace
