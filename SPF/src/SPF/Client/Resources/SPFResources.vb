Imports System.Resources

Namespace SPF.Client.Resources

    ''' <summary>
    ''' The client's message table (SPFClientResources.resx): texts by message number, whose
    ''' placeholders $1, $2... take the message's parameters. An unknown number gives "", and so
    ''' does each decorated form of it.
    ''' </summary>
    Public Class SPFResources

        Private Shared ReadOnly mobjResources As New ResourceManager("SPF.Client.Resources.SPFClientResources", GetType(SPFResources).Assembly)

        Public Shared Function GetString(ByVal pintNumber As Integer) As String
            Return If(mobjResources.GetString(pintNumber.ToString()), "")
        End Function

        Public Shared Function GetStringWithColon(ByVal pintNumber As Integer) As String
            Dim lstrText As String = GetString(pintNumber).Trim()
            Return If(lstrText = "", "", lstrText & ":")
        End Function

        Public Shared Function GetStringWithElipses(ByVal pintNumber As Integer) As String
            Dim lstrText As String = GetString(pintNumber).Trim()
            Return If(lstrText = "", "", lstrText & "...")
        End Function

        Public Shared Function GetStringWithParameters(ByVal pintNumber As Integer, ByVal ParamArray pstrParameters() As String) As String
            Dim lstrText As String = (New SPF.Utilities.TextUtilities).ReplaceDollarPlaceholders(GetString(pintNumber), pstrParameters)
            Return If(lstrText = "", GetString(pintNumber), lstrText)
        End Function

    End Class

End Namespace
