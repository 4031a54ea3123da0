' Holds Domain objects parsed from a comma-separated string for one SPFSession. The constructor
' splits the string and adds one Domain per piece through the Friend Add. Contains looks for a
' domain by name. GetNode joins the names back into the text of a single Domain element in the
' session connection's GeneralXMLDocument.
Imports System.Xml
Imports SPF.Client.Administration

Namespace Domains
    Public Class DomainCollection
        Inherits ArrayList
        Implements IHasXmlNode

#Region "Member Variables"

        Private mstrDomains As String
        Private mobjSPFSession As SPFSession

#End Region

#Region "Create/Destroy"

        Public Sub New(ByRef pobjSPFSession As SPFSession, ByRef pstrDomains As String)

            mobjSPFSession = pobjSPFSession
            mstrDomains = pstrDomains

            ' Split keeps spaces and empty pieces, so "A, B" produces the names "A" and " B".
            For Each mstrDomain As String In pstrDomains.Split(","c)

                Dim mobjDomain As New Domain(Me, mstrDomain)
                Me.Add(mobjDomain)

            Next


        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property SPFSession() As SPFSession
            Get
                Return mobjSPFSession
            End Get
        End Property

#End Region

#Region "Public Methods"
        ''' <summary>Adds a domain to the collection.  Declared Friend so that the collection cannot be
        '''        manipulated from outside the assembly.
        ''' </summary>
        Friend Function Add( _
                        ByRef pobjDomain As Domain) As Integer

            Return MyBase.Add(pobjDomain)

        End Function

        Public Function Contains( _
            ByVal pstrDomain As String) As Boolean

            Dim mobjDomain As Domain
            Dim mblnReturn As Boolean = False

            For Each mobjDomain In Me
                ' Stops at the first domain whose Name equals the argument, using the string
                ' comparison set for the project.
                If mobjDomain.Name = pstrDomain Then
                    mblnReturn = True
                    Exit For
                End If
            Next

            Return mblnReturn

        End Function

        ''' <summary>Gets the XmlNode representing the domain list.
        ''' </summary>
        Public Function GetNode() As XmlNode Implements IHasXmlNode.GetNode

            Dim mnodDomainList As XmlElement
            Dim mobjDomain As Domain

            ' The element is created in the session's shared document, so callers can append it to
            ' nodes from that document.
            mnodDomainList = SPFSession.SPFConnection.GeneralXMLDocument.CreateElement("Domain")
            For Each mobjDomain In Me
                ' The first name is written bare and each later one is prefixed with a comma. For
                ' example, domains A and B give "A,B".
                If mnodDomainList.InnerText = "" Then
                    mnodDomainList.InnerText = mobjDomain.Name
                Else
                    mnodDomainList.InnerText += "," + mobjDomain.Name
                End If
            Next

            Return mnodDomainList


        End Function

#End Region

    End Class
End Namespace
