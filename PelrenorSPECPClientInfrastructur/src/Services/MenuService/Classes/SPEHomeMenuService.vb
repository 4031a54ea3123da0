Imports System.ComponentModel.Composition
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.Prism.Events
Imports Pelrenor.UX.WPF.Controls
Imports Microsoft.Practices.Prism.Commands
Imports Pelrenor.SPECP.Client.Infrastructure.Services.MenuService.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Services.ChangeTheme.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Help.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Services.ChangeTheme.Classes
Imports Microsoft.Practices.ServiceLocation
Imports Microsoft.Practices.Prism.Regions
Imports Pelrenor.SPECP.Client.Infrastructure.ModuleHome.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Controls
Imports System.Resources
Imports Pelrenor.SPECP.Client.Infrastructure.Resources
Imports Microsoft.Practices.Prism.ViewModel
Imports System.Windows
Imports Pelrenor.SPECP.Client.Infrastructure.AboutBox.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs


Namespace Services.MenuService.Classes
    ''' <summary>
    ''' Implementation of the <see cref="ISPEHomeMenuService">ISPEHomeMenuService</see>.
    ''' </summary>
    <PartCreationPolicy(System.ComponentModel.Composition.CreationPolicy.Shared)> _
    <Export(GetType(ISPEHomeMenuService))> _
    Public Class SPEHomeMenuService
        Inherits NotificationObject
        Implements ISPEHomeMenuService
        Implements IPartImportsSatisfiedNotification

#Region "Private Variables"

        ''' <summary>
        ''' Lazy imports are resolved on first use of Value, not when the part is composed.
        ''' </summary>
        <Import(GetType(IEventAggregator))> _
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

        <[Import](GetType(ISPEChangeThemeService))> _
        Private mobjChangeThemeService As Lazy(Of ISPEChangeThemeService)

        <[Import](GetType(ISPEApplicationSettings))> _
        Private mobjAppSettings As Lazy(Of ISPEApplicationSettings)

        <[Import](GetType(ISPEHelpController))> _
        Private mobjHelpController As Lazy(Of ISPEHelpController)

        <[Import](GetType(ISPEHomeModuleTracker))> _
        Private mobjHomeModuleTracker As Lazy(Of ISPEHomeModuleTracker)

        <[Import](GetType(ISPESharedDialogServices))> _
        Private mobjDialogService As Lazy(Of Dialogs.ISPESharedDialogServices)

        ''' <summary>
        ''' Created in the constructor so that OnImportsSatisfied has a collection to fill.
        ''' </summary>
        Private mobjHomeMenuItems As HomeMenuItems


#End Region

#Region "Public Properties"

        ''' <summary>
        ''' <see cref="HomeMenuItems">HomeMenuItems</see> which will be returned for Menus.
        ''' </summary>
        Public ReadOnly Property HomeMenuItems() As HomeMenuItems Implements ISPEHomeMenuService.HomeMenuItems
            Get
                ' RefreshMenuItems replaces this instance, so callers holding an earlier reference
                ' keep a cleared collection.
                Return mobjHomeMenuItems
            End Get
        End Property

        ''' <summary>
        ''' <see cref="HomeMenuItem">HomeMenuItem</see> which will be returned for Help Menu.
        ''' </summary>
        Public Property HelpMenu() As HomeMenuItem Implements ISPEHomeMenuService.HelpMenu

        ''' <summary>
        ''' <see cref="HomeMenuItem">HomeMenuItem</see> which will be returned for Preferences Menu.
        ''' </summary>
        Public Property PreferencesMenu() As HomeMenuItem Implements ISPEHomeMenuService.PreferencesMenu

        ''' <summary>
        ''' Instance of the <see cref="ISPEHomeModuleTracker">ISPEHomeModuleTracker</see> used for Modules management
        ''' when asked for menu items services.
        ''' </summary>
        Public ReadOnly Property HomeModuleTracker() As ISPEHomeModuleTracker Implements ISPEHomeMenuService.HomeModuleTracker
            Get
                ' Resolving this import also resolves the tracker, which the AboutBox property
                ' reads while the menu is being built.
                Return mobjHomeModuleTracker.Value
            End Get
        End Property

#End Region

#Region "Private Properties"

        ''' <summary>
        ''' Instance of the <see cref="IEventAggregator">IEventAggregator</see> used for pub/sub events.
        ''' </summary>
        Private ReadOnly Property EventAggregator() As IEventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

        ''' <summary>
        ''' Instance of the <see cref="ISPEChangeThemeService">ISPEChangeThemeService</see> used to change the theme.
        ''' </summary>
        Private ReadOnly Property ChangeThemeService() As ISPEChangeThemeService
            Get
                Return mobjChangeThemeService.Value
            End Get
        End Property

        ''' <summary>
        ''' Instance of the <see cref="ISPEApplicationSettings">ISPEApplicationSettings</see> to get access to the underlying Application Settings.
        ''' </summary>
        Private ReadOnly Property ApplicationSettings() As ISPEApplicationSettings
            Get
                Return mobjAppSettings.Value
            End Get
        End Property

        ''' <summary>
        ''' Instance of the <see cref="ISPEHelpController">ISPEHelpController</see> used to shows the application help.
        ''' </summary>
        Private ReadOnly Property HelpController() As ISPEHelpController
            Get
                Return mobjHelpController.Value
            End Get
        End Property

        Private ReadOnly Property DialogService() As Dialogs.ISPESharedDialogServices
            Get
                Return mobjDialogService.Value
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SPEHomeMenuService">SPEHomeMenuService</see> class.
        ''' </summary>
        Public Sub New()

            MyBase.New

            ' Initialize
            mobjHomeMenuItems = New HomeMenuItems()
        End Sub

#End Region

#Region "ISPEHomeMenuService Implementation"

        ''' <summary>
        ''' Once the imports are satisfied initialize the menus.
        ''' </summary>
        Public Sub OnImportsSatisfied() Implements IPartImportsSatisfiedNotification.OnImportsSatisfied

            ' Add Separator for preferences
            Me.HomeMenuItems.Add(New HomeMenuItem() With {.IsSeparator = True})

            ' Create Preferences Menu
            Me.CreatePreferencesMenu()

            ' Add Separator for help
            Me.HomeMenuItems.Add(New HomeMenuItem() With {.IsSeparator = True})

            ' Create Help Menu
            Me.CreateHelpMenu()

            ' Add Separator for Exit
            Me.HomeMenuItems.Add(New HomeMenuItem() With {.IsSeparator = True})

            ' Create Exit Menu
            Me.CreateExitMenuItem()
        End Sub

        ''' <summary>
        ''' Add the specified <see cref="HomeMenuItem">HomeMenuItem</see> to Module Menu until the selected module is changed.
        ''' </summary>
        ''' <param name="pobjMenuItem">MenuItem to be added.</param>
        Public Sub AddMenuItem(ByVal pobjMenuItem As HomeMenuItem) Implements ISPEHomeMenuService.AddMenuItem

            ' A null item is rejected before any position check.
            If pobjMenuItem Is Nothing Then Throw New ArgumentNullException("pobjMenuItem")

            ' Always insert before standard 5 buttons
            If (Me.HomeMenuItems.Count - 5) > 0 Then

                ' After OnImportsSatisfied the list holds six entries: separator, Preferences,
                ' separator, Help, separator, Exit. With Count 6, the item goes to index 1, after
                ' the leading separator and before Preferences. A second item goes to index 2, so
                ' module items keep the order they were added. With fewer than six entries,
                ' nothing is inserted and no error is raised.
                Me.HomeMenuItems.Insert(Me.HomeMenuItems.Count - 5, pobjMenuItem)
            End If
        End Sub

        ''' <summary>
        ''' Removes the specified Menu Item from it's parent.
        ''' </summary>
        ''' <param name="pobjMenuItem">The Menu to be deleted.</param>
        Public Sub RemoveMenuItem(ByVal pobjMenuItem As HomeMenuItem) Implements ISPEHomeMenuService.RemoveMenuItem

            ' Check
            If pobjMenuItem Is Nothing Then Throw New ArgumentNullException("pobjMenuItem")

            ' Delete it
            If Me.HomeMenuItems.Contains(pobjMenuItem) Then
                ' Only top-level entries are searched, so children of Help or Preferences are left
                ' in place.
                Me.HomeMenuItems.Remove(pobjMenuItem)
            End If
        End Sub

        ''' <summary>
        ''' Removes at most one child of the Help menu: the first whose Text starts with the given
        ''' name. HelpMenu must already exist, so OnImportsSatisfied has to have run.
        ''' </summary>
        Public Sub RemoveHelpMenuItem(ByVal pobjMenuItemName As String) Implements ISPEHomeMenuService.RemoveHelpMenuItem

            ' The captured value is read only after the null check below.
            Dim strSearchStart As String = pobjMenuItemName

            ' Check
            If pobjMenuItemName Is Nothing Then Throw New ArgumentNullException("pobjMenuItemName")

            ' Delete it
            If Me.HelpMenu.Items.Any(Function(x) x.Text.StartsWith(strSearchStart)) Then
                ' Later children with the same prefix stay. StartsWith(String) compares using the
                ' current culture.
                Dim lobjItem As HomeMenuItem = Me.HelpMenu.Items.First(Function(x) x.Text.StartsWith(strSearchStart))

                If lobjItem IsNot Nothing Then
                    If Me.HelpMenu.Items.Contains(lobjItem) Then
                        Me.HelpMenu.Items.Remove(lobjItem)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Redraw Menu after Language change
        ''' </summary>
        Public Sub RefreshMenuItems() Implements ISPEHomeMenuService.RefreshMenuItems

            ' The items are copied first because the collection is cleared below.
            Dim lColl As New List(Of HomeMenuItem)

            lColl.AddRange(Me.HomeMenuItems)

            If (Me.mobjHomeMenuItems IsNot Nothing) Then
                Me.mobjHomeMenuItems.Clear()
                Me.mobjHomeMenuItems = Nothing
            End If

            ' A new instance with the same items makes bindings re-read the whole menu, so texts
            ' can be evaluated again in the new language.
            Me.mobjHomeMenuItems = New HomeMenuItems()

            For Each lMenuItem As HomeMenuItem In lColl
                Me.HomeMenuItems.Add(lMenuItem)
            Next

            ' Without this notification, views stay bound to the cleared collection.
            Me.RaisePropertyChanged(Function() Me.HomeMenuItems)
        End Sub

        ''' <summary>
        ''' Follows the same position rule as AddMenuItem. The separator is returned so the caller
        ''' can later pass it to RemoveMenuItem.
        ''' </summary>
        Public Function AddSeparatorToMenu() As HomeMenuItem Implements ISPEHomeMenuService.AddSeparatorToMenu

            Dim lobjMenuItem As New HomeMenuItem() With {.IsSeparator = True}
            Me.AddMenuItem(lobjMenuItem)

            Return lobjMenuItem
        End Function

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Create the base Help Menu.
        ''' </summary>
        ''' <remarks>The assumption of this implementation is that Modules will add their Help Menu Items as children of this menu.</remarks>
        Private Sub CreateHelpMenu()

            ' Create Help Menu
            Me.HelpMenu = New HomeMenuItem() With {.Text = SPEResources.GetString(31105)}

            ' Create Child Help Start Menu
            Dim lobjStartHelp As New HomeMenuItem()
            ' The product title comes from application settings and is prefixed to the localized
            ' text.
            lobjStartHelp.Text = Me.ApplicationSettings.ProductTitle & " " & SPEResources.GetString(31136)
            lobjStartHelp.Command = New DelegateCommand(AddressOf Me.ExecuteHelp)

            ' The help entry is always the first child. The About entry, if any, is added after
            ' it.
            Me.HelpMenu.Items.Add(lobjStartHelp)

            ' Add Help Menu
            Me.HomeMenuItems.Add(Me.HelpMenu)

            ' Create AboutBox Menu Item
            Me.CreateAboutBoxMenuItem()
        End Sub

        ''' <summary>
        ''' Create the base Preferences Menu.
        ''' </summary>
        Private Sub CreatePreferencesMenu()

            ' Create Preferences Menu
            Me.PreferencesMenu = New HomeMenuItem() With {.Text = SPEResources.GetString(31106)}

            ' Create Child Change Theme Menu
            Dim lobjStartHelp As New HomeMenuItem()
            ' A single entry that switches between the two themes.
            lobjStartHelp.Text = SPEResources.GetString(31035)
            lobjStartHelp.Command = New DelegateCommand(AddressOf Me.ExecuteChangeTheme)

            Me.PreferencesMenu.Items.Add(lobjStartHelp)

            ' Add Preferences Menu
            Me.HomeMenuItems.Add(Me.PreferencesMenu)
        End Sub

        ''' <summary>
        ''' Create the Exit Menu Item.
        ''' </summary>
        Private Sub CreateExitMenuItem()

            ' Create Exit Menu
            Dim lobjExit As New HomeMenuItem()
            ' Exit is added last, so AddMenuItem's count of five standard entries ends here.
            lobjExit.Text = SPEResources.GetString(31030)
            lobjExit.Command = New DelegateCommand(AddressOf Me.ExecuteExitApplication)

            ' Add Exit Menu
            Me.HomeMenuItems.Add(lobjExit)
        End Sub

        ''' <summary>
        ''' Callback to be invoked when user selects on "Exit" Button.
        ''' </summary>
        Private Sub ExecuteExitApplication()

            ' Initiate an Application Exit PubSub Request message
            Me.EventAggregator.GetEvent(Of SPEApplicationExitRequestedEvent).Publish(New SPEApplicationExitRequestedEvent())
        End Sub

        ''' <summary>
        ''' Callback to be invoked when user selects on "Change Theme" Button.
        ''' </summary>
        Private Sub ExecuteChangeTheme()

            ' Toggle rule: Glacier becomes Shadow, and every other current theme becomes Glacier.
            Dim lenumCurrentTheme As SPEThemeType = SPEThemeType.Glacier

            If (Me.ChangeThemeService.CurrentTheme = SPEThemeType.Glacier) Then
                lenumCurrentTheme = SPEThemeType.Shadow
            End If

            ' Only the event is published here. The theme service is not called to change
            ' anything.
            Me.EventAggregator.GetEvent(Of SPEThemeChanged).Publish(New SPEThemeChanged With {.Theme = lenumCurrentTheme})
        End Sub

        ''' <summary>
        ''' Callback to be invoked when user selects on "Help" Button.
        ''' </summary>
        Private Sub ExecuteHelp()

            ' Runs whenever the help entry is invoked.
            Me.HelpController.ShowHelpWindow()
        End Sub

#End Region


#Region "AboutBox"
        ''' <summary>
        ''' Gets the current <see cref="ISPEAboutBox">ISPEAboutBox</see>
        ''' </summary>
        Public ReadOnly Property AboutBox() As ISPEAboutBox
            Get
                ' Use the selected modules preference, otherwise use the application's AboutBox
                Dim lobjAboutBox As ISPEAboutBox = Nothing
                ' The selected module's about box takes precedence over the application's. This is
                ' evaluated on every read, so the result follows the current selection.
                If Me.HomeModuleTracker.SelectedModule IsNot Nothing AndAlso Me.HomeModuleTracker.SelectedModule.AboutBox IsNot Nothing Then
                    lobjAboutBox = Me.HomeModuleTracker.SelectedModule.AboutBox
                Else
                    ' Can be Nothing, in which case no About entry is created.
                    lobjAboutBox = Me.ApplicationSettings.AboutBox
                End If
                Return lobjAboutBox
            End Get
        End Property


        ''' <summary>
        ''' Create  AboutBox Menu Item for Application.
        ''' </summary>
        Public Sub CreateAboutBoxMenuItem() Implements ISPEHomeMenuService.CreateAboutBoxMenuItem
            ' Each call adds another About entry to the Help menu. Nothing is deduplicated.
            CreateAboutBoxMenuItem(Me.ApplicationSettings.ProductTitle)
        End Sub

        ''' <summary>
        ''' The title affects only the entry text. HelpMenu must exist before this is called, which
        ''' is why CreateHelpMenu assigns it first.
        ''' </summary>
        Public Sub CreateAboutBoxMenuItem(ByVal pstrProductTitle As String) Implements ISPEHomeMenuService.CreateAboutBoxMenuItem

            ' If there is an AboutBox in the application...
            If Me.AboutBox IsNot Nothing Then

                ' Setup AboutBox Command for Menu
                Dim lobjAboutBox As New HomeMenuItem() With {.Text = SPEResources.GetString(31104) & " " & pstrProductTitle}
                ' The existence check above uses the about box present at creation time. The
                ' command reads AboutBox again when clicked, so it shows the box of the module
                ' selected at that moment.
                lobjAboutBox.Command = New DelegateCommand(Sub()
                                                               Try
                                                                   Dim lobjDialog As UxtAboutBox = Me.AboutBox.CreateAboutBox()
                                                                   If lobjDialog IsNot Nothing Then
                                                                       ' Owning the dialog by the main window keeps it
                                                                       ' modal over, and centred relative to, that window.
                                                                       lobjDialog.Owner = Application.Current.MainWindow
                                                                       lobjDialog.ShowDialog()
                                                                   End If
                                                               Catch ex As Exception
                                                                   ' Failures while creating or showing the box are
                                                                   ' reported through the dialog service instead of
                                                                   ' escaping from the command.
                                                                   Me.DialogService.SPEDialog.ShowException(ex)
                                                               End Try
                                                           End Sub)

                ' Add to Help Menu
                Me.HelpMenu.Items.Add(lobjAboutBox)

            End If

        End Sub


#End Region

    End Class

End Namespace
