' Shared helpers that merge configuration levels into a server request, build BOData XML elements,
' read licence text from the registry and search exception chains for an error number.
' AddAllQueryConfigsToServerRequest copies the Level elements of every configuration in the
' session's multi-query into the request's ConfigurationQuery node. It uses XPathLiteral to quote
' level names for the duplicate check. LicensedTo caches its registry result in a shared field.
Imports SPF.Client
Imports SPF.Client.Administration
Imports SPF.Client.Configuration

Namespace Global.SPF.Utilities
	Public Class SPFUtilities
		Private Shared mstrLicensedTo As String = ""

		Public Shared Sub AddAllQueryConfigsToServerRequest(ByVal pobjServerRequest As ServerRequest)
			' If the request has no Query/SessionInfo/ConfigurationQuery node, this returns
			' Nothing and the SelectNodes call below throws.
			Dim lnodSessionInfoConfigQuery As System.Xml.XmlNode = pobjServerRequest.Request.SelectSingleNode("Query/SessionInfo/ConfigurationQuery")
			Dim lcolConfigs As SPFConfigurationCollection = pobjServerRequest.Session.ConfigurationMultiQuery
			Dim lnodLevels As System.Xml.XmlNodeList
			Dim lnodQueryLevels As System.Xml.XmlNodeList
			For Each lobjConfig As SPFConfiguration In lcolConfigs
				lnodLevels = lobjConfig.GetNode.SelectNodes("Level")
				For Each lnodLevel As System.Xml.XmlNode In lnodLevels
					Dim lobjAttr As Xml.XmlAttribute = lnodLevel.Attributes("Name")
					' Levels without a Name attribute are skipped.
					If Not lobjAttr Is Nothing Then
						lnodQueryLevels = lnodSessionInfoConfigQuery.SelectNodes("Level[@Name=" & XPathLiteral(lobjAttr.Value) & "]")
						' Names are matched against levels already in the request, so when two
						' configurations share a level name, only the first one's Level is added.
						If lnodQueryLevels.Count = 0 Then
							' ImportNode makes a deep copy owned by the request document, because
							' a node from another document cannot be appended directly.
							lnodSessionInfoConfigQuery.AppendChild(pobjServerRequest.Request.ImportNode(lnodLevel, True))
						End If
					End If
				Next
			Next
		End Sub

		Public Shared Function ConvertMethodArgs(ByVal pstrArgIn As String, ByRef pobjSPFSession As SPFSession) As String
			Dim lstrArgOut As String = ""
			' The whole argument is matched, not searched: "$USER" becomes the login name, "x
			' $USER" falls to Case Else unchanged, and the four config-level tokens return "".
			Select Case pstrArgIn
				Case "$USER"
					lstrArgOut = pstrArgIn.Replace("$USER", pobjSPFSession.User.SPFLoginName)
				Case "ENV.USER"
					lstrArgOut = pstrArgIn.Replace("ENV.USER", pobjSPFSession.User.SPFLoginName)
				Case "$CONFIGLEVEL1", "$CONFIGLEVEL2", "$CONFIGLEVEL3", "$CONFIGLEVEL4"
				Case Else
					lstrArgOut = pstrArgIn
			End Select
			Return lstrArgOut
		End Function

		''' <summary>
		''' Appends one BOData element to the package with en, v and in set from the arguments and
		''' the other seven attributes empty; pdomBOPackage must own pnodBOPackage.
		''' </summary>
		Public Shared Sub CreateBOData(ByRef pstrExtName As String, ByVal pstrValue As String, ByVal pstrIntName As String, ByRef pnodBOPackage As System.Xml.XmlElement, ByRef pdomBOPackage As System.Xml.XmlDocument)
			Dim lnodBOData As System.Xml.XmlElement = pdomBOPackage.CreateElement("BOData")
			pnodBOPackage.AppendChild(lnodBOData)
			Dim lobjAttr As System.Xml.XmlAttribute = pdomBOPackage.CreateAttribute("en")
			lobjAttr.Value = pstrExtName
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("v")
			lobjAttr.Value = pstrValue
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("ic")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("in")
			lobjAttr.Value = pstrIntName
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("uom")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("un")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("ls")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("cd")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("td")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
			lobjAttr = pdomBOPackage.CreateAttribute("o")
			lobjAttr.Value = ""
			lnodBOData.Attributes.Append(lobjAttr)
		End Sub

		''' <summary>
		''' Uses single quotes when it can, otherwise double quotes. If both appear, concat is used:
		''' a'b"c becomes concat('a',"'",'b"c').
		''' </summary>
		Private Shared Function XPathLiteral(ByVal pstrValue As String) As String
			If Not pstrValue.Contains("'") Then Return "'" & pstrValue & "'"
			If Not pstrValue.Contains("""") Then Return """" & pstrValue & """"
			Return "concat('" & pstrValue.Replace("'", "',""'"",'") & "')"
		End Function

		Public Shared Function LicensedTo() As String
			' Only an empty cache triggers a lookup, so a failed lookup is retried on the next
			' call; two empty registry values still cache ", ".
			If mstrLicensedTo = "" Then
				' Any exception is swallowed, leaving the cache empty, and "" is returned.
				Try
					Dim lobjRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, System.Environment.MachineName)
					' The Wow6432Node path is tried first, then the native path.
					lobjRegKey = lobjRegKey.OpenSubKey("SOFTWARE\Wow6432Node\Pelrenor\SmartPlant Foundation\2009\Current Version")
					If lobjRegKey Is Nothing Then
						lobjRegKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, System.Environment.MachineName)
						lobjRegKey = lobjRegKey.OpenSubKey("SOFTWARE\Pelrenor\SmartPlant Foundation\2009\Current Version")
					End If
					If Not lobjRegKey Is Nothing Then
						mstrLicensedTo = CType(lobjRegKey.GetValue("LICENSEDTO", ""), String) _
						  & ", " & CType(lobjRegKey.GetValue("COMPANY", ""), String)
					End If
				Catch ex As Exception

				End Try
			End If
			Return mstrLicensedTo
		End Function

		''' <summary>
		''' Checks exact SPFServerException or SPFException types, then recurses through
		''' InnerException, returning True at the first match at any depth.
		''' </summary>
		Public Shared Function CheckSPFExceptionForError(ByVal pintNumber As Integer, ByVal pobjException As Exception) As Boolean
			If pobjException.GetType.Equals(GetType(SPF.Client.SPFServerException)) Then
				If CType(pobjException, SPF.Client.SPFServerException).Number = pintNumber Then
					Return True
				End If
			ElseIf pobjException.GetType.Equals(GetType(SPF.Client.SPFException)) Then
				If CType(pobjException, SPF.Client.SPFException).Number = pintNumber Then
					Return True
				End If
			End If
			If Not pobjException.InnerException Is Nothing Then
				If CheckSPFExceptionForError(pintNumber, pobjException.InnerException) Then
					Return True
				End If
			End If
            Return False
        End Function

    End Class
End Namespace
