' View-model contract that exposes exception details as a read-only XML node, on top of the base
' view-model members.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports System.Xml

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEExceptionDetailsViewModel
        Inherits ISPEViewModel

#Region " Properties "
        ReadOnly Property ExceptionsXML() As XmlNode
#End Region ' Properties

    End Interface
End Namespace
