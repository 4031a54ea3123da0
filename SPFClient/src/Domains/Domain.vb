Namespace Domains
    ''' <summary>
    ''' Pairs a domain name, fixed at construction, with a reference to a DomainCollection that can
    ''' be reassigned later.
    ''' </summary>
    Public Class Domain

#Region "Member Variables"

        ''' <summary>
        ''' Starts empty, but the constructor always overwrites it, so Name returns whatever the
        ''' caller passed, Nothing included.
        ''' </summary>
        Private mstrName As String = ""
        Private mobjDomainCol As DomainCollection

#End Region

#Region "Create/Destroy"

        ''' <summary>
        ''' The name is stored as given; spaces left over from the comma-separated source are kept.
        ''' </summary>
        Public Sub New(ByVal pobjDomainCol As DomainCollection, ByVal pstrDomainName As String)
            mobjDomainCol = pobjDomainCol
            mstrName = pstrDomainName

        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property Name() As String
            Get
                Return mstrName
            End Get
        End Property

        ''' <summary>
        ''' Setting it only swaps the stored reference; nothing here adds this Domain to, or removes
        ''' it from, either collection.
        ''' </summary>
        Public Property DomainCollection() As DomainCollection
            Get
                Return mobjDomainCol
            End Get
            Set(ByVal Value As DomainCollection)
                mobjDomainCol = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
