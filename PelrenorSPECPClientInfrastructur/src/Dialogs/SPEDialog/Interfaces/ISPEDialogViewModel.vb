' View-model contract for the message dialog window. Four answer slots, A to D, each carry an
' enable flag, an active flag, caption text and a command; four slots cover the largest set in
' SPEMessageButtons, which has three buttons. It also holds the ISPEDialog being shown, the
' exception details as XML, and a command that takes an Exception in order to save it.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows.Input
Imports System.Xml

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEDialogViewModel
        Inherits ISPECloseableViewModel

#Region " Properties "
        Property EnableA() As Boolean
        Property EnableB() As Boolean
        Property EnableC() As Boolean
        Property EnableD() As Boolean
        Property ActiveA() As Boolean
        Property ActiveB() As Boolean
        Property ActiveC() As Boolean
        Property ActiveD() As Boolean
        Property ChoiceA() As String
        Property ChoiceB() As String
        Property ChoiceC() As String
        Property ChoiceD() As String
        Property CommandA() As ICommand
        Property CommandB() As ICommand
        Property CommandC() As ICommand
        Property CommandD() As ICommand
        Property SPEMessageDialog() As ISPEDialog
        ReadOnly Property ExceptionsXML() As XmlNode
        Property SaveExceptionCommand() As DelegateCommand(Of Exception)
#End Region ' Properties
    End Interface
End Namespace
