Imports Grasshopper.Kernel
Imports Rhino.Runtime

Namespace Grasshopper
#If Not Eto_Migration Then
    ''' <summary>
    ''' Compiled only when Eto_Migration is not defined, this module lets a nullable Boolean setting
    ''' be saved to a GH_SettingsServer by converting it to a plain Boolean first.
    ''' </summary>
    Module EtoCompatibility
        Public Sub SetValue(settingServer As GH_SettingsServer, key As String, value As Boolean?)
            ' A null value is stored as False.
            settingServer.SetValue(key, If(value.HasValue, value.Value, False))
        End Sub
    End Module
#End If

End Namespace
