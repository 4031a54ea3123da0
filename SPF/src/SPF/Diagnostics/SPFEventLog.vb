Imports System.Diagnostics

Namespace SPF.Diagnostics
    ''' <summary>
    ''' This class is used to write the message to the event log file.
    ''' In a service account the eventID cannot be more than 65535, so no event id is passed and the method is static.
    ''' </summary>
    Public Class SPFEventLog
        Const LOGNAME = "Application"
        Const APPLICATIONNAME = "Smartplant Foundation"

        ''' <summary>
        ''' Returns True once written and False on any failure; no exception reaches the caller.
        ''' </summary>
        Public Shared Function WriteError(ByVal pstrEntry As String) As Boolean
            Try
                Using objLogger As New EventLog
                Dim enumWriteType As EventLogEntryType

                enumWriteType = EventLogEntryType.Error

                ' Registering a new source needs administrative rights; without them this throws
                ' and the method returns False.
                If Not EventLog.SourceExists(APPLICATIONNAME) Then
                    EventLog.CreateEventSource(APPLICATIONNAME, LOGNAME)
                End If
                objLogger.Source = APPLICATIONNAME

                objLogger.WriteEntry(pstrEntry, enumWriteType)
                End Using

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


    End Class
End Namespace
