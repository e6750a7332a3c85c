' Enumerates the application's views, one member per screen, such as About, Settings or Update.
Namespace Core
Public Enum ViewManagerViews
    AboutView
    ExportBcrView
    ExportStatusView
    ImportBaselineView
    ImportStatusView
    IpmdarHomeView
    MilesToPngView
    SettingsView
    UpdateView

End Enum
End Namespace
