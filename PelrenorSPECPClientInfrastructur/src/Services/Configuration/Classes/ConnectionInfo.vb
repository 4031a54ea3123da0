Imports System.Configuration

Namespace Services.Configuration.Classes
    ''' <summary>
    ''' The connectionInfo section of the application configuration: the servers it offers, e.g.
    ''' &lt;connectionInfo&gt;&lt;servers&gt;&lt;server name="Main" spfServer="127.0.0.1:8080" spfWebDir="SPF" isTrusted="true" isSecure="false"/&gt;&lt;/servers&gt;&lt;/connectionInfo&gt;
    ''' </summary>
    Public Class ConnectionInfo
        Inherits ConfigurationSection

        ''' <summary>
        ''' IsDefaultCollection False puts the servers under their own servers element, whose
        ''' children are named server as AddItemName sets.
        ''' </summary>
        <ConfigurationProperty("servers", IsDefaultCollection:=False)>
        <ConfigurationCollection(GetType(ConnectionServer), AddItemName:="server")>
        Public ReadOnly Property Servers As ConnectionServersCollection
            Get
                ' Me("servers") reads the property declared by the attribute above, a collection
                ' that the configuration system fills from the file.
                Return CType(Me("servers"), ConnectionServersCollection)
            End Get
        End Property
    End Class

    Public Class ConnectionServersCollection
        Inherits ConfigurationElementCollection

        ''' <summary>
        ''' Called by the configuration system for each server element it reads.
        ''' </summary>
        Protected Overrides Function CreateNewElement() As ConfigurationElement
            Return New ConnectionServer()
        End Function

        ''' <summary>
        ''' The name is the key, so two server elements with the same name raise a configuration
        ''' error when the section is read.
        ''' </summary>
        Protected Overrides Function GetElementKey(element As ConfigurationElement) As Object
            Return CType(element, ConnectionServer).Name
        End Function
    End Class

    Public Class ConnectionServer
        Inherits ConfigurationElement

        ''' <summary>
        ''' Required, so a server element without a name fails to load.
        ''' </summary>
        <ConfigurationProperty("name", IsRequired:=True, IsKey:=True)>
        Public ReadOnly Property Name As String
            Get
                Return CStr(Me("name"))
            End Get
        End Property

        ''' <summary>The web host, with its port where it has one.</summary>
        <ConfigurationProperty("spfServer", IsRequired:=True)>
        Public ReadOnly Property SPFServer As String
            Get
                Return CStr(Me("spfServer"))
            End Get
        End Property

        ''' <summary>
        ''' Also required; a server element without spfWebDir fails to load.
        ''' </summary>
        <ConfigurationProperty("spfWebDir", IsRequired:=True)>
        Public ReadOnly Property SPFWebDir As String
            Get
                Return CStr(Me("spfWebDir"))
            End Get
        End Property

        ''' <summary>
        ''' A missing isTrusted attribute reads as True.
        ''' </summary>
        <ConfigurationProperty("isTrusted", DefaultValue:=True)>
        Public ReadOnly Property IsTrusted As Boolean
            Get
                Return CBool(Me("isTrusted"))
            End Get
        End Property

        ''' <summary>
        ''' A missing isSecure attribute reads as False.
        ''' </summary>
        <ConfigurationProperty("isSecure", DefaultValue:=False)>
        Public ReadOnly Property IsSecure As Boolean
            Get
                Return CBool(Me("isSecure"))
            End Get
        End Property
    End Class
End Namespace
