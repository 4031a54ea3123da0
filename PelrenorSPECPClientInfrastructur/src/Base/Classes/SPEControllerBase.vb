Imports System.ComponentModel.Composition
Imports System.Windows
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Regions
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.ServiceLocation

Namespace Base.Classes

    ''' <summary>
    ''' Base class for controllers which show and remove views in regions.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SPEControllerBase
        Implements IPartImportsSatisfiedNotification

#Region "Fields"

        ' Note: Do not import any services in the constructor. Services will be available when OnImportsSatisfied and
        ' IPartImportsSatisfiedNotification is invoked.
        <Import(GetType(ISPERegionManagerHelper))>
        Private mobjRegionManagerHelper As Lazy(Of ISPERegionManagerHelper)

        ''' <summary>
        ''' All imports are Lazy. Each service is created on first access to its property, and every
        ''' property throws while the field is still Nothing before composition.
        ''' </summary>
        <Import(GetType(IRegionManager))>
        Private mobjRegionManager As Lazy(Of IRegionManager)

        <Import(GetType(IServiceLocator))>
        Private mobjServiceLocator As Lazy(Of IServiceLocator)

        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

        <Import(GetType(ISPELogger))>
        Private mobjLogger As Lazy(Of ISPELogger)


        <Import(GetType(ISPESharedDialogServices))>
        Private mobjDialogServices As Lazy(Of ISPESharedDialogServices)

        <Import(GetType(ISPEWindowPresenterFactory))>
        Private mobjWindowPresenterFactory As Lazy(Of ISPEWindowPresenterFactory)

        <Import(GetType(ISPERegionPresenterFactory))>
        Private mobjRegionPresenterFactory As Lazy(Of ISPERegionPresenterFactory)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Access to the window presenter factory
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property WindowPresenterFactory As ISPEWindowPresenterFactory
            Get
                ' Use only after OnImportsSatisfied has run, not from the constructor.
                Return mobjWindowPresenterFactory.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the region presenter factory
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RegionPresenterFactory As ISPERegionPresenterFactory
            Get
                Return mobjRegionPresenterFactory.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the prism region manager
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RegionManager As IRegionManager
            Get
                Return mobjRegionManager.Value
            End Get
        End Property

        ''' <summary>
        '''     Access to the region manager helper component.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property RegionManagerHelper As ISPERegionManagerHelper
            Get
                Return mobjRegionManagerHelper.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the event aggregator
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property EventAggregator As IEventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the error logger
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Logger As ISPELogger
            Get
                Return mobjLogger.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the service locator
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property ServiceLocator As IServiceLocator
            Get
                Return mobjServiceLocator.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the shared DialogServices
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property SharedDialogServices As ISPESharedDialogServices
            Get
                Return mobjDialogServices.Value
            End Get
        End Property

        ''' <summary>
        ''' Called when all the imports have been satisfied for this part.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnImportsSatisfied()
            ' Overrides must call MyBase.OnImportsSatisfied, or OnSubscribeToEvents is never
            ' called.
            OnSubscribeToEvents()
        End Sub

        ''' <summary>
        ''' Implements the <see cref="IPartImportsSatisfiedNotification.OnImportsSatisfied"/> to this class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub IPartImportsSatisfiedNotification_OnImportsSatisfied() _
            Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
            ' The explicit interface member only forwards, so derived classes hook composition
            ' through the overridable method above.
            OnImportsSatisfied()
        End Sub

#End Region

        ''' <summary>
        '''     Called when all the configured imports of this object are set. Do not call this method directly.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSubscribeToEvents()
            ' Do nothing
            ' Purpose avoid exceptions for subsribers which implement IPartImportsSatisfiedNotification
        End Sub

#Region "MethodsSHow/Remove View/Region"

        ''' <summary>
        ''' Indicates if a navigation in the region manager can be performed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CanPerformNavigation() As Boolean
            ' SPEStateControllerBase checks this before every state change and module switch, so a
            ' False result makes those requests do nothing.
            Return RegionManagerHelper.CanPerformNavigation()
        End Function

        ''' <summary>
        '''     Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <remarks>The ViewContract will be the name of the view type. Also note that this method will synchronously navigate
        ''' to the current if the view exist in the region. As such the NavigateTo method of the view type and the containing view
        ''' model will not be called!</remarks>
        Protected Function ShowViewInRegion(Of ViewType)(pstrRegionName As String) As NavigationResult
            ' An empty ID means no ID query is added to the navigation target.
            Return ShowViewInRegion(Of ViewType)(pstrRegionName, "")
        End Function

        ''' <summary>
        ''' Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <param name="pstrViewID">The id of the view to show. The provided id will be appended to the ViewContract.</param>
        ''' <remarks>The ViewContract will be the name of the view type +  the specified type.
        ''' <para>Also note that this method will synchronously navigate 
        ''' to the current if the view exist in the region. As such the NavigateTo method of the view type and the containing view
        ''' model will not be called!</para></remarks>
        Protected Function ShowViewInRegion(Of ViewType)(pstrRegionName As String, pstrViewID As String) As NavigationResult
            ' Stays Nothing unless the callback runs before RequestNavigate returns.
            Dim objResult As NavigationResult = Nothing

            ' The result is only returned if navigation completes synchronously. If it completes
            ' later, this method returns Nothing and a later error is thrown inside the callback
            ' instead of to this caller.
            ShowViewInRegion(Of ViewType)(pstrRegionName, pstrViewID, Sub(x As NavigationResult)
                                                                          If x IsNot Nothing Then
                                                                              ' If the synchronous navigation failed throw the excpetion
                                                                              If x.Error IsNot Nothing Then
                                                                                  ' Rethrowing here passes a synchronous navigation
                                                                                  ' error out through RequestNavigate to the caller.
                                                                                  Throw x.Error
                                                                              End If
                                                                          End If

                                                                          objResult = x
                                                                      End Sub)

            Return objResult
        End Function

        ''' <summary>
        ''' Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <param name="pobjNavigationCallback">An action to be called when the navigation for the view completes.</param>
        ''' <remarks>The ViewContract will be the name of the view type.</remarks>
        Protected Sub ShowViewInRegion(Of ViewType)(pstrRegionName As String,
                                                    pobjNavigationCallback As Action(Of NavigationResult))
            ' Same as passing an empty ID, so the target is the bare contract name.
            ShowViewInRegion(Of ViewType)(pstrRegionName, "", pobjNavigationCallback)
        End Sub

        ''' <summary>
        ''' Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <param name="pstrViewID">The id of the view to show. The provided id will be appended to the ViewContract</param>
        ''' <param name="pobjNavigationCallback">An action to be called when the navigation for the view completes.</param>
        ''' <remarks>The ViewContract will be the name of the view type +  the specified type.
        ''' <para>Also note that this method will synchronously navigate 
        ''' to the current if the view exist in the region. As such the NavigateTo method of the view type and the containing view
        ''' model will not be called!</para></remarks>
        Protected Sub ShowViewInRegion(Of ViewType)(pstrRegionName As String,
                                                    pstrViewID As String,
                                                    pobjNavigationCallback As Action(Of NavigationResult))
            ' The contract name is the MEF contract for the view type, and views are looked up
            ' under this name.
            Dim strViewContract As String = ComponentModel.Composition.AttributedModelServices.GetContractName(GetType(ViewType))
            'since the name could contain type parameters  a parse could be problematic - so we use a UriQuery to navigate or show the desired view

            Dim objQuery As New UriQuery()
            ' Null and empty IDs are treated alike, and neither adds a query.
            If Not String.IsNullOrEmpty(pstrViewID) Then
                objQuery.Add("ID", pstrViewID)
            End If
            ' For example, contract "Ns.MyView" with ID "42" gives "Ns.MyView?ID=42", and without
            ' an ID it gives "Ns.MyView".
            Dim strUri As String = strViewContract + objQuery.ToString()
            ' A relative Uri is used because the target is only a contract name plus query, with
            ' no scheme or host.
            Dim objRegionUri As New Uri(strUri, UriKind.Relative)

            ' Errors are not thrown here. They reach the caller only through the NavigationResult
            ' passed to the callback.
            RegionManager.RequestNavigate(pstrRegionName, objRegionUri, pobjNavigationCallback)
        End Sub

        ''' <summary>
        '''     Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <remarks></remarks>
        Protected Sub RemoveViewFromRegion(Of ViewType)(pstrRegionName As String)
            ' An empty ID means the lookup uses the bare contract name.
            RemoveViewFromRegion(Of ViewType)(pstrRegionName, "")
        End Sub

        ''' <summary>
        '''     Show the specified view in the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">The type of the view object.</typeparam>
        ''' <param name="pstrRegionName">The name of the region.</param>
        ''' <param name="pstrViewID">The id of the view to show. The provided id will be appended to the ViewContract</param>
        ''' <remarks></remarks>
        Protected Sub RemoveViewFromRegion(Of ViewType)(pstrRegionName As String, pstrViewID As String)
            ' A region name that is not registered is ignored without error.
            If RegionManager.Regions.ContainsRegionWithName(pstrRegionName) Then
                Dim objRegion As IRegion = RegionManager.Regions(pstrRegionName)
                ' The ID is appended directly, with no separator. For example, "Ns.MyView" plus
                ' "2" gives "Ns.MyView2", which is the name PopulateRegionWithMultipleViews gives
                ' its second view.
                Dim strViewContract As String = ComponentModel.Composition.AttributedModelServices.GetContractName(GetType(ViewType)) + pstrViewID
                ' A registered view that is not a FrameworkElement makes this cast throw
                ' InvalidCastException. A missing view stays Nothing.
                Dim objView As Object = DirectCast(objRegion.GetView(strViewContract), FrameworkElement)
                ' Removal goes through the helper only when the view is still in the region, so a
                ' repeated call for the same view does nothing.
                If objView IsNot Nothing AndAlso objRegion.Views.Contains(objView) Then
                    RegionManagerHelper.RemoveViewFromRegion(objRegion, objView)
                End If
            End If
        End Sub

        ''' <summary>
        '''     Shows the specified (registered) view in the specified region using the Dispatcher.
        ''' </summary>
        ''' <param name="pstrRegionName">Name of the PSTR region.</param>
        ''' <remarks></remarks>
        Protected Sub RemoveAllViewsFromRegion(pstrRegionName As String)
            ' The region is passed by name, and the helper decides what happens when the region
            ' does not exist.
            RegionManagerHelper.RemoveAllViewsFromRegion(pstrRegionName)
        End Sub

        ''' <summary>
        '''     Resolves all the views of the specified type and interface and add them to the specified region.
        ''' </summary>
        ''' <typeparam name="ViewType">Object type of the view instance.</typeparam>
        ''' <typeparam name="ExportedInterfaceType">The interface object type of the view. </typeparam>
        ''' <param name="pstrRegionName"></param>
        ''' <remarks></remarks>
        Protected Sub PopulateRegionWithMultipleViews(Of ViewType, ExportedInterfaceType)(pstrRegionName As String)
            ' All exports of ExportedInterfaceType are resolved. An empty or Nothing result leaves
            ' the region unchanged.
            Dim enuInstances As IEnumerable(Of Object) = ServiceLocator.GetAllInstances(GetType(ExportedInterfaceType))
            If (enuInstances IsNot Nothing) AndAlso (enuInstances.Count > 0) Then
                ' The counter makes each view name unique in the region: the contract name
                ' followed by 1, 2, 3 and so on.
                Dim intCount As Integer = 0

                For Each objInstance In enuInstances
                    Dim objView As Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces.ISPEItemsControlViewModel =
                            TryCast(objInstance, Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces.ISPEItemsControlViewModel)
                    If (objView Is Nothing) Then
                        ' Throwing here stops the loop, but views already added for earlier
                        ' instances stay in the region.
                        Throw New NotSupportedException("Only sub classes of SPEItemsControlViewModelBase can be imported")
                    End If

                    ' One view of ViewType is resolved for each view model and bound to it through
                    ' DataContext.
                    Dim objFrameworkElement As FrameworkElement = DirectCast(ServiceLocator.GetInstance(GetType(ViewType)), FrameworkElement)
                    If (objFrameworkElement IsNot Nothing) Then
                        objFrameworkElement.DataContext = objView

                        If (RegionManager IsNot Nothing) AndAlso (RegionManager.Regions(pstrRegionName) IsNot Nothing) Then
                            ' The counter grows only for views actually added, so the names stay
                            ' consecutive.
                            intCount += 1
                            RegionManager.Regions(pstrRegionName).Add(objFrameworkElement,
                                                                      ComponentModel.Composition.AttributedModelServices _
                                                                                    .GetContractName(GetType(ViewType)) _
                                                                      & intCount)
                        End If
                    End If
                Next
            End If
        End Sub

#End Region
    End Class
End Namespace
