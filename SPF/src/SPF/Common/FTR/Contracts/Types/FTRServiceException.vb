Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization


Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' This class carries an error description and the inner exception text of a failed FTR service call.
    ''' </summary>
    <DataContract()> _
    Public Class FTRServiceException

#Region "Private Variables"
        <DataMember(Name:="Message")> _
        Private mstrMessage As String
        <DataMember(Name:="InnerException")> _
        Private mstrInnerException As String
#End Region

#Region "Properties"
        ''' <summary>
        ''' Not derived from System.Exception; the inner exception is kept only as its ToString
        ''' text, which includes type, message and stack trace.
        ''' </summary>
        Public Sub New(ByVal pstrDescription As String, ByVal pobjInnerException As Exception)
            mstrMessage = Nothing
            mstrInnerException = Nothing

            ' The description is stored as given, even Nothing.
            mstrMessage = pstrDescription
            ' Without an inner exception, InnerException stays Nothing rather than an empty
            ' string.
            If Not pobjInnerException Is Nothing Then
                mstrInnerException = pobjInnerException.ToString()
            End If
        End Sub

        ''' <summary>
        ''' The property used to get the error description.
        ''' </summary>
        Public ReadOnly Property Message() As String
            Get
                Return mstrMessage
            End Get
        End Property

        ''' <summary>
        ''' The property used to get the exception message.
        ''' </summary>
        Public ReadOnly Property InnerException() As String
            Get
                Return mstrInnerException
            End Get
        End Property
#End Region
    End Class
End Namespace
