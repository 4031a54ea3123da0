' Abstract base for modules hosted on the home shell. MEF fills lazily wrapped service imports,
' and each one is resolved on the first read of its property. The Action command created in the
' constructor runs SelectModule, which asks the module home controller for a Change transition
' carrying this module. Activate publishes the home-module and dashboard-pin events, sets IsActive
' and inserts a help menu item. Deactivate clears the flag and removes the first item whose text
' matches, so HelpMenuItemText should return the same value between the two calls.
Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.AboutBox.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Help.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.ModuleHome.Controller
Imports Pelrenor.SPECP.Client.Infrastructure.Resources
Imports Pelrenor.SPECP.Client.Infrastructure.Services.MenuService.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.SplashScreen.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Wrappers.FileSystem
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.ViewModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Namespace Base.Classes

    Public MustInherit Class SPEModuleBase
        Inherits NotificationObject
        Implements ISPEModule
        Implements ISPEHomeModule


#Region " Member Variables "

        ''' <summary>
        ''' These Lazy imports stay Nothing until MEF composes the part, so reading any service
        ''' property before composition throws a NullReferenceException rather than returning
        ''' Nothing.
        ''' </summary>
        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As Lazy(Of IEventAggregator)
        <Import(GetType(ISPELogger))>
        Private mobjLogger As Lazy(Of ISPELogger)
        <Import(GetType(ISPEHelpController))>
        Private mobjHelpController As Lazy(Of ISPEHelpController)
        <Import(GetType(ISPEHomeMenuService))>
        Private mobjHomeMenuService As Lazy(Of ISPEHomeMenuService)
        <Import(GetType(ISPEFileSystemWrapper))>
        Private mobjFileSystemWrapper As Lazy(Of ISPEFileSystemWrapper)
        ''' <summary>
        ''' The module home controller is imported through its state-typed interface, and
        ''' SelectModule uses it to request module switches.
        ''' </summary>
        <Import(GetType(ISPEStateController(Of SPEModuleHomeControllerState)))>
        Private mobjSPEModuleHomeController As Lazy(Of ISPEStateController(Of SPEModuleHomeControllerState))
        ''' <summary>
        ''' The command is created once in the constructor, and the Action property hands out this
        ''' same instance on every read.
        ''' </summary>
        Private mobjActionCommand As ICommand
        ''' <summary>
        ''' These backing fields serve IsActive, IsSelected and IsVisible, whose setters raise
        ''' PropertyChanged so bound views refresh.
        ''' </summary>
        Private mblnIsActive As Boolean
        Private mblnIsSelected As Boolean
        Private mblnIsVisible As Boolean

#End Region

#Region " Properties "

        Public MustOverride ReadOnly Property DisplayDescription As String Implements ISPEModule.DisplayDescription

        Public MustOverride ReadOnly Property DisplayName As String Implements ISPEModule.DisplayName

        Public MustOverride ReadOnly Property ImageName As String Implements ISPEModule.ImageName

        Public MustOverride ReadOnly Property ProductImage As String Implements ISPEModule.ProductImage

        ''' <summary>
        ''' Gets the reference to the home page module controller.
        ''' </summary>
        ''' <value>The module home controller.</value>
        Public ReadOnly Property ModuleHomeController As ISPEStateController(Of SPEModuleHomeControllerState)
            Get
                ' Reading Value creates or fetches the exported controller on first access, and
                ' later reads reuse it.
                Return Me.mobjSPEModuleHomeController.Value
            End Get
        End Property

        ''' <summary>
        ''' Gets the file system wrapper.
        ''' </summary>
        ''' <value>The file system wrapper.</value>
        Protected ReadOnly Property FileSystemWrapper As ISPEFileSystemWrapper
            Get
                Return Me.mobjFileSystemWrapper.Value
            End Get
        End Property

#Region " Dependency Properties "


        Public ReadOnly Property EventAggregator As IEventAggregator Implements ISPEModule.EventAggregator
            Get
                Return Me.mobjEventAggregator.Value
            End Get
        End Property
        Public ReadOnly Property Logger As ISPELogger Implements ISPEModule.Logger
            Get
                Return Me.mobjLogger.Value
            End Get
        End Property

        ''' <summary>
        ''' Gets the help controller interafce
        ''' </summary>
        ''' <value>The help controller.</value>
        Protected ReadOnly Property HelpController() As ISPEHelpController
            Get
                Return Me.mobjHelpController.Value
            End Get
        End Property

        Protected ReadOnly Property HomeMenuService() As ISPEHomeMenuService
            Get
                Return Me.mobjHomeMenuService.Value
            End Get
        End Property

#End Region

#End Region

#Region " Constructor / Destructor "

        Public Sub New()
            ' The DelegateCommand is built with no can-execute delegate, so it always reports
            ' executable and simply calls SelectModule.
            Me.mobjActionCommand = New DelegateCommand(AddressOf SelectModule)
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        '''     Selects current module
        ''' </summary>
        Public Sub SelectModule() Implements ISPEModule.SelectModule
            ' Passing Me in the arguments tells the controller which module the Change transition
            ' is for.
            Me.ModuleHomeController.RequestStateChange(SPEModuleHomeControllerState.Change, New SPERequestStateChangeArgs(Me))
        End Sub

        ''' <summary>
        ''' Initializes this instance.
        ''' </summary>
        Public Overridable Sub Initialize() Implements ISPEModule.Initialize

            ' GetType returns the runtime derived type, so this is the simple name of the concrete
            ' module's assembly, not this base assembly.
            Dim moduleName As String = Me.GetType().Assembly.GetName().Name

            ' An empty name skips both the log entry and the splash update.
            If Not String.IsNullOrEmpty(moduleName) Then

                Me.Logger.Info(moduleName + " module Initialize().")

                ' The splash text is resource string 31034, a space, then the assembly name; for
                ' an assembly named "Sales.Module" the text ends in " Sales.Module".
                Dim mprospnSplashMessage = New SPESplashScreenMessageUpdateEvent With {
                    .Message = SPEResources.GetString(31034) + " " + moduleName}

                ' Publishing through the aggregator lets any splash-screen subscriber show the
                ' loading message without a direct reference to this module.
                Me.EventAggregator.GetEvent(Of SPESplashScreenMessageUpdateEvent)().Publish(mprospnSplashMessage)
            End If
        End Sub

#Region "Home Menu Commands"

        ''' <summary>
        ''' Activates module view
        ''' </summary>
        Public Overridable Sub Activate() Implements ISPEModule.Activate

            'publish SPEHomeModuleChanged Event to notify other components that a new module is about to activate and also set UserInterface to old state
            Me.EventAggregator.GetEvent(Of SPEHomeModuleChanged)().Publish(New SPEHomeModuleChanged With {.CurrentModule = Me})

            ' A freshly constructed pin event has LoadUserPreferences set to True by its
            ' constructor and PinSideBarMenu left False, and that is the payload subscribers
            ' receive here.
            If Not Me.EventAggregator.GetEvent(Of SPEDashBoardPinChanged)() Is Nothing Then
                Me.EventAggregator.GetEvent(Of SPEDashBoardPinChanged)().Publish(New SPEDashBoardPinChanged)

            End If

            ' The setter raises PropertyChanged for IsActive even if the value is already True.
            Me.IsActive = True

            'If module has module help, add module help related menu item
            If Me.HasModuleHelp Then
                ' Each call inserts a new item at index 0, while Deactivate removes one matching
                ' item per call, so Activate and Deactivate are expected to alternate.
                Me.CreateModuleHelpMenuItem()
            End If

        End Sub

        ''' <summary>
        ''' Deactivates current module
        ''' </summary>
        Public Overridable Sub Deactivate() Implements ISPEModule.Deactivate
            Me.IsActive = False

            'If module has module help, remove module help related menu item
            If Me.HasModuleHelp Then
                Me.RemoveModuleHelpMenuItem()
            End If
        End Sub

        ''' <summary>
        ''' Opens module help
        ''' </summary>
        Public Overridable Sub OpenModuleHelp() Implements ISPEModule.OpenModuleHelp
            ' The help window receives the two article IDs, the start page ("index.htm" unless
            ' overridden) and the URL (empty unless overridden), all from overridable properties.
            HelpController.ShowHelpWindow(WebHelpMainArticleID, WebHelpMainArticleSubID, WebHelpStartPageName, ModuleHelpURL)
        End Sub

#End Region

        ''' <summary>
        ''' Changes the Header and Footer Height to Maximum
        ''' </summary>
        Protected Sub ResizeHeaderAndFooterToMaximum()
            ' This calls the shared resize helper with a header height of 55 and a footer height
            ' of 10.
            ResizeHeaderAndFooter(55, 10)
        End Sub

        ''' <summary>
        ''' Changes the Header and Footer Height to Normal
        ''' </summary>
        Protected Sub ResizeHeaderAndFooterToNormal()
            ' This calls the shared resize helper with a header height of 80 and a footer height
            ' of 45.
            ResizeHeaderAndFooter(80, 45)
        End Sub

        ''' <summary>
        ''' Sets the Header and Footer Height
        ''' </summary>
        ''' <param name="pintHeaderHeight">new height of Header</param>
        ''' <param name="pintFooterHeight">new height of Footer</param>
        Protected Sub ResizeHeaderAndFooter(ByVal pintHeaderHeight As Integer, ByVal pintFooterHeight As Integer)
            ' This requires a main window that contains an element named "UXTContent" of type
            ' UxtContent; the later lines dereference the TryCast result without checking it.
            Dim mobjMainWindow = CType(Application.Current.MainWindow, Window)
            Dim mobjUxtControl = TryCast(mobjMainWindow.FindName("UXTContent"), Pelrenor.UX.WPF.Controls.UxtContent)

            ' Each height property gets its own animation object. With no From value set, each
            ' animation starts from the property's current value.
            Dim mprop1 = New DoubleAnimation()
            Dim mprop2 = New DoubleAnimation()

            ' The Integer height widens to Double for the animation target, and both animations
            ' last 0.3 seconds.
            mprop1.To = pintHeaderHeight
            mprop1.Duration = TimeSpan.FromSeconds(0.3)

            ' The header height animates only when a header is present, and the footer check below
            ' works the same way.
            If mobjUxtControl.Header IsNot Nothing Then
                mobjUxtControl.BeginAnimation(Pelrenor.UX.WPF.Controls.UxtContent.HeaderHeightProperty, mprop1)
            End If

            mprop2.To = pintFooterHeight
            mprop2.Duration = TimeSpan.FromSeconds(0.3)

            If mobjUxtControl.Footer IsNot Nothing Then
                mobjUxtControl.BeginAnimation(Pelrenor.UX.WPF.Controls.UxtContent.FooterHeightProperty, mprop2)
            End If
        End Sub

        ''' <summary>
        ''' Builds the help menu item whose text is HelpMenuItemText and whose command opens module
        ''' help, puts it first in the home help menu, then refreshes the menu.
        ''' </summary>
        Private Sub CreateModuleHelpMenuItem()
            'Create new menu item with properties
            Dim mobjHelpMenuItem As New Pelrenor.UX.WPF.Controls.HomeMenuItem With {.Text = Me.HelpMenuItemText}
            ' This local shadows the class-level field of the same name, so the module's Action
            ' command is left untouched.
            Dim mobjActionCommand As ICommand

            'Handle click even on menu item by executing  command
            mobjActionCommand = New DelegateCommand(AddressOf OpenModuleHelp)
            mobjHelpMenuItem.Command = mobjActionCommand

            'insert Menu item as first item in the list
            Me.HomeMenuService.HelpMenu.Items.Insert(0, mobjHelpMenuItem)

            'update user interface
            Me.HomeMenuService.RefreshMenuItems()
        End Sub

        ''' <summary>
        ''' Finds the item by text equality rather than by reference. If HelpMenuItemText has
        ''' changed since Activate, for example through an overridden title, nothing is removed and
        ''' no refresh happens.
        ''' </summary>
        Private Sub RemoveModuleHelpMenuItem()
            'if menu item with current module help name exist in the list, then remove this item from list
            If Me.HomeMenuService.HelpMenu.Items.Any(Function(x) x.Text = Me.HelpMenuItemText) Then
                ' First returns the earliest match, so only one duplicate-text item is removed per
                ' call.
                Me.HomeMenuService.HelpMenu.Items.Remove(Me.HomeMenuService.HelpMenu.Items.First(Function(x) x.Text = Me.HelpMenuItemText))

                'update user interface
                Me.HomeMenuService.RefreshMenuItems()
            End If
        End Sub

#End Region

#Region " ISPEModule "

        ''' <summary>
        ''' Derived classes can override Action to supply a command other than the select command
        ''' built in the constructor.
        ''' </summary>
        Public Overridable ReadOnly Property Action As ICommand Implements ISPEHomeModule.Action
            Get
                Return Me.mobjActionCommand
            End Get
        End Property

        ''' <summary>
        ''' By default a module can be used without a login; override to return True to require one.
        ''' </summary>
        Public Overridable ReadOnly Property IsLoginRequired As Boolean Implements ISPEHomeModule.IsLoginRequired
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The empty default reaches ShowHelpWindow unchanged from OpenModuleHelp.
        ''' </summary>
        Public Overridable ReadOnly Property ModuleHelpURL As String Implements ISPEHomeModule.ModuleHelpURL, ISPEModule.ModuleHelpURL
            Get
                Return String.Empty
            End Get

        End Property

        Public Overridable ReadOnly Property ProductTitle As String Implements ISPEHomeModule.ProductTitle, ISPEModule.ProductTitle
            Get
                Return String.Empty
            End Get

        End Property

        Public Overridable ReadOnly Property ScreenTitle As String Implements ISPEHomeModule.ScreenTitle, ISPEModule.ScreenTitle
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property ScreenSubTitle As String Implements ISPEHomeModule.ScreenSubTitle, ISPEModule.ScreenSubTitle
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property WebHelpMainArticleID As String Implements ISPEHomeModule.WebHelpMainArticleID, ISPEModule.WebHelpMainArticleID
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property WebHelpMainArticleSubID As String Implements ISPEHomeModule.WebHelpMainArticleSubID, ISPEModule.WebHelpMainArticleSubID
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property WebHelpStartPageName As String Implements ISPEHomeModule.WebHelpStartPageName, ISPEModule.WebHelpStartPageName
            Get
                Return "index.htm"
            End Get
        End Property

        ''' <summary>
        ''' By default a module has no about box.
        ''' </summary>
        Public Overridable ReadOnly Property AboutBox As ISPEAboutBox Implements ISPEHomeModule.AboutBox, ISPEModule.AboutBox
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property HelpMenuItemText As String Implements ISPEHomeModule.HelpMenuItemText
            Get
                ' With title "Billing" and screen "Invoices" the text is "Billing Invoices " plus
                ' resource 9451. With both left at their empty defaults it becomes two spaces
                ' followed by the resource text.
                Return Me.ProductTitle + " " + Me.ScreenTitle + " " + SPEResources.GetString(9451)
            End Get
        End Property

        ''' <summary>
        ''' Returning False from an override skips both menu-item insertion in Activate and removal
        ''' in Deactivate.
        ''' </summary>
        Public Overridable ReadOnly Property HasModuleHelp As Boolean Implements ISPEHomeModule.HasModuleHelp
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property IsHelpEnabled As Boolean Implements ISPEHomeModule.IsHelpEnabled
            Get
                Return True
            End Get
        End Property

        Public Property IsActive As Boolean Implements ISPEHomeModule.IsActive
            Get
                Return Me.mblnIsActive
            End Get
            Set(value As Boolean)
                Me.mblnIsActive = value
                ' Prism's NotificationObject takes the property name from the lambda, so renaming
                ' the property keeps the notification correct. It is raised on every set, changed
                ' or not.
                MyBase.RaisePropertyChanged(Function() IsActive)
            End Set
        End Property

        Public Property IsSelected As Boolean Implements ISPEHomeModule.IsSelected
            Get
                Return Me.mblnIsSelected
            End Get
            Set(value As Boolean)
                Me.mblnIsSelected = value
                MyBase.RaisePropertyChanged(Function() IsSelected)
            End Set
        End Property

        Public Property IsVisible As Boolean Implements ISPEModule.IsVisible
            Get
                Return Me.mblnIsVisible
            End Get
            Set(value As Boolean)
                Me.mblnIsVisible = value
                MyBase.RaisePropertyChanged(Function() IsVisible)
            End Set
        End Property
#End Region

    End Class
End Namespace
