' Home menu service. It holds the menu items and the home-module tracker, exposes settable help
' and preferences entries, adds and removes items, adds and returns a separator, refreshes the
' menu, and creates an about-box entry, optionally for a given product title.
Imports Pelrenor.UX.WPF.Controls

Namespace Services.MenuService.Interfaces
    Public Interface ISPEHomeMenuService
        ReadOnly Property HomeMenuItems() As Global.Pelrenor.SPECP.Client.Infrastructure.Base.Controls.HomeMenuItems
        ReadOnly Property HomeModuleTracker() As Global.Pelrenor.SPECP.Client.Infrastructure.ModuleHome.Interfaces.ISPEHomeModuleTracker
        Property HelpMenu() As HomeMenuItem
        Property PreferencesMenu() As HomeMenuItem
        Sub AddMenuItem(pobjMenuItem As HomeMenuItem)
        Sub RemoveMenuItem(pobjMenuItem As HomeMenuItem)
        Sub RefreshMenuItems()
        Function AddSeparatorToMenu() As HomeMenuItem
        Sub CreateAboutBoxMenuItem()
        Sub CreateAboutBoxMenuItem(pstrProductTitle As String)
        Sub RemoveHelpMenuItem(pobjMenuItemName As String)
    End Interface
End Namespace
