Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the FTR Host Information. 
    ''' </summary>
    <DataContract()> _
    Public Class FTRHostDetails
#Region "Private Variables"
        Private mstrHostName As String
        Private mblnIsHostSecured As Boolean
#End Region
        ''' <summary>
        ''' A new instance has no host name and is not secured. A message that omits
        ''' FTRIsHostSecured also reads back as False, the Boolean default.
        ''' </summary>
        Public Sub New()
            mstrHostName = Nothing
            mblnIsHostSecured = False
        End Sub
        ''' <summary>
        ''' The property used to get or set the host name
        ''' </summary>
        <DataMember()> _
        Public Property FTRHostName() As String
            Get
                Return mstrHostName
            End Get
            Set(ByVal pstrHostName As String)
                ' The name is stored as given; no format or reachability check happens here.
                mstrHostName = pstrHostName
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the secure host flag
        ''' </summary>
        <DataMember()> _
        Public Property FTRIsHostSecured() As Boolean
            Get
                Return mblnIsHostSecured
            End Get
            Set(ByVal pblnIsHostSecured As Boolean)
                mblnIsHostSecured = pblnIsHostSecured
            End Set
        End Property
    End Class
End Namespace
