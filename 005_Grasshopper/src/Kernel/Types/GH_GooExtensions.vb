Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Each helper checks the specific interface first and falls back to IGH_GeometricGoo. A type
    ''' that implements both is therefore answered by the specific interface alone.
    ''' </summary>
    Friend Module GH_GooExtensions

        ''' <summary>
        ''' Checks whether a Goo can access external data.
        ''' This will return true for all referenced geometry instances.
        ''' </summary>
        ''' <param name="goo">Goo to test.</param>
        ''' <returns>True if <paramref name="goo"/> can access external data, false otherwise.</returns>
        <System.Runtime.CompilerServices.Extension>
        Friend Function IsReferencedData(goo As IGH_Goo) As Boolean
            Dim rg = TryCast(goo, IGH_ReferencedData)
            If rg IsNot Nothing Then Return rg.IsReferencedData

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            If geo IsNot Nothing Then Return geo.IsReferencedGeometry

            ' Nothing, and goo that is neither kind, count as not referenced.
            Return False
        End Function

        ''' <summary>
        ''' Checks whether a Goo's external data is available.
        ''' </summary>
        ''' <param name="goo">Goo to test.</param>
        ''' <returns>True if <paramref name="goo"/>'s external data has been loaded, 
        ''' false if either it failed to load or <paramref name="goo"/> cannot access external data.</returns>
        <System.Runtime.CompilerServices.Extension>
        Friend Function IsReferencedDataLoaded(goo As IGH_Goo) As Boolean
            Dim rg = TryCast(goo, IGH_ReferencedData)
            If rg IsNot Nothing Then Return rg.IsReferencedDataLoaded

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            If geo IsNot Nothing Then Return geo.IsGeometryLoaded

            ' Goo that cannot reference external data reports False here, the same as a failed
            ' load.
            Return False
        End Function

        ''' <summary>
        ''' Attempts to load external data.
        ''' </summary>
        ''' <param name="goo">Goo to test.</param>
        ''' <returns>True if <paramref name="goo"/>'s external data is loaded, 
        ''' false if either working data could not be loaded or <paramref name="goo"/> cannot access external data.</returns>
        <System.Runtime.CompilerServices.Extension>
        Friend Function LoadReferencedData(goo As IGH_Goo) As Boolean
            Dim rg = TryCast(goo, IGH_ReferencedData)
            If rg IsNot Nothing Then Return rg.LoadReferencedData()

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            ' The parameterless overload is used; no document is passed to the geometry.
            If geo IsNot Nothing Then Return geo.LoadGeometry()

            Return False
        End Function

        ''' <summary>
        ''' Unloads external data.
        ''' </summary>
        ''' <param name="goo">Goo to unload.</param>
        <System.Runtime.CompilerServices.Extension>
        Friend Sub UnloadReferencedData(goo As IGH_Goo)
            Dim rg = TryCast(goo, IGH_ReferencedData)
            If rg IsNot Nothing Then
                rg.UnloadReferencedData()
                Return
            End If

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            If geo IsNot Nothing Then
                ' Geometric goo has no unload call. Clearing its caches is the only action taken.
                geo.ClearCaches()
            End If
        End Sub

        ''' <summary>
        ''' Checks whether a Goo's external data can be internalised.
        ''' </summary>
        ''' <param name="goo">Goo to test.</param>
        ''' <returns>True if <paramref name="goo"/> can be internalised, false otherwise.</returns>
        <System.Runtime.CompilerServices.Extension>
        Friend Function IsInternalisable(goo As IGH_Goo) As Boolean
            Dim rg = TryCast(goo, IGH_ReferencedData)
            If rg IsNot Nothing Then Return TypeOf rg Is IGH_InternaliseAwareData

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            ' Any geometric goo counts as internalisable, whether or not it is referenced.
            If geo IsNot Nothing Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Converts referenced data into a value type.
        ''' </summary>
        ''' <param name="goo">Goo to internalise.</param>
        <System.Runtime.CompilerServices.Extension>
        Friend Sub InternalizeData(goo As IGH_Goo)
            ' IGH_InternaliseAwareData takes precedence. Such goo handles internalising entirely
            ' by itself.
            Dim id = TryCast(goo, IGH_InternaliseAwareData)
            If id IsNot Nothing Then
                id.InternaliseData()
                Return
            End If

            Dim geo = TryCast(goo, IGH_GeometricGoo)
            If geo IsNot Nothing AndAlso geo.IsReferencedGeometry Then
                If geo.IsGeometryLoaded Then
                    ' Clearing ReferenceID is what detaches the geometry. It happens only once the
                    ' geometry is present in memory.
                    geo.ReferenceID = Guid.Empty
                    Return
                End If

                ' If loading fails, the reference is left in place rather than cleared with no
                ' geometry behind it.
                If geo.LoadGeometry() Then
                    geo.ReferenceID = Guid.Empty
                End If
            End If
        End Sub

        ''' <summary>
        ''' Checks whether this Goo defines any remote objects.
        ''' </summary>
        ''' <param name="goo">Goo to test.</param>
        ''' <param name="obj">Object that owns <paramref name="goo"/>.</param>
        ''' <param name="table">Table to update with all remote IDs found in <paramref name="goo"/>.</param>
        <System.Runtime.CompilerServices.Extension>
        Friend Sub RegisterRemoteIDs(goo As IGH_Goo, obj As IGH_ActiveObject, table As GH_GuidTable)
            If TypeOf goo Is IGH_GeometricGoo Then
                Dim geo As IGH_GeometricGoo = CType(goo, IGH_GeometricGoo)
                ' Only referenced geometry adds an entry. A GH_GeometryGroup never does, because
                ' its IsReferencedGeometry is always False.
                If geo.IsReferencedGeometry Then table.Add(geo.ReferenceID, obj)
            End If
        End Sub

    End Module

End Namespace
