Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MacResources

        Public ReadOnly Property GrasshopperPanelIconMac() As System.Drawing.Icon
            Get
                Return Rhino.UI.DrawingUtilities.IconFromResource("Grasshopper.GrasshopperPanelIconMac.ico", GetType(My.Resources.Resources).Assembly)
            End Get
        End Property
    End Module
End Namespace
