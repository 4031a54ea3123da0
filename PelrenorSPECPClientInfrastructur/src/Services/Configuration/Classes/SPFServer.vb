' Describes one server the client can connect to, and raises property-change notifications for its
' identity and security fields through Prism's NotificationObject. Its XML form carries only Name,
' WebHost, WebDirectory, Trusted, Secure and Editable, as attributes of a single element, and this
' is the form a saved server list takes in user settings. Credentials, the login flags, the
' attempt count, Valid and IWAEnabled exist only at run time. The URL scheme is not stored
' separately but is derived from Secure.
Imports System.Net
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Microsoft.Practices.Prism.ViewModel

Namespace Services.Configuration.Classes

    Public Class SPFServer
        Inherits NotificationObject
        Implements IXmlSerializable
        Dim mstrName As String = ""

        Dim mstrWebHost As String = ""

        Dim mstrWebDirectory As String = ""

        Dim mblnEditable As Boolean = False

        Dim mstrConnectionType As String = ""

        ''' <summary>
        ''' Trusted starts as True for a server made with the parameterless constructor.
        ''' </summary>
        Dim mblnTrusted As Boolean = True

        Dim mblnSecure As Boolean = False

        Dim mblnAutoLogin As Boolean = False

        Dim mblnDisableAutoLogin As Boolean = False

        ''' <summary>
        ''' Starts at 1 and is neither reset nor persisted by this class.
        ''' </summary>
        Dim mintAuthorisationAttemptCnt As Integer = 1

        Dim mobjCredentials As ICredentials = Nothing

        Dim mblnValid As Boolean = False

        Dim mblnIWAEnabled As Boolean = False


        ''' <summary>
        ''' Needed by XML deserialization. ConnectionType stays empty until Secure is assigned,
        ''' which ReadXml does.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal pstrName As String, ByVal pstrWebHost As String, ByVal pstrWebDirectory As String, ByVal pblnEditable As Boolean, ByVal pblnTrusted As Boolean, ByVal pblnSecure As Boolean)
            Name = pstrName
            WebHost = pstrWebHost
            WebDirectory = pstrWebDirectory
            ' Editable is set through its field, and its property raises no change notification
            ' either.
            mblnEditable = pblnEditable
            Trusted = pblnTrusted
            Secure = pblnSecure
        End Sub

        Public Property Editable As Boolean
            Get
                Return mblnEditable
            End Get
            Set
                mblnEditable = Value
            End Set
        End Property

        Public Property DisableAutoLogin As Boolean
            Get
                Return mblnDisableAutoLogin
            End Get
            Set
                mblnDisableAutoLogin = Value
            End Set
        End Property

        Public Property AutoLogin As Boolean
            Get
                Return mblnAutoLogin
            End Get
            Set
                mblnAutoLogin = Value
            End Set
        End Property

        Public Property AuthorisationAttemptCount As Integer
            Get
                Return mintAuthorisationAttemptCnt
            End Get
            Set
                mintAuthorisationAttemptCnt = Value
            End Set
        End Property

        Public Property Credentials As ICredentials
            Get
                Return mobjCredentials
            End Get
            Set
                mobjCredentials = Value
            End Set
        End Property

        Public ReadOnly Property StartURL As String
            Get
                Return ConnectionType & "://" & WebHost & "/" & WebDirectory & "/ping.html"
            End Get
        End Property

        Public Property Name As String
            Get
                Return mstrName
            End Get
            Set
                mstrName = Value
                RaisePropertyChanged(Function() Name)
            End Set
        End Property

        Public Property WebHost As String
            Get
                Return mstrWebHost
            End Get
            Set
                mstrWebHost = Value
                RaisePropertyChanged(Function() WebHost)
            End Set
        End Property

        Public Property WebDirectory As String
            Get
                Return mstrWebDirectory
            End Get
            Set
                mstrWebDirectory = Value
                RaisePropertyChanged(Function() WebDirectory)
            End Set
        End Property

        ''' <summary>
        ''' Read-only; the only way to change it is through the Secure setter.
        ''' </summary>
        Public ReadOnly Property ConnectionType As String
            Get
                Return mstrConnectionType
            End Get
        End Property

        Public Property Trusted As Boolean
            Get
                Return mblnTrusted
            End Get
            Set
                mblnTrusted = Value
                RaisePropertyChanged(Function() Trusted)
            End Set
        End Property

        Public Property Secure As Boolean
            Get
                Return mblnSecure
            End Get
            Set
                mblnSecure = Value
                RaisePropertyChanged(Function() Secure)
                ' The scheme is updated after PropertyChanged for Secure is raised. No
                ' notification is raised for ConnectionType or StartURL.
                If (mblnSecure) Then
                    mstrConnectionType = "https"
                Else
                    mstrConnectionType = "http"
                End If
            End Set
        End Property

        Public Property Valid As Boolean
            Get
                Return mblnValid
            End Get
            Set
                mblnValid = Value
                RaisePropertyChanged(Function() Valid)
            End Set
        End Property

        Public Property IWAEnabled As Boolean
            Get
                Return mblnIWAEnabled
            End Get
            Set
                mblnIWAEnabled = Value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

        'This method is reserved
        'Do not implement
        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Expects the attributes written by WriteXml, and a missing Trusted, Secure or Editable
        ''' attribute makes Boolean.Parse throw. Setting Secure here also restores ConnectionType.
        ''' </summary>
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            reader.MoveToContent()

            Name = reader.GetAttribute("Name")
            WebHost = reader.GetAttribute("WebHost")
            WebDirectory = reader.GetAttribute("WebDirectory")
            Trusted = Boolean.Parse(CStr(reader.GetAttribute("Trusted")))
            Secure = Boolean.Parse(CStr(reader.GetAttribute("Secure")))
            Editable = Boolean.Parse(CStr(reader.GetAttribute("Editable")))
            ' Moves past the element so the enclosing serializer can go on to the next one in an
            ' array.
            reader.Read()
        End Sub

        ''' <summary>
        ''' Writes attributes only. Boolean ToString gives True or False, which Boolean.Parse reads
        ''' back.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteAttributeString("Name", Name)
            writer.WriteAttributeString("WebHost", WebHost)
            writer.WriteAttributeString("WebDirectory", WebDirectory)
            writer.WriteAttributeString("Trusted", Trusted.ToString())
            writer.WriteAttributeString("Secure", Secure.ToString())
            writer.WriteAttributeString("Editable", Editable.ToString())
        End Sub
    End Class
End Namespace
