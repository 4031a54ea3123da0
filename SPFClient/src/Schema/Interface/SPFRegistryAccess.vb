' Looks up the schema editor's install folder in the local machine registry, opened through the
' remote-key API using this machine's own name. The base key is closed once the product subkey is
' open. A missing subkey yields an empty string, and a missing INSTALLDIRECTORY value yields
' Nothing.
Imports Microsoft.Win32
Namespace Schema.Interface
Public Class SPFRegistryAccess
    Implements ISPFRegistryAccess

#Region "ISPFRegistryAccess Implementation"

    Public Function GetSchemaEditorLocation() As String Implements ISPFRegistryAccess.GetSchemaEditorLocation
        Dim lstrSchemaEditorLocation As String = ""
        Dim lstrProductKey As String
        Dim lobjSchemaRegistryKey As RegistryKey
        lstrProductKey = "SOFTWARE\Pelrenor\Pelrenor Schema Component\Current Version"
        Dim lobjBaseKey As RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, Environment.MachineName)
        lobjSchemaRegistryKey = lobjBaseKey.OpenSubKey(lstrProductKey)
        lobjBaseKey.Close()
        If Not lobjSchemaRegistryKey Is Nothing Then
            lstrSchemaEditorLocation = lobjSchemaRegistryKey.GetValue("INSTALLDIRECTORY", Nothing)
            lobjSchemaRegistryKey.Close()
        End If
        Return lstrSchemaEditorLocation
    End Function

#End Region
End Class
End Namespace
