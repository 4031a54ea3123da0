' Routes application and Prism framework log calls to the Enterprise Library static Logger,
' writing one LogEntry per call. The constructor must run first: it builds a LogWriter from the
' configured source and installs it as the process-wide writer. Each severity method has a
' one-argument form that falls back to the "General" category and a two-argument form that writes
' the entry. Priorities run from 1 for errors down to 4 for verbose messages.
Imports System
Imports System.Diagnostics
Imports Microsoft.Practices.EnterpriseLibrary.Logging
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces


Namespace Diagnostics.Classes
	''' <summary>
	''' Contains basic logging functionality
	''' </summary>
	Public Class SPELogger
		Implements ISPELogger, Microsoft.Practices.Prism.Logging.ILoggerFacade
		'===================================================================================================
		'=== Constants
		'===================================================================================================
		Private Const GENERAL_TRACE = "General"

		'===================================================================================================
		'=== Constructors
		'===================================================================================================
        Public Sub New()
            ' ConfigurationSourceFactory.Create reads the application's configured source, so the
            ' log listeners and category routing come from configuration, not from this class.
            Dim spfConfigSource As IConfigurationSource = ConfigurationSourceFactory.Create()
            Dim writerFactory As New LogWriterFactory(spfConfigSource)


            ' Every Logger.Write call in the process shares this writer, and passing False lets a
            ' later instance replace an already set writer instead of throwing.
            Logger.SetLogWriter(writerFactory.Create(), False)
        End Sub


		'===================================================================================================
		'=== Public Sub routines
		'===================================================================================================
        Public Sub Exception(ByVal pobjException As Exception) Implements Interfaces.ISPELogger.Exception
            Exception(pobjException, GENERAL_TRACE)
        End Sub

		Public Sub Exception(ByVal pobjException As Exception, ByVal pstrTraceCategory As String) _
						Implements Interfaces.ISPELogger.Exception
            ' Only the exception's Message is logged; its type, stack trace and inner exceptions
            ' are not part of the entry. Event id 0 and no title or extended properties are
            ' passed, as in every entry written here.
            Logger.Write(New LogEntry(pobjException.Message, pstrTraceCategory, 1, _
                                      0, TraceEventType.Error, Nothing, Nothing))
        End Sub

		Public Sub Warning(ByVal pstrMessage As String) Implements Interfaces.ISPELogger.Warning
			Warning(pstrMessage, GENERAL_TRACE)
		End Sub

		Public Sub Warning(ByVal pstrMessage As String, ByVal pstrTraceCategory As String) _
						Implements Interfaces.ISPELogger.Warning
            Logger.Write(New LogEntry(pstrMessage, pstrTraceCategory, 2, _
                                                        0, TraceEventType.Warning, Nothing, Nothing))
        End Sub

		Public Sub Info(ByVal pstrMessage As String) Implements Interfaces.ISPELogger.Info
			Info(pstrMessage, GENERAL_TRACE)
		End Sub

		Public Sub Info(ByVal pstrMessage As String, ByVal pstrTraceCategory As String) _
						Implements Interfaces.ISPELogger.Info
            Logger.Write(New LogEntry(pstrMessage, pstrTraceCategory, 3, _
                                      0, TraceEventType.Information, Nothing, Nothing))
		End Sub

		Public Sub Verbose(ByVal pstrMessage As String) Implements Interfaces.ISPELogger.Verbose
			Verbose(pstrMessage, GENERAL_TRACE)
		End Sub

        Public Sub Verbose(ByVal pstrMessage As String, ByVal pstrTraceCategory As String) _
                        Implements Interfaces.ISPELogger.Verbose
            Logger.Write(New LogEntry( pstrMessage, pstrTraceCategory, 4, _
                              0, TraceEventType.Verbose, Nothing, Nothing))
        End Sub

        ''' <summary>
        ''' Prism's category and priority arguments are ignored, so every framework message is
        ''' written as Information with priority 3 in the "General" category, the same as
        ''' Info(message).
        ''' </summary>
        Private Sub Log(message As String, category As Microsoft.Practices.Prism.Logging.Category, priority As Microsoft.Practices.Prism.Logging.Priority) Implements Microsoft.Practices.Prism.Logging.ILoggerFacade.Log
            Logger.Write(New LogEntry(message, GENERAL_TRACE, 3, _
                                0, TraceEventType.Information, Nothing, Nothing))
        End Sub
    End Class
End Namespace
