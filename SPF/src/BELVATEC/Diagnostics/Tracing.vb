' Routes trace and error messages to one of two outputs. When a "loggingConfiguration" section
' exists, messages go to an Enterprise Library log writer. Otherwise, when a "tracesettings"
' section exists, they become delimited lines appended to text files picked from the configured
' trace listeners; with neither section every public call does nothing. Each public entry point
' first checks a per-category level (CheckContinue), then captures the calling class and method
' from the stack (CalledFromMethod), then hands off to WriteLoggingTrace or one of the private
' Write overloads. The tracesettings check stores the shared delimiter that the Write overloads
' read, so that check must run before any file write. A lazily built map from listener names to
' file paths is shared across threads under one lock and updated whenever WriteTrace settles on a
' different file.
Imports System.IO
Imports System.Text
Imports Microsoft.Practices.EnterpriseLibrary.Logging
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports System.Reflection
Imports System.Threading

Namespace SPF.Diagnostics
''' <summary>
''' Facility to create a log file for use in tracing and debugging
''' </summary>
''' <remarks></remarks>
Public Class Tracing

    ''' <summary>
    ''' Walks the current call stack once, at construction, to find the nearest frame whose
    ''' reflected type is not excluded, and keeps that type's full name and the frame's method name
    ''' for callers to read.
    ''' </summary>
    Private Class CalledFromMethod

        ''' <summary>
        ''' Matching is by substring of the full type name. Nested types of Tracing, and any type
        ''' whose name contains an entry, such as another class in SPF.Diagnostics whose name
        ''' starts with "Tracing", are skipped too.
        ''' </summary>
        Private mcolExlcudedNameSpaces As HashSet(Of String) = New HashSet(Of String)() From {"SPF.Diagnostics.Tracing", "System.Timers", "BELVATEC.Server.Services.ConfigService.ServiceDefaults.BELVATECLoggerService"}
        ''' <summary>
        ''' Both names stay empty when every frame on the stack is excluded, so callers then log
        ''' empty class and method names.
        ''' </summary>
        Private mstrClassName As String = ""
        Private mstrMethodName As String = ""

        ''' <summary>
        ''' Frames run from innermost outward, so the first frame is this constructor itself. Its
        ''' type name "SPF.Diagnostics.Tracing+CalledFromMethod" contains an excluded entry, as do
        ''' the Tracing methods above it, so the loop passes over them and stops at the first frame
        ''' outside Tracing, which is the code that called into it.
        ''' </summary>
        Public Sub New()
            Dim lobjStackTrace As StackTrace
            Dim lobjFrame As StackFrame
            Dim lobjMethod As Reflection.MethodBase

            lobjStackTrace = New StackTrace()

            For Each lobjFrame In lobjStackTrace.GetFrames

                lobjMethod = lobjFrame.GetMethod()

                If Me.IsValidNameSpaceForLogging(lobjMethod.ReflectedType.FullName) Then
                    mstrClassName = lobjMethod.ReflectedType.FullName
                    mstrMethodName = lobjMethod.Name

                    ' Leaving at the first match keeps the innermost qualifying frame; without the
                    ' exit, each later qualifying frame nearer the stack's root would overwrite
                    ' the names.
                    Exit For

                End If

            Next


        End Sub

        Public ReadOnly Property ClassName() As String
            Get
                Return mstrClassName
            End Get
        End Property

        Public ReadOnly Property MethodName() As String
            Get
                Return mstrMethodName
            End Get
        End Property

        ''' <summary>
        ''' Returns False as soon as the name contains any excluded entry as a case-sensitive
        ''' substring, so "System.Timers.Timer" is rejected while "MyApp.Orders" is accepted; an
        ''' empty exclusion set would accept every name.
        ''' </summary>
        Private Function IsValidNameSpaceForLogging(ByVal pstrnamespace As String) As Boolean
            Dim lblnRetVal As Boolean = True

            For Each lstrnamespace As String In Me.mcolExlcudedNameSpaces

                If pstrnamespace.Contains(lstrnamespace) Then lblnRetVal = False : Exit For

            Next

            Return lblnRetVal

        End Function

    End Class

    ''' <summary>
    ''' Set the Enterprise Lib logging to have a TracingEnabled flag of TRUE
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mblnLoggerSet As Boolean = False

    ''' <summary>
    ''' Guards both the one-time build of mobjListenerFilePath and each file append together with
    ''' its map update, so concurrent callers neither build the map twice nor interleave writes to
    ''' the same file.
    ''' </summary>
    Private Shared mobjSyncLock As New Object

    ''' <summary>
    ''' Reloaded from configuration on every tracesettings level check rather than cached once.
    ''' </summary>
    Private Shared mobjTraceSettings As System.Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Assigned only when the category's switch key is found, which is also the only case in which
    ''' a file write follows, so a write always sees a loaded value; it separates every column of a
    ''' file line.
    ''' </summary>
    Private Shared mstrDelimiter As String
    ''' <summary>
    ''' Maps trace listener names to the file each listener's lines are appended to; stays Nothing
    ''' until the first file write builds it, and entries are replaced once WriteTrace reports a
    ''' different path.
    ''' </summary>
    Private Shared mobjListenerFilePath As Dictionary(Of String, String)

    ''' <summary>
    ''' Writes out an error from a given exception
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pobjException"></param>
    ''' <remarks></remarks>
    Public Shared Sub [Error](ByVal pobjType As TracingTypes, ByVal pobjException As Exception)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        ' The "loggingConfiguration" section takes precedence: when present, tracesettings is
        ' never consulted even if it also exists.
        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Error) Then Exit Sub

            ' Created only after the level check passes, so a suppressed message skips the stack
            ' walk.
            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' The exception object itself is passed as the message with priority 1, and the
            ' caller's class and method travel as extended properties rather than inside the
            ' message text.
            WriteLoggingTrace(pobjException, pobjType.ToString, 1, 0, TraceEventType.[Error], Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' Not binds looser than >=, so this exits when the configured number is below 1, that
            ' is 0 or a missing key; 1 admits errors, 2 adds warnings, 3 information and 4
            ' verbose.
            If Not Tracing.CheckContinue(pobjType) >= 1 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' The empty description means no separate description line; only the exception chain
            ' is written.
            Write(pobjType, lobjCalled.ClassName, lobjCalled.MethodName, "", pobjException)
        End If

    End Sub

    ''' <summary>
    ''' Writes out an error from a given exception
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pobjException"></param>
    ''' <remarks></remarks>
    Public Shared Sub [Error](ByVal pobjType As TracingTypes, ByVal pstrDescription As String, ByVal pobjException As Exception)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Error) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' Here the description is passed as the entry's title, while the exception remains the
            ' message.
            WriteLoggingTrace(pobjException, pobjType.ToString, 1, 0, TraceEventType.[Error], pstrDescription, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType) >= 1 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' Unlike the one-argument form, a non-empty description becomes its own EXCEPTION line
            ' ahead of the exception chain.
            Write(pobjType, lobjCalled.ClassName, lobjCalled.MethodName, pstrDescription, pobjException)
        End If

    End Sub

    ''' <summary>
    ''' Writes out a warning
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Warning(ByVal pobjType As TracingTypes, ByVal pstrMessage As String)

        ' Passing "" rather than Nothing means the file line still ends with a delimiter and an
        ' empty time-span column.
        Warning(pobjType, pstrMessage, "")

    End Sub

    ''' <summary>
    ''' Writes out a warning
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Warning(ByVal pobjType As TracingTypes, ByVal pstrMessage As String, ByVal pstrTimeSpan As String)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Warning) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' Only the message is passed here, at priority 2; the time span does not reach the log
            ' writer in this branch.
            WriteLoggingTrace(pstrMessage, pobjType.ToString, 2, 0, TraceEventType.Warning, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' Warnings need a configured level of 2 or more.
            If Not Tracing.CheckContinue(pobjType) >= 2 Then Exit Sub
            lobjCalled = New CalledFromMethod
            Write(pobjType, "WARNING", lobjCalled.ClassName, lobjCalled.MethodName, pstrMessage, pstrTimeSpan)
        End If

    End Sub

    ''' <summary>
    ''' Writes out info 
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Info(ByVal pobjType As TracingTypes, ByVal pstrMessage As String)

        ' As with Warning, the "" time span yields a trailing empty column in file output.
        Info(pobjType, pstrMessage, "")

    End Sub

    ''' <summary>
    ''' Writes out info 
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Info(ByVal pobjType As TracingTypes, ByVal pstrMessage As String, ByVal pstrTimeSpan As String)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Information) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' The time span is joined with " - ", so an empty one leaves the message ending in " -
            ' ", for example "Loaded - ".
            WriteLoggingTrace(pstrMessage & " - " & pstrTimeSpan, pobjType.ToString, 3, 0, TraceEventType.Information, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' Information needs a configured level of 3 or more.
            If Not Tracing.CheckContinue(pobjType) >= 3 Then Exit Sub
            lobjCalled = New CalledFromMethod
            Write(pobjType, "INFO", lobjCalled.ClassName, lobjCalled.MethodName, pstrMessage, pstrTimeSpan)
        End If

    End Sub

    ''' <summary>
    ''' Writes out API info 
    ''' </summary>
    ''' <param name="pobjTracingType"></param>
    ''' <param name="pobjTraceArgs"></param>
    ''' <remarks></remarks>
    Public Shared Sub Info(ByVal pobjTracingType As TracingTypes, ByVal pobjTraceArgs As APITraceArgs)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjTracingType, SourceLevels.Information) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            ' API records carry an empty message; session, start or end, user, host, API name,
            ' request ID and duration travel only as extended properties, and no MethodName is
            ' recorded.
            lobjExtProperties.Add("SessionID", pobjTraceArgs.SessionID)

            ' The Boolean Start flag is stored as the text "Start" or "End".
            If pobjTraceArgs.Start Then
                lobjExtProperties.Add("Start/End", "Start")
            Else
                lobjExtProperties.Add("Start/End", "End")
            End If

            lobjExtProperties.Add("UserName", pobjTraceArgs.UserName)
            lobjExtProperties.Add("HostName", pobjTraceArgs.HostName)
            lobjExtProperties.Add("APIName", pobjTraceArgs.APIName)
            lobjExtProperties.Add("RequestID", pobjTraceArgs.RequestID)
            lobjExtProperties.Add("Duration", pobjTraceArgs.Duration)

            WriteLoggingTrace(String.Empty, pobjTracingType.ToString, 3, 0, TraceEventType.Information, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjTracingType) >= 3 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' The file form writes the same fields plus the time span in a fixed column order; see
            ' the APITraceArgs Write overload.
            Write(pobjTracingType, lobjCalled.ClassName, pobjTraceArgs)
        End If

    End Sub

    ''' <summary>
    ''' Writes out verbose info
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Verbose(ByVal pobjType As TracingTypes, ByVal pstrMessage As String)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Verbose) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' Verbose entries use priority 4.
            WriteLoggingTrace(pstrMessage, pobjType.ToString, 4, 0, TraceEventType.Verbose, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' Verbose output needs a configured level of 4.
            If Not Tracing.CheckContinue(pobjType) >= 4 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' This form adds no time-span column, so the line ends at the message.
            Write(pobjType, "VERBOSE", lobjCalled.ClassName, lobjCalled.MethodName, pstrMessage)
        End If

    End Sub

    ''' <summary>
    ''' Writes out verbose info
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pstrMessage"></param>
    ''' <remarks></remarks>
    Public Shared Sub Verbose(ByVal pobjType As TracingTypes, ByVal pstrMessage As String, ByVal pstrTimeSpan As String)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Verbose) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            WriteLoggingTrace(pstrMessage & " - " & pstrTimeSpan, pobjType.ToString, 4, 0, TraceEventType.Verbose, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType) >= 4 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' The time span is appended as the final column after the message.
            Write(pobjType, "VERBOSE", lobjCalled.ClassName, lobjCalled.MethodName, pstrMessage, pstrTimeSpan)
        End If

    End Sub

    ''' <summary>
    ''' Writes out SQL info
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pobjCommand"></param>
    ''' <remarks></remarks>
    Public Shared Sub SQLInfo(ByVal pobjType As TracingTypes, ByVal pobjCommand As System.Data.IDbCommand)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)
        Dim lstrSQLCommand As String

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            ' SQL text is gated at the Information level of the SQL category's source.
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Information) Then Exit Sub

            lobjCalled = New CalledFromMethod

            ' WriteSQL renders the command as text; removing CR-LF pairs keeps the whole statement
            ' on one log line.
            lstrSQLCommand = "SQL: " &
                SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand).Replace(vbCrLf, "")

            SPF.Utilities.SQLUtilities.WriteParams(pobjCommand)

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' Logged with the Information event type but priority 4, the same priority verbose
            ' entries use.
            WriteLoggingTrace(lstrSQLCommand, pobjType.ToString, 4, 0, TraceEventType.Information, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' In file output the SQL text is admitted at level 3 and written under the INFO
            ' category.
            If Not Tracing.CheckContinue(pobjType) >= 3 Then Exit Sub
            lobjCalled = New CalledFromMethod
            lstrSQLCommand = "SQL: " & SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand).Replace(vbCrLf, "")
            Write(pobjType, "INFO", lobjCalled.ClassName, lobjCalled.MethodName, lstrSQLCommand)
        End If

    End Sub

    ''' <summary>
    ''' Writes out verbose SQL info, with the variables only
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pobjCommand"></param>
    ''' <remarks></remarks>
    Public Shared Sub SQLVerbose(ByVal pobjType As TracingTypes, ByVal pobjCommand As System.Data.IDbCommand)

        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Verbose) Then Exit Sub

            lobjCalled = New CalledFromMethod

            lobjExtProperties = New Dictionary(Of String, Object)

            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' This branch logs the parameter list produced by WriteParamsAsString, with line
            ' breaks removed.
            WriteLoggingTrace("SQL: " &
                       SPF.Utilities.SQLUtilities.WriteParamsAsString(pobjCommand).Replace(vbCrLf, ""), pobjType.ToString, 4, 0, TraceEventType.Verbose, Nothing, lobjExtProperties)

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType) >= 4 Then Exit Sub
            lobjCalled = New CalledFromMethod
            ' This branch writes the full command text from WriteSQL, at level 4 under the VERBOSE
            ' category.
            Write(pobjType, "VERBOSE", lobjCalled.ClassName, lobjCalled.MethodName, SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand).Replace(vbCrLf, ""))
        End If

    End Sub

    ''' <summary>
    ''' Writes out SQL error, with variables charged with the right values
    ''' </summary>
    ''' <param name="pobjType"></param>
    ''' <param name="pobjException"></param>
    ''' <param name="pobjCommand"></param>
    ''' <remarks></remarks>
    Public Shared Sub SQLError(ByVal pobjType As TracingTypes, ByVal pstrDescription As String, ByVal pobjException As Exception, ByVal pobjCommand As System.Data.IDbCommand)
        ' Nothing means log the command once; a list means one entry per listed array-bind row.
        Dim lintRowNumToDump As IEnumerable(Of Integer)
        Dim lobjCalled As CalledFromMethod
        Dim lobjExtProperties As Dictionary(Of String, Object)
        Dim lstrSQLCommand As String

        If System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") IsNot Nothing Then
            If Not Tracing.CheckContinue(pobjType, SourceLevels.Error) Then Exit Sub
            lobjCalled = New CalledFromMethod
            lobjExtProperties = New Dictionary(Of String, Object)
            lobjExtProperties.Add("ClassName", lobjCalled.ClassName)
            lobjExtProperties.Add("MethodName", lobjCalled.MethodName)

            ' Row indices exist only for the Oracle exception type handled in ExtractErrorRows.
            lintRowNumToDump = ExtractErrorRows(pobjException, pobjCommand)

            If lintRowNumToDump Is Nothing Then
                lstrSQLCommand = "SQL: " &
                        SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand).Replace(vbCrLf, "")

                ' When the exception wraps another, only the inner exception's text is logged,
                ' followed by "-" and the SQL text.
                If pobjException.InnerException Is Nothing Then
                    WriteLoggingTrace(pobjException.ToString & "-" & lstrSQLCommand, pobjType.ToString, 1, 0, TraceEventType.[Error], Nothing, lobjExtProperties)
                Else
                    WriteLoggingTrace(pobjException.InnerException.ToString & "-" & lstrSQLCommand, pobjType.ToString, 1, 0, TraceEventType.[Error], Nothing, lobjExtProperties)
                End If
            Else
                ' Each listed row yields a separate entry with the same exception text but SQL
                ' rendered for that row; an empty list produces no entry at all, and a row listed
                ' twice is logged twice.
                For Each lintCurrentRow In lintRowNumToDump
                    lstrSQLCommand = "SQL: " &
                        SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand, lintCurrentRow).Replace(vbCrLf, "")

                    If pobjException.InnerException Is Nothing Then
                        WriteLoggingTrace(pobjException.ToString & "-" & lstrSQLCommand, pobjType.ToString, 1, 0, TraceEventType.[Error], Nothing, lobjExtProperties)
                    Else
                        WriteLoggingTrace(pobjException.InnerException.ToString & "-" & lstrSQLCommand, pobjType.ToString, 1, 0, TraceEventType.[Error], Nothing, lobjExtProperties)
                    End If
                Next
            End If

        ElseIf System.Configuration.ConfigurationManager.GetSection("tracesettings") IsNot Nothing Then
            ' SQL errors are admitted at level 1, like other errors.
            If Not Tracing.CheckContinue(pobjType) >= 1 Then Exit Sub
            lobjCalled = New CalledFromMethod

            lintRowNumToDump = ExtractErrorRows(pobjException, pobjCommand)
            If lintRowNumToDump Is Nothing Then
                lstrSQLCommand = "SQL: " & SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand).Replace(vbCrLf, "")
                ' Description, each exception's message and stack trace, and the SQL text are
                ' written as separate EXCEPTION lines.
                Write(pobjType, lobjCalled.ClassName, lobjCalled.MethodName, pstrDescription, pobjException, lstrSQLCommand)
            Else
                ' For each row the whole sequence, description and exception chain included, is
                ' repeated with that row's SQL.
                For Each lintCurrentRow In lintRowNumToDump
                    lstrSQLCommand = "SQL: " & SPF.Utilities.SQLUtilities.WriteSQL(pobjCommand, lintCurrentRow).Replace(vbCrLf, "")
                    Write(pobjType, lobjCalled.ClassName, lobjCalled.MethodName, pstrDescription, pobjException, lstrSQLCommand)
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Delegates with an empty description, so no separate description line is written.
    ''' </summary>
    Public Shared Sub SQLError(ByVal pobjType As TracingTypes, ByVal pobjException As Exception, ByVal pobjCommand As System.Data.IDbCommand)
        Tracing.SQLError(pobjType, "", pobjException, pobjCommand)
    End Sub

    ''' <summary>
    ''' Maps a category to its key in the "tracesettings" section; DocMgmt has no case here, so it
    ''' and any unknown value fall back to the General switch key.
    ''' </summary>
    Private Shared Function GetSwitch_Name(ByVal pobjType As TracingTypes) As String

        Select Case pobjType

            Case TracingTypes.General
                Return "GeneralTraceSource_Switch"
            Case TracingTypes.Performance
                Return "PerformanceTraceSource_Switch"
            Case TracingTypes.WebRequest
                Return "WebRequestTraceSource_Switch"
            Case TracingTypes.Schema
                Return "SchemaTraceSource_Switch"
            Case TracingTypes.DatabaseAccess
                Return "DatabaseAccessTraceSource_Switch"
            Case TracingTypes.SQL
                Return "SQLTraceSource_Switch"
            Case TracingTypes.Core
                Return "CoreTraceSource_Switch"
            Case TracingTypes.Email
                Return "EmailTraceSource_Switch"
            Case TracingTypes.Login
                Return "LoginTraceSource_Switch"
            Case TracingTypes.RemoteServices
                Return "RemoteServicesTraceSource_Switch"
            Case TracingTypes.Loader
                Return "LoaderTraceSource_Switch"
            Case TracingTypes.TEF
                Return "TEFTraceSource_Switch"
            Case TracingTypes.Scheduler
                Return "SchedulerTraceSource_Switch"
            Case TracingTypes.Custom
                Return "CustomTraceSource_Switch"
            Case TracingTypes.APITrace
                Return "APITraceTraceSource_Switch"
            Case TracingTypes.Metering
                Return "MeteringTraceSource_Switch"
            Case Else
                Return "GeneralTraceSource_Switch"

        End Select

    End Function

    ''' <summary>
    ''' Maps a category to the name of an Enterprise Library trace source; unlike GetSwitch_Name it
    ''' has a DocMgmt case, and unknown values map to "General".
    ''' </summary>
    Private Shared Function New_GetSwitch_Name(ByVal pobjType As TracingTypes) As String

        Select Case pobjType
            Case TracingTypes.General
                Return "General"
            Case TracingTypes.Performance
                Return "Performance"
            Case TracingTypes.WebRequest
                Return "WebRequest"
            Case TracingTypes.Schema
                Return "Schema"
            Case TracingTypes.DatabaseAccess
                Return "DatabaseAccess"
            Case TracingTypes.SQL
                Return "SQL"
            Case TracingTypes.Core
                Return "Core"
            Case TracingTypes.Email
                Return "Email"
            Case TracingTypes.Login
                Return "Login"
            Case TracingTypes.RemoteServices
                Return "RemoteServices"
            Case TracingTypes.Loader
                Return "Loader"
            Case TracingTypes.TEF
                Return "TEF"
            Case TracingTypes.Scheduler
                Return "Scheduler"
            Case TracingTypes.Custom
                Return "Custom"
            Case TracingTypes.DocMgmt
                Return "DocMgmt"
            Case TracingTypes.APITrace
                Return "APITrace"
            Case TracingTypes.Metering
                Return "Metering"
            Case Else
                Return "General"

        End Select

    End Function

    ''' <summary>
    ''' Installs the log writer on first use, then admits a message only when tracing is enabled, a
    ''' trace source named for the category exists, and that source's level covers the requested
    ''' one.
    ''' </summary>
    Private Shared Function CheckContinue(ByVal pobjType As TracingTypes,
                                          ByVal pobjLevel As SourceLevels) As Boolean
        Dim lblnRetVal As Boolean = False
        SetEntLibLogWriter()



        ' A category without a matching source is silenced rather than routed to another source.
        If (Not Logger.Writer.IsTracingEnabled) OrElse (Logger.Writer.IsTracingEnabled AndAlso Not Logger.Writer.TraceSources.ContainsKey(Tracing.New_GetSwitch_Name(pobjType))) Then Return lblnRetVal


        ' This setting contains the string name of the message type.
        If Logger.Writer.TraceSources(Tracing.New_GetSwitch_Name(pobjType)).Level < pobjLevel AndAlso Logger.Writer.TraceSources(Tracing.New_GetSwitch_Name(pobjType)).Level <> SourceLevels.All Then Return lblnRetVal

        ' SourceLevels grow with verbosity (Error 3, Warning 7, Information 15, Verbose 31), so a
        ' source at Warning rejects Information because 7 < 15. All is -1 and would fail every
        ' comparison, hence its explicit exemption above.
        lblnRetVal = True

        Return lblnRetVal

    End Function

    ''' <summary>
    ''' Returns the numeric level stored under the category's switch key, or 0 when the key is
    ''' absent, which every caller treats as off; a non-numeric value makes CInt throw.
    ''' </summary>
    Private Shared Function CheckContinue(ByVal pobjType As TracingTypes) As Integer
        Dim lintRetVal As Integer = 0

        ' Callers reach this overload only after confirming the section exists, so the collection
        ' is not Nothing here.
        mobjTraceSettings = System.Configuration.ConfigurationManager.GetSection("tracesettings")

        If Not mobjTraceSettings.Get(Tracing.GetSwitch_Name(pobjType)) Is Nothing Then
            ' The delimiter is loaded as a side effect of a successful check, which the Write
            ' overloads rely on.
            mstrDelimiter = mobjTraceSettings.Get("LogFileDelimiter")
            lintRetVal = CInt(mobjTraceSettings.Get(Tracing.GetSwitch_Name(pobjType)))
        End If

        Return lintRetVal

    End Function

    ''' <summary>
    ''' Checks wether a specific context that we're currently managing has been provided for the dump of the query
    ''' </summary>
    ''' <param name="pobjException">Exception that has been thrown</param>
    ''' <param name="pobjCommand">Command encountering the error</param>
    ''' <returns>Nothing if nothing is specified or a list of rows to dump the sql for (using the usual array index)</returns>
    ''' <remarks></remarks>
    Private Shared Function ExtractErrorRows(ByVal pobjException As Exception, pobjCommand As System.Data.IDbCommand) As IEnumerable(Of Integer)
        ' Returns Nothing for every exception type except the Oracle client exception, and a list,
        ' possibly empty, for that one.
        Dim lcolRetVal As New List(Of Integer)()

        ' Matching the full type name and reading Errors and ArrayBindIndex through reflection
        ' keeps this code free of a compile-time reference to the Oracle client assembly.
        Select Case pobjException.GetType().FullName
            Case "Oracle.DataAccess.Client.OracleException"
                Dim lobjExceptionType As Type = pobjException.GetType()
                Dim lobjErrorsProperty As PropertyInfo = lobjExceptionType.GetProperty("Errors")
                Dim lobjErrors As Object = lobjErrorsProperty.GetValue(pobjException, Nothing)
                Dim lobjError As Object
                Dim lobjErrorType As Type
                Dim lobjBindIndex As PropertyInfo
                Dim lobjBind As Object


                ' A Nothing Errors collection yields an empty list, not Nothing.
                If lobjErrors IsNot Nothing Then
                    For Each lobjError In CType(lobjErrors, ICollection)
                        lobjErrorType = lobjError.GetType()
                        lobjBindIndex = lobjErrorType.GetProperty("ArrayBindIndex")
                        lobjBind = lobjBindIndex.GetValue(lobjError, Nothing)
                        ' Each error contributes its array-bind index, so errors on rows 2 and 5
                        ' of a bound batch give {2, 5}; duplicates are kept.
                        lcolRetVal.Add(CInt(lobjBind))
                    Next
                End If
            Case Else
                Return Nothing
        End Select

        Return lcolRetVal
    End Function

    ''' <summary>
    ''' Installs the Enterprise Library log writer once; the shared flag makes later calls return at
    ''' once, and without a "loggingConfiguration" section nothing is installed and the flag stays
    ''' False.
    ''' </summary>
    Private Shared Sub SetEntLibLogWriter()

        If Not mblnLoggerSet Then

            If Not System.Configuration.ConfigurationManager.GetSection("loggingConfiguration") Is Nothing Then

                ' ENTLIB 4.0 CHANGES (Moved to New Configuration System)
                ' read more here :-  https://msdn.microsoft.com/en-us/library/dn440731%28v=pandp.60%29.aspx?f=255&MSPPError=-2147217396

                Try

                    ' The flag is set in the Finally block, so neither a successful build nor the
                    ' fallback is ever repeated.
                    Dim lobjConfigSource As IConfigurationSource = ConfigurationSourceFactory.Create()

                    ' The handler rebuilds the writer when the logging section of this
                    ' configuration source changes, without a restart.
                    AddHandler lobjConfigSource.SourceChanged, AddressOf OnSourceChanged

                    ' The False argument lets this replace a writer that is already set instead of
                    ' raising an error.
                    Logger.SetLogWriter(New LogWriterFactory(lobjConfigSource).Create(), False)
                Catch lobjException As Exception

                    System.Diagnostics.Trace.WriteLine("Incorrectly formed configuration section : " & lobjException.Message)

                    ' On a malformed section a writer over an empty LoggingConfiguration is
                    ' installed instead, so later Logger calls still have a writer; with no trace
                    ' sources in it, CheckContinue rejects every category.
                    Dim loggingConfiguration As LoggingConfiguration = New Microsoft.Practices.EnterpriseLibrary.Logging.LoggingConfiguration()

                    'ENTLIB 4.0 This API has changed for 4.0
                    Logger.SetLogWriter(New LogWriter(loggingConfiguration), False)
                Finally
                    ' Set Tracing to true so we dont set the LogWriter again after the is set anywhere in this remoting object
                    mblnLoggerSet = True
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Pass-through to Logger.Write with a text message; the overload below passes the exception
    ''' object as the message.
    ''' </summary>
    Private Shared Sub WriteLoggingTrace(ByVal pstrMessage As String, ByVal pstrCategory As String, ByVal pstrPriority As Integer, ByVal pstrEventID As Integer,
                                         ByVal pobjEventType As System.Diagnostics.TraceEventType, ByVal pstrTitle As String, ByVal pobjExtProperties As Dictionary(Of String, Object))
        Logger.Write(pstrMessage, pstrCategory, pstrPriority, pstrEventID, pobjEventType, pstrTitle, pobjExtProperties)
    End Sub

    Private Shared Sub WriteLoggingTrace(ByVal pobjException As Exception, ByVal pstrCategory As String, ByVal pstrPriority As Integer, ByVal pstrEventID As Integer,
                                         ByVal pobjEventType As System.Diagnostics.TraceEventType, ByVal pstrTitle As String, ByVal pobjExtProperties As Dictionary(Of String, Object))
        Logger.Write(pobjException, pstrCategory, pstrPriority, pstrEventID, pobjEventType, pstrTitle, pobjExtProperties)

    End Sub

    ''' <summary>
    ''' Forwards with no additional information, so nothing follows the exception chain.
    ''' </summary>
    Private Shared Sub Write(ByVal pobjType As TracingTypes, ByVal pstrClassName As String, ByVal pstrMethodName As String, ByVal pstrDescription As String, ByVal pobjException As Exception)
        Write(pobjType, pstrClassName, pstrMethodName, pstrDescription, pobjException, "")
    End Sub

    ''' <summary>
    ''' Writes one line per piece, all under the EXCEPTION category: the optional description, then
    ''' each exception's message and stack trace from outermost to innermost, then the optional
    ''' additional text. A description plus a thrown exception wrapping one thrown inner exception
    ''' gives five lines.
    ''' </summary>
    Private Shared Sub Write(ByVal pobjType As TracingTypes, ByVal pstrClassName As String, ByVal pstrMethodName As String, ByVal pstrDescription As String, ByVal pobjException As Exception, ByVal pstrAdditionalInformation As String)

        Dim lobjException As Exception = pobjException  'objException object
        Dim lstrException As String  'Text of an exception
        Dim lstrSTrace As String  'Stack trace

        If pstrDescription <> "" Then Write(pobjType, "EXCEPTION", pstrClassName, pstrMethodName, pstrDescription)

        ' Loops thru the entire collection of Exception object
        ' and writes each one, starting with the outermost
        Do While Not lobjException Is Nothing

            lstrException = lobjException.Message
            lstrSTrace = lobjException.StackTrace

            ' Empty messages are skipped, and so is a Nothing stack trace, as on an exception that
            ' was never thrown.
            If lstrException.Length > 0 Then Write(pobjType, "EXCEPTION", pstrClassName, pstrMethodName, lstrException)
            If Not lstrSTrace Is Nothing Then Write(pobjType, "EXCEPTION", pstrClassName, pstrMethodName, lstrSTrace)

            'Gets the next inner exception
            lobjException = lobjException.InnerException

        Loop

        If pstrAdditionalInformation <> "" Then Write(pobjType, "EXCEPTION", pstrClassName, pstrMethodName, pstrAdditionalInformation)

    End Sub

    ''' <summary>
    ''' Passes Nothing, so the line ends after the message with no time-span column.
    ''' </summary>
    Private Shared Sub Write(ByVal pobjType As TracingTypes, ByVal pstrCategory As String, ByVal pstrClassName As String, ByVal pstrMethodName As String, ByVal pstrMessage As String)
        Write(pobjType, pstrCategory, pstrClassName, pstrMethodName, pstrMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Builds one delimited line and appends it to the file tied to the most specific listener
    ''' present.
    ''' </summary>
    Private Shared Sub Write(ByVal pobjType As TracingTypes, ByVal pstrCategory As String, ByVal pstrClassName As String, ByVal pstrMethodName As String, ByVal pstrMessage As String, ByVal pstrTimeSpan As String)

        Dim lstrOutputLine As New StringBuilder
        Dim lobjTrace As System.Diagnostics.TraceListener = Nothing
        Dim lobjFilePathValue As System.Reflection.FieldInfo
        Dim lobjPrivateFields As System.Reflection.FieldInfo()
        Dim lobjInstance As Type
        Dim lstrPath As String
        Dim lstrSource As String
        Dim lstrBaseSource As String
        Dim lstrNewPath As String

        SyncLock mobjSyncLock
            ' The map is built once from the listeners registered at that moment; listeners added
            ' later get no entry.
            If mobjListenerFilePath Is Nothing Then
                mobjListenerFilePath = New Dictionary(Of String, String)
                For Each lobjTrace In System.Diagnostics.Trace.Listeners
                    lobjInstance = lobjTrace.GetType
                    lobjPrivateFields = lobjInstance.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.IgnoreCase)
                    ' The path comes from a field named "initializeData" on the listener's type;
                    ' listeners without that field, or with a blank value in it, get no entry.
                    lobjFilePathValue = lobjInstance.GetField("initializeData", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.IgnoreCase)
                    If Not lobjFilePathValue Is Nothing Then
                        lstrPath = CStr(lobjFilePathValue.GetValue(lobjTrace))
                        If Not String.IsNullOrWhiteSpace(lstrPath) Then
                            mobjListenerFilePath.Add(lobjTrace.Name, lstrPath)
                        End If
                    End If
                Next
            End If
        End SyncLock
        ' Column order is category, tracing type, managed thread id, class, method, local
        ' timestamp, message, then the optional time span; with "|" as delimiter a line reads like
        ' "INFO|SQL|12|MyApp.Repo|Load|<timestamp>|SQL: select 1".
        lstrOutputLine.Append(pstrCategory)
        lstrOutputLine.Append(mstrDelimiter)
        lstrOutputLine.Append(pobjType.ToString)
        lstrOutputLine.Append(mstrDelimiter)
        lstrOutputLine.Append(CStr(Thread.CurrentThread.ManagedThreadId))
        lstrOutputLine.Append(mstrDelimiter)
        ' A Nothing class or method name becomes a single space, so the column count stays fixed.
        If pstrClassName Is Nothing Then
            lstrOutputLine.Append(" ")
        Else
            lstrOutputLine.Append(pstrClassName)
        End If
        lstrOutputLine.Append(mstrDelimiter)
        If pstrMethodName Is Nothing Then
            lstrOutputLine.Append(" ")
        Else
            lstrOutputLine.Append(pstrMethodName)
        End If
        lstrOutputLine.Append(mstrDelimiter)
        lstrOutputLine.Append(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff"))
        lstrOutputLine.Append(mstrDelimiter)
        lstrOutputLine.Append(pstrMessage)
        ' Nothing omits the column, while "" adds a trailing delimiter with an empty value.
        If Not pstrTimeSpan Is Nothing Then
            lstrOutputLine.Append(mstrDelimiter)
            lstrOutputLine.Append(pstrTimeSpan)
        End If

        ' Lookup runs from most to least specific: a listener named after the category plus
        ' "fileOut" (for example "SQLfileOut"), then one named "fileOut", else Trace.WriteLine. A
        ' matching listener only selects the path; WriteTrace appends the line itself rather than
        ' going through the listener.
        lstrSource = pobjType.ToString() + "fileOut"
        SyncLock mobjSyncLock
        If System.Diagnostics.Trace.Listeners(lstrSource) IsNot Nothing Then
            lstrBaseSource = ""
            If mobjListenerFilePath.ContainsKey(lstrSource) Then
                lstrBaseSource = mobjListenerFilePath(lstrSource)
            End If
            lstrNewPath = WriteTrace(lstrOutputLine, lstrBaseSource)
            ' Storing the path WriteTrace actually used sends later writes for this listener
            ' straight to it; once it contains "-lck" no further renaming happens.
            If String.Compare(lstrNewPath, lstrBaseSource) <> 0 Then
                mobjListenerFilePath(lstrSource) = lstrNewPath
            End If
        ElseIf System.Diagnostics.Trace.Listeners("fileOut") IsNot Nothing Then
            lstrBaseSource = ""
            If mobjListenerFilePath.ContainsKey("fileOut") Then
                lstrBaseSource = mobjListenerFilePath("fileOut")
            End If
            lstrNewPath = WriteTrace(lstrOutputLine, lstrBaseSource)
            If String.Compare(lstrNewPath, lstrBaseSource) <> 0 Then
                mobjListenerFilePath("fileOut") = lstrNewPath
            End If
        ElseIf System.Diagnostics.Trace.Listeners("BELVATECClientTracing") IsNot Nothing Then
            ' Both remaining branches send the line through every registered trace listener.
            System.Diagnostics.Trace.WriteLine(lstrOutputLine.ToString)
        Else
            System.Diagnostics.Trace.WriteLine(lstrOutputLine.ToString)

        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes an API call record through the same file routing as the message overload, with its
    ''' own columns: tracing type, class, session ID, START or END, user, host, API name, request
    ''' ID, time span and duration; no timestamp or thread id is added.
    ''' </summary>
    Private Shared Sub Write(ByVal pobjTracingType As TracingTypes, ByVal pstrClassName As String, ByVal pobjTraceArgs As APITraceArgs)
        Dim lstrOutputLine As New StringBuilder
        Dim lobjTrace As System.Diagnostics.TraceListener = Nothing
        Dim lobjFilePathValue As System.Reflection.FieldInfo
        Dim lobjPrivateFields As System.Reflection.FieldInfo()
        Dim lobjInstance As Type
        Dim lstrPath As String
        Dim lstrSource As String
        Dim lstrBaseSource As String
        Dim lstrNewPath As String


        ' Same one-time map build as the message overload, sharing its dictionary and lock, so
        ' whichever overload runs first builds it.
        SyncLock mobjSyncLock
            If mobjListenerFilePath Is Nothing Then
                mobjListenerFilePath = New Dictionary(Of String, String)
                For Each lobjTrace In System.Diagnostics.Trace.Listeners
                    lobjInstance = lobjTrace.GetType
                    lobjPrivateFields = lobjInstance.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.IgnoreCase)
                    lobjFilePathValue = lobjInstance.GetField("initializeData", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.IgnoreCase)
                    If Not lobjFilePathValue Is Nothing Then
                        lstrPath = CStr(lobjFilePathValue.GetValue(lobjTrace))
                        If Not String.IsNullOrWhiteSpace(lstrPath) Then
                            mobjListenerFilePath.Add(lobjTrace.Name, lstrPath)
                        End If
                    End If
                Next
            End If
        End SyncLock

        lstrOutputLine.Append(pobjTracingType.ToString)
        lstrOutputLine.Append(mstrDelimiter)

        If pstrClassName Is Nothing Then
            lstrOutputLine.Append(" ")
        Else
            lstrOutputLine.Append(pstrClassName)
        End If
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.SessionID)
        lstrOutputLine.Append(mstrDelimiter)

        If pobjTraceArgs.Start Then
            lstrOutputLine.Append("START")
        Else
            lstrOutputLine.Append("END")
        End If
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.UserName)
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.HostName)
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.APIName)
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.RequestID)
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.TimeSpan)
        lstrOutputLine.Append(mstrDelimiter)

        lstrOutputLine.Append(pobjTraceArgs.Duration)

        ' Same lookup order and path bookkeeping as the message overload.
        lstrSource = pobjTracingType.ToString() + "fileOut"
        SyncLock mobjSyncLock
        If System.Diagnostics.Trace.Listeners(lstrSource) IsNot Nothing Then
            lstrBaseSource = ""
            If mobjListenerFilePath.ContainsKey(lstrSource) Then
                lstrBaseSource = mobjListenerFilePath(lstrSource)
            End If
            lstrNewPath = WriteTrace(lstrOutputLine, lstrBaseSource)
            If String.Compare(lstrNewPath, lstrBaseSource) <> 0 Then
                mobjListenerFilePath(lstrSource) = lstrNewPath
            End If
        ElseIf System.Diagnostics.Trace.Listeners("fileOut") IsNot Nothing Then
            lstrBaseSource = ""
            If mobjListenerFilePath.ContainsKey("fileOut") Then
                lstrBaseSource = mobjListenerFilePath("fileOut")
            End If
            lstrNewPath = WriteTrace(lstrOutputLine, lstrBaseSource)
            If String.Compare(lstrNewPath, lstrBaseSource) <> 0 Then
                mobjListenerFilePath("fileOut") = lstrNewPath
            End If
        ElseIf System.Diagnostics.Trace.Listeners("BELVATECClientTracing") IsNot Nothing Then
            System.Diagnostics.Trace.WriteLine(lstrOutputLine.ToString)
        Else
            System.Diagnostics.Trace.WriteLine(lstrOutputLine.ToString)

        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Appends one line to a file and returns the path it finally wrote to. Outside a web request
    ''' (no current HttpContext), a path without "-lck" is renamed first, so "C:\logs\sql.log"
    ''' becomes "C:\logs\sql-lck.log"; inside a web request the given path is tried as is.
    ''' </summary>
    Private Shared Function WriteTrace(ByVal pobjValue As StringBuilder, ByVal pstrFilePath As String) As String
        Dim lblnCheck As Boolean
        Dim lintCount As Integer
        Dim lstrNewFilePath As String = pstrFilePath
        Dim lobjFileInfo As FileInfo


        If System.Web.HttpContext.Current Is Nothing AndAlso Not pstrFilePath.Contains("-lck") Then
            lobjFileInfo = New FileInfo(pstrFilePath)
            lstrNewFilePath = System.IO.Path.Combine(lobjFileInfo.DirectoryName, lobjFileInfo.Name.Substring(0, lobjFileInfo.Name.Length - lobjFileInfo.Extension.Length) + "-lck" + lobjFileInfo.Extension)
        End If
        lblnCheck = False
        lintCount = 0
        ' Up to 50 attempts, sleeping about a millisecond after each IOException, such as when
        ' another process holds the file; other exception types are not caught and reach the
        ' caller.
        Do While (Not lblnCheck) And (lintCount < 50)
            Try

                ' Append mode creates the file when it is missing; the writer is opened and closed
                ' for each line.
                Dim logfile As StreamWriter = New StreamWriter(lstrNewFilePath, True)
                logfile.WriteLine(pobjValue.ToString)
                logfile.Close()
                lblnCheck = True

            Catch ex As IOException
                lintCount = lintCount + 1
                Thread.Sleep(1)   ' wait a bit another thread may have the file open
            End Try
        Loop
        ' After 50 failures it recurses with "-lck" inserted into the original name and returns
        ' whatever path that call ended up using; a name already holding "-lck" gains another, so
        ' "sql-lck.log" becomes "sql-lck-lck.log".
        If Not lblnCheck Then
            lobjFileInfo = New FileInfo(pstrFilePath)
            lstrNewFilePath = WriteTrace(pobjValue, System.IO.Path.Combine(lobjFileInfo.DirectoryName, lobjFileInfo.Name.Substring(0, lobjFileInfo.Name.Length - lobjFileInfo.Extension.Length) + "-lck" + lobjFileInfo.Extension))
        End If

        Return lstrNewFilePath
    End Function

    ''' <summary>
    ''' Builds and installs a new log writer from the changed source when "loggingConfiguration" is
    ''' among the changed section names; changes to other sections are ignored.
    ''' </summary>
    Private Shared Sub OnSourceChanged(lobjSource As Object, lobjChangedEvent As ConfigurationSourceChangedEventArgs)
        If lobjChangedEvent.ChangedSectionNames.Contains("loggingConfiguration") Then
            Logger.SetLogWriter(New LogWriterFactory(lobjChangedEvent.ConfigurationSource).Create(), False)
        End If
    End Sub

End Class
End Namespace
