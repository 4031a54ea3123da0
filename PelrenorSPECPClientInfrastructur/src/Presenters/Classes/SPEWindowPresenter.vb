Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Regions
Imports Pelrenor.SPECP.Client.Infrastructure.UI.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Wrappers.ImageResource

Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Regions

Imports Pelrenor.UX.WPF.Controls

Namespace Presenters.Classes
    ''' <summary>
    ''' <see cref="ISPEWindowPresenter{ViewType, ViewModelType}"/> interface implementation providing <see cref="System.Windows.Window"/>
    ''' specific presenter functionality.
    ''' </summary>
    ''' <typeparam name="ViewType"><see cref="System.Windows.Window"/> type used as <see cref="ISPEWindowPresenter{ViewType, ViewModelType}.View"/>.</typeparam>
    ''' <typeparam name="IViewModelType"><see cref="ISPECloseableViewModel"/> base type used as 
    ''' <see cref="ISPEWindowPresenter{ViewType, ViewModelType}.ViewModel"/>.</typeparam>
    ''' <remarks>
    ''' This class is marked public to allow delivery of presenters to XAML views, as otherwise the public 
    ''' property getter cannot be found on the view.  We import only types, but not instances or their type
    ''' from outside this assembly.
    ''' </remarks>
    Public Class SPEWindowPresenter(Of ViewType As UxtWindow, IViewModelType As ISPECloseableViewModel)
        Inherits SPEPresenterBase(Of ViewType, IViewModelType)
        Implements ISPEWindowPresenter(Of ViewType, IViewModelType)

#Region "Member attributes"

        ''' <summary>
        ''' Collection of Regions within the <see cref="Window"/>
        ''' </summary>
        Private mobjWindowRegions As List(Of IRegion)

#End Region ' Member attributes

#Region "Properties"

        ''' <summary>
        ''' Set once in the constructor. Its icon image name becomes the window icon when a window
        ''' is initialized.
        ''' </summary>
        Protected Property ApplicationSettings() As ISPEApplicationSettings

        Protected Property ImageResourceWrapper() As ISPEImageResourceWrapper

#End Region ' Properties

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SPEWindowPresenter{ViewType, IViewModelType}"/> class.
        ''' </summary>
        ''' <param name="pobjRegionManager"><see cref="IRegionManager"/> used to manage regions.</param>
        ''' <param name="pobjRegionManagerHelper"><see cref=" ISPERegionManagerHelper"/> encapsulating region related functions.</param>
        ''' <param name="pobjView"><see cref="Lazy(Of T)"/> function to retrieve View instance.</param>
        ''' <param name="pobjViewmodel"><see cref="Lazy(Of T)"/> function to retrieve ViewModel instance.</param>
        ''' <param name="pobjApplicationSettings">Used to retrieve the Application icon.</param>
        ''' <param name="pobjImageResourceWrapper">Used to retrieve the Application icon.</param>
        Public Sub New(ByVal pobjRegionManager As IRegionManager,
                       ByVal pobjRegionManagerHelper As ISPERegionManagerHelper,
                       ByVal pobjView As Lazy(Of ViewType),
                       ByVal pobjViewmodel As Lazy(Of IViewModelType),
                       ByVal pobjApplicationSettings As ISPEApplicationSettings,
                       ByVal pobjImageResourceWrapper As ISPEImageResourceWrapper)
            ' Call base constructor
            MyBase.New(pobjRegionManager, pobjRegionManagerHelper, pobjView, pobjViewmodel)

            ' Both dependencies are checked before any field is assigned, so a rejected argument
            ' leaves no partly built presenter behind.
            If pobjApplicationSettings Is Nothing Then
                Throw New ArgumentNullException(NameOf(pobjApplicationSettings))
            End If

            If pobjImageResourceWrapper Is Nothing Then
                Throw New ArgumentNullException(NameOf(pobjImageResourceWrapper))
            End If

            ' Filled by HandleWindowRegionChanged while a window is open. The close check asks
            ' only the views in these regions.
            mobjWindowRegions = New List(Of IRegion)

            ' Setup Application settings
            Me.ApplicationSettings = pobjApplicationSettings

            Me.ImageResourceWrapper = pobjImageResourceWrapper
        End Sub

#End Region ' Constructors

#Region "Methods"

        ''' <summary>
        ''' Shows the presenter <see cref="ISPEPresenter(Of ViewType, ViewModelType).View"/> in a Modal window.
        ''' </summary>
        ''' <returns>A nullable bool value.  true or false dependent on whether the DialogResult property of the 
        ''' <see cref="ISPEPresenter(Of ViewType, ViewModelType).View"/> is set to true or false.  If DialogResult not set, this returns null.</returns>
        Public Function ShowInModalWindow() As Nullable(Of Boolean) Implements ISPEWindowPresenter(Of ViewType, IViewModelType).ShowInModalWindow
            ' Stays Nothing only when ShowDialog returns without a DialogResult. On an exception
            ' the method rethrows and never returns.
            Dim blnDialogResult As Boolean? = Nothing

            ' Any failure while wiring up or running the dialog undoes the wiring, closes the view
            ' and passes the exception on.
            Try
                InitializeWindow()

                ' Set Owner, if not set explicitly.
                If View.Owner Is Nothing Then
                    ' SingleOrDefault gives Nothing when no application window is active, which
                    ' triggers the fallback below.
                    View.Owner = System.Windows.Application.Current.Windows.OfType(Of Window)().SingleOrDefault(Function(x) x.IsActive)

                    ' Fallback: Sometimes there isn't the window which has Focus (e.g. DatabaseConnectionSettingsPresenter).
                    ' Then we set the Owner to the application's main window.
                    If View.Owner Is Nothing Then
                        View.Owner = System.Windows.Application.Current.MainWindow
                    End If
                End If

                ' Execute the window.
                blnDialogResult = View.ShowDialog()
            Catch exc As Exception
                ' Removed before Close so HandleCloseEvent neither asks the view models nor
                ' cancels this close.
                RemoveHandler View.Closing, AddressOf HandleCloseEvent

                ' Detaching the region manager and updating regions makes Prism drop the window's
                ' own regions from the shared region manager.
                Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(View, Nothing)
                Microsoft.Practices.Prism.Regions.RegionManager.UpdateRegions()

                RemoveHandler RegionManager.Regions.CollectionChanged, AddressOf HandleWindowRegionChanged
                RemoveHandler ViewModel.RequestClose, AddressOf View.Close

                If Not View Is Nothing Then
                    View.DataContext = Nothing
                    ' With the Closing handler gone, this close cannot be vetoed.
                    View.Close()
                End If

                ' A bare Throw keeps the original stack trace for the caller.
                Throw
            End Try

            Return blnDialogResult
        End Function

        ''' <summary>
        ''' Shows the presenter <see cref="ISPEPresenter(Of ViewType, ViewModelType).View"/> in a modeless window.
        ''' </summary>
        Public Sub ShowInModelessWindow() Implements ISPEWindowPresenter(Of ViewType, IViewModelType).ShowInModelessWindow
            InitializeWindow()

            ' Briefly topmost so the new window appears in front of the others. Resetting it
            ' afterwards keeps it from staying above them.
            View.Topmost = True
            View.Show()

            View.Activate()
            View.Topmost = False
        End Sub

        ''' <summary>
        ''' Initializes the Window (sets UI related properties, sets up events).
        ''' </summary>
        Private Sub InitializeWindow()
            ' The region manager is attached and the handler added before UpdateRegions. This way
            ' the regions declared in the window are recorded in mobjWindowRegions. Every region
            ' added to the shared manager while the handler is attached is recorded, not only this
            ' window's.
            Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(View, RegionManager)
            AddHandler RegionManager.Regions.CollectionChanged, AddressOf HandleWindowRegionChanged
            Microsoft.Practices.Prism.Regions.RegionManager.UpdateRegions()

            ' Setup required events
            AddHandler ViewModel.RequestClose, AddressOf View.Close
            AddHandler View.Closing, AddressOf HandleCloseEvent

            ' Startup processing on ViewModel
            RegionManagerHelper.CallOnNavigatedToOnViewModel(ViewModel)

            ' Set Help command, if not set explicitly
            If View.HelpCommand Is Nothing Then
                ' The command can execute only while the window's IsHelpEnabled is True.
                View.HelpCommand = New DelegateCommand(AddressOf ShowHelp, AddressOf CanShowHelp)
            End If

            ' Load the application's icon to be used for windows.
            If Not ImageResourceWrapper Is Nothing AndAlso Not ApplicationSettings Is Nothing Then
                ' The icon name comes from the application settings, so every window shares the
                ' application icon.
                View.Icon = ImageResourceWrapper.BitmapImage(ApplicationSettings.IconImageName)
            End If

            ' Set View DataContext
            View.DataContext = ViewModel
        End Sub

        ''' <param name="sender">
        ''' Window for which the requested close event has been raised.
        ''' </param>
        ''' <param name="e">Information about cancelling the current close event.</param>
        Private Sub HandleCloseEvent(sender As Object, e As CancelEventArgs)
            ' First check navigate states of all regions of window.
            If CheckNavigationStatusWindowSubRegions() Then
                ' Ask ViewModel for close request confirmation
                If RegionManagerHelper.CallConfirmNavigationRequestOnViewModel(ViewModel) Then
                    ' Runs only after all sub-views and the view model have agreed to close.
                    RegionManagerHelper.CallOnNavigatedFromOnViewModel(ViewModel)

                    ' Unregisters the window's regions from the shared region manager before the
                    ' handlers are detached.
                    Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(View, Nothing)
                    Microsoft.Practices.Prism.Regions.RegionManager.UpdateRegions()

                    RemoveHandler RegionManager.Regions.CollectionChanged, AddressOf HandleWindowRegionChanged
                    RemoveHandler ViewModel.RequestClose, AddressOf View.Close
                    ' Removing this handler inside its own call does not stop the current close.
                    ' It keeps a later close from reaching this presenter.
                    RemoveHandler View.Closing, AddressOf HandleCloseEvent
                    View.DataContext = Nothing
                Else
                    ' Close request has been cancelled by ViewModel
                    e.Cancel = True
                End If
            Else
                ' Close request is cancelled, because RegionManager's sub regions are cancelling navigation.
                e.Cancel = True
            End If
        End Sub

        ''' <summary>
        ''' Raised on the focused element so the Help binding nearest to it handles the request.
        ''' </summary>
        Private Sub ShowHelp()
            ApplicationCommands.Help.Execute(Nothing, Keyboard.FocusedElement)
        End Sub

        Private Function CanShowHelp() As Boolean
            Return CType(View, UxtWindow).IsHelpEnabled
        End Function

        ''' <summary>
        ''' Only Add and Remove are handled. Reset, Replace and Move leave the recorded list
        ''' unchanged.
        ''' </summary>
        Private Sub HandleWindowRegionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    If Not e.NewItems Is Nothing Then
                        For Each objView As Object In e.NewItems
                            mobjWindowRegions.Add(TryCast(objView, IRegion))
                        Next
                    End If
                Case NotifyCollectionChangedAction.Remove
                    If Not e.OldItems Is Nothing Then
                        For Each objView As Object In e.OldItems
                            Dim objRegion As IRegion = TryCast(objView, IRegion)
                            If mobjWindowRegions.Contains(objRegion) Then mobjWindowRegions.Remove(objRegion)
                        Next
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Checks Navigation states (<see cref="IConfirmNavigationRequest.ConfirmNavigationRequest(NavigationContext, System.Action(Of Boolean))"/>)
        ''' of all Views of underlying RegionManagers (e.g. ExpandableRegionListItemUserControl) of the window.
        ''' </summary>
        ''' <returns>
        ''' True if navigation is possible.  False otherwise.
        ''' </returns>
        ''' <remarks>
        ''' Does not call <see cref="IConfirmNavigationRequest.ConfirmNavigationRequest(NavigationContext, System.Action(Of Boolean))"/>
        ''' on directly registered views.
        ''' </remarks>
        Private Function CheckNavigationStatusWindowSubRegions() As Boolean
            ' An empty list counts as True. The first view model that refuses stops the whole
            ' check.
            Dim blnCheckResult As Boolean = True
            For Each objRegion As IRegion In mobjWindowRegions
                If objRegion.ActiveViews.Count > 0 Then
                    ' ToList takes a snapshot, so a confirmation that changes the active views
                    ' does not break the loop.
                    For Each objView As Object In objRegion.ActiveViews.ToList
                        ' Views that are not FrameworkElements are skipped. A DataContext without
                        ' IConfirmNavigationRequest counts as agreeing.
                        Dim objViewControl As FrameworkElement = TryCast(objView, FrameworkElement)
                        If Not objViewControl Is Nothing Then
                            Dim objConfirmNavigation As IConfirmNavigationRequest = TryCast(objViewControl.DataContext, IConfirmNavigationRequest)
                            blnCheckResult = RegionManagerHelper.CallConfirmNavigationRequestOnViewModel(objConfirmNavigation)
                            If Not blnCheckResult Then
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' The inner Exit For leaves only the view loop, so the region loop needs its own
                ' exit.
                If Not blnCheckResult Then
                    Exit For
                End If
            Next
            Return blnCheckResult
        End Function

        ''' <summary>
        ''' Invokes the <see cref="IDisposable"/> implementation of <see cref="SPEPresenterBase(Of ViewType,IViewModelType).Dispose"/> 
        ''' of the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The base class is disposed first. The region list is released only on an explicit
            ' Dispose.
            MyBase.Dispose(disposing)

            If disposing Then
                mobjWindowRegions.Clear()
                mobjWindowRegions = Nothing
            End If
        End Sub

#End Region ' Methods


    End Class ' SPEWindowPresenter
End Namespace
