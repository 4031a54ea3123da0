Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Microsoft.Practices.Prism.Events
Imports System.Diagnostics.CodeAnalysis

Namespace Base.Classes

    ''' <summary>
    ''' Class SPEServiceBase.
    ''' </summary>
    Public MustInherit Class SPEServiceBase
        Implements ISPEService
        Implements IPartImportsSatisfiedNotification

#Region " Member Variables "

        ''' <summary>
        ''' Event Aggregator instance.
        ''' </summary>
        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As IEventAggregator

        ''' <summary>
        ''' Logger instance.
        ''' </summary>
        <Import(GetType(ISPELogger))>
        Private mobjLogger As ISPELogger

        ''' <summary>
        ''' Only this dependency is Lazy. The dialog services are created when SharedDialogServices
        ''' is first read, while the event aggregator and logger are set directly during
        ''' composition.
        ''' </summary>
        <Import(GetType(ISPESharedDialogServices))>
        Private mobjDialogServices As Lazy(Of ISPESharedDialogServices)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets Event Aggregator instance.
        ''' </summary>
        ''' <value>The event aggregator.</value>
        Public ReadOnly Property EventAggregator As IEventAggregator Implements ISPEService.EventAggregator
            Get
                ' Nothing until MEF has satisfied the imports. Do not use it from a constructor.
                Return Me.mobjEventAggregator
            End Get
        End Property

        ''' <summary>
        ''' Gets Logger instance.
        ''' </summary>
        ''' <value>The logger.</value>
        Public ReadOnly Property Logger As ISPELogger Implements ISPEService.Logger
            Get
                Return Me.mobjLogger
            End Get
        End Property

        ''' <summary>
        ''' Gets the shared dialog service.
        ''' </summary>
        ''' <value>The shared dialog service.</value>
        Public ReadOnly Property SharedDialogServices As ISPESharedDialogServices Implements ISPEService.SharedDialogServices
            Get
                Return Me.mobjDialogServices.Value
            End Get
        End Property
#End Region

#Region " Methods "

        ''' <summary>
        ''' Perform initialization after property imports are satisfied.
        ''' </summary>
        Public Overridable Sub OnImportsSatisfied() Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
            ' Runs after all imports are set, so subscriptions can use EventAggregator. An
            ' override of OnImportsSatisfied must call the base, or OnSubscribeToEvents never
            ' runs.
            Me.OnSubscribeToEvents()
        End Sub

        ''' <summary>
        ''' Subscribe to events
        ''' </summary>
        Public Overridable Sub OnSubscribeToEvents() Implements ISPEService.OnSubscribeToEvents

        End Sub

#End Region

    End Class

End Namespace
