''' <summary>
''' Chooses the toolbar layout; active and inactive variants lay out alike.
''' </summary>
Public Enum ToolbarMode As Integer
    None = 0
    GA_Active = 1
    GA_Inactive = 2
    SA_Active = 3
    SA_Inactive = 4
End Enum
