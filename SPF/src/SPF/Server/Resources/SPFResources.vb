Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Namespace SPF.Server.Resources
    ''' <summary>
    ''' Looks up localized text across resource managers cached for the whole process, trying each
    ''' cached table in turn.
    ''' </summary>
    Public Class SPFResources

#Region "v1 code"
        Private Shared mobjResourceManager As ResourceManager
        Private Const DEFAULT_RESOURCE As String = "SPFServerResources"
        Private Const DISPLAY_RESOURCE As String = "SPFServerDisplayResources"

        ''' <summary>
        ''' Keys have the form assembly|resource|culture name, e.g.
        ''' SPFServerModuleCore|SPFServerDisplayResources|fr-CA. Adds and removes happen only under
        ''' mobjThreadLock.
        ''' </summary>
        Private Shared mobjResourceManagers As Hashtable = New Hashtable
        ''' <summary>
        ''' Starts as the server's culture. Create replaces it, and a failed probe in Create
        ''' switches it to English for all later lookups.
        ''' </summary>
        Private Shared mobjCultureInfo As CultureInfo = CultureInfo.CurrentCulture
        Private Shared ReadOnly mobjThreadLock As New Object()

        '// default to regular property for backwards compatibility
        Public Shared ReadOnly Property GetDisplayAs(ByVal pstrUID As String) As String
            Get
                ' A missing resource gives an empty string here, while GetString gives the
                ' missing-resource message instead.
                Try
                    Return SearchForString(pstrUID, mobjCultureInfo)
                Catch objMissing As MissingManifestResourceException
                    Return ""
                End Try
            End Get
        End Property

        '// default to regular property for backwards compatibility
        Public Shared ReadOnly Property GetDisplayAs(ByVal pstrUID As String, _
                                                                               ByVal pobjCurrentCulture As CultureInfo) As String
            Get
                Dim strName As String = String.Empty

                Try
                    strName = SearchForString(pstrUID, pobjCurrentCulture)
                Catch objMissing As MissingManifestResourceException
                    strName = ""
                End Try

                Return strName
            End Get
        End Property

        Public Shared ReadOnly Property GetDisplayAs(ByVal plngID As Long) As String
            Get
                Return GetDisplayAs(plngID, Nothing)
            End Get
        End Property
        Public Shared ReadOnly Property GetDisplayAs(ByVal plngID As Long, _
                                                     ByVal pstrParams() As String) As String
            Get
                Try
                    Return GetStringWithParameters(plngID, pstrParams)
                Catch objMissing As MissingManifestResourceException
                    Return ""
                End Try
            End Get
        End Property

        Public Shared ReadOnly Property GetString(ByVal plngKey As Long) As String
            Get
                Return GetString(plngKey, mobjCultureInfo)
            End Get
        End Property
        Public Shared ReadOnly Property GetString(ByVal plngKey As Long, _
                                                                            ByVal pobjTargetCulture As CultureInfo) As String
            Get
                ' The numeric key is looked up as its decimal text, so key 1296 matches the
                ' resource named "1296".
                Try
                    Return SearchForString(plngKey.ToString, pobjTargetCulture)
                Catch objMissing As MissingManifestResourceException
                    Return GetMissingResourceError()
                End Try
            End Get
        End Property

        '// returns the current locale
        Public Shared ReadOnly Property GetCurrentLocale() As String
            Get
                Return mobjCultureInfo.Name
            End Get
        End Property

        '// Testable methods
        Public Shared Function GetStringWithParameters(ByVal plngKey As Long, ByVal pstrParamArray() As String) As String
            Return GetStringWithParameters(plngKey, mobjCultureInfo, pstrParamArray)
        End Function
        Public Shared Function GetStringWithParameters(ByVal plngKey As Long, _
                                                                                 ByVal pobjTargetCulture As CultureInfo, _
                                                                                 ByVal pstrParamArray() As String) As String
            Return (New SPF.Utilities.TextUtilities).ReplaceDollarPlaceholders(GetString(plngKey, pobjTargetCulture), pstrParamArray)
        End Function

        Public Shared Function GetStringWithElipses(ByVal pintkey As Integer) As String
            Dim strReturn As String
            Dim strUnlocalized As String
            Dim strElipses As String
            strElipses = "..."
            strUnlocalized = GetString(pintkey)
            ' Empty text stays empty rather than becoming a bare "...". Otherwise " Save " becomes
            ' "Save...".
            If strUnlocalized <> "" Then
                strReturn = strUnlocalized.Trim + strElipses
            Else
                strReturn = ""
            End If
            Return strReturn
        End Function

        ''' <summary>
        ''' The culture must be set first because both the cache key and the probe use it. Each
        ''' table is probed with its own key that it must contain.
        ''' </summary>
        Public Shared Sub Create(ByVal pobjClientCulture As CultureInfo)
            mobjCultureInfo = pobjClientCulture

            '//  see if we can find the server resource file
            Create(DEFAULT_RESOURCE, "SPFServerModuleCore", 1296)

            '// see if we can find the server resource file
            Create(DISPLAY_RESOURCE, "SPFServerModuleCore", 99999)
        End Sub

        Public Shared Sub Create(ByVal pstrResourceName As String, _
                                                         ByVal pstrAssemblyName As String, _
                                                         ByVal pintTestKey As Integer)

            Dim objAssembly As Assembly = Nothing
            Dim objResourceManager As ResourceManager
            Dim strTestValue As String
            Dim strRealName As String = ""
            Dim strResourceName As String = ""
            Dim intCount As Integer
            Dim objEnumerator As IEnumerator
            Dim arrNames As String()

            If Not mobjResourceManagers Is Nothing Then

                '// try to get resource manager
                strResourceName = pstrAssemblyName & "|" & pstrResourceName & "|" & mobjCultureInfo.Name

                '// the only thing to interlock is a resource manager that
                '// doesn't exist.  If it does, it won't be removed no matter
                '// what the thread does - so no need to interlock when reading
                '// the hash table for an existing resource manager!
                SyncLock mobjThreadLock
                ' Only the first call for a key loads anything. Later calls for the same assembly,
                ' resource and culture do nothing.
                If mobjResourceManagers(strResourceName) Is Nothing Then
                    For Each objLoadedAssembly In AppDomain.CurrentDomain.GetAssemblies
                        ' The first loaded assembly whose full name contains the given text wins.
                        If objLoadedAssembly.FullName.Contains(pstrAssemblyName) Then
                            objAssembly = objLoadedAssembly
                            Exit For
                        End If
                    Next

                    '// try to create none cached version
                    objResourceManager = New ResourceManager(pstrResourceName, objAssembly)
                    ' Cached before the probe so a failed probe can remove it. A ResourceManager
                    ' loads lazily, so constructing it proves nothing.
                    mobjResourceManagers.Add(strResourceName, objResourceManager)

                    '// test whether or not we found it
                    Try
                        ' Throws MissingManifestResourceException when no .resources table exists
                        ' for the culture or its fallbacks. A key that is merely absent returns
                        ' Nothing and still counts as found.
                        strTestValue = objResourceManager.GetString(pintTestKey, mobjCultureInfo)
                    Catch objExc As MissingManifestResourceException

                        '// we gotta nuke that guy - didn't work
                        mobjResourceManagers.Remove(strResourceName)

                        '//  try for the resource in the default assembly
                        '//  IE, we might be dealing with a different
                        '//  localized assembly that can
                        '//  handle it.
                        '// overwrite culture info
                        mobjCultureInfo = New CultureInfo("en")

                        '//get all of the manifest resource names - the first time through
                        arrNames = objAssembly.GetManifestResourceNames

                        '// this code prevents exceptions from being raised
                        '// to the end user (when a resource can't be found
                        '// or can't be located.  Note that the problem does arise with
                        '// cultures other than the default must often, though it can
                        '// apply to default as well.
                        objEnumerator = arrNames.GetEnumerator
                        ' Takes the first embedded name ending in the requested name plus
                        ' ".resources" and strips that suffix, e.g.
                        ' Core.SPFServerDisplayResources.resources gives the base name
                        ' Core.SPFServerDisplayResources.
                        While objEnumerator.MoveNext
                            strRealName = CStr(objEnumerator.Current)
                            If strRealName.EndsWith(pstrResourceName & ".resources") Then
                                intCount = strRealName.LastIndexOf(".resources")
                                strRealName = strRealName.Substring(0, intCount)
                                Exit While
                            Else
                                ' Reset on each miss so that an empty name after the loop means
                                ' nothing matched.
                                strRealName = ""
                            End If
                        End While

                        If strRealName <> "" Then

                            '// create it
                            objResourceManager = New ResourceManager(strRealName, objAssembly)
                            ' The failed entry was removed above, so this Add does not collide
                            ' with it.
                            mobjResourceManagers.Add(strResourceName, objResourceManager)

                            '// test it
                            strTestValue = SPFResources.GetString(pintTestKey)
                        Else

                            '// throw exception if we can't find the resource
                            '// raise exception here.
                            Throw New SPFException(1347, "Exception raised $1", New String() {"resources"})
                        End If
                    End Try
                End If
                End SyncLock
            End If

        End Sub

        Public Shared Sub Clear()
            mobjResourceManager = Nothing
            SyncLock mobjThreadLock
                mobjResourceManagers.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads key "500" from this assembly's default table. If that table is missing too, a
        ''' fixed English sentence is returned.
        ''' </summary>
        Private Shared Function GetMissingResourceError() As String
            Try
                Dim objResourceManager As New ResourceManager(DEFAULT_RESOURCE, System.Reflection.Assembly.GetExecutingAssembly)
                Return objResourceManager.GetString("500", mobjCultureInfo)
            Catch objMissing As MissingManifestResourceException
                Return "No internal or external resource file can be found"
            End Try
        End Function

        ''' <summary>
        ''' Returns the first non-empty hit across all cached managers, in Hashtable order, which is
        ''' not insertion order. Returns Nothing or empty when no table has the key.
        ''' </summary>
        Private Shared Function SearchForString(ByVal pstrKey As String, _
                                                ByVal pobjCurrentCulture As CultureInfo) As String
            Dim objEnumerator As IEnumerator
            Dim objResourceManager As ResourceManager

            ' Set return value to empty.
            Dim strReturn As String = Nothing
            Dim strNeutralCultureReturn As String

            Dim objDictionaryEntry As DictionaryEntry


            SyncLock mobjThreadLock
            objEnumerator = mobjResourceManagers.GetEnumerator
            While objEnumerator.MoveNext

                '// get the first from the array

                objDictionaryEntry = CType(objEnumerator.Current, DictionaryEntry)

                '// get the first in the list
                objResourceManager = CType(objDictionaryEntry.Value, ResourceManager)

                ' Reset for each manager so a neutral-language hit from one table is not compared
                ' against the next.
                strNeutralCultureReturn = ""
                ' Any failure here is swallowed so lookups never raise to the caller. The
                ' exact-culture lookup below still runs.
                Try

                    '// for some reason certain Localized languages disllike
                    '// using 'US' as a culture string...
                    If pobjCurrentCulture Is Nothing Then
                        pobjCurrentCulture = System.Globalization.CultureInfo.CurrentCulture
                    End If

                    ' The invariant culture reports "iv" as its language. For it, the neutral
                    ' lookup is skipped and only the exact-culture lookup below runs.
                    If pobjCurrentCulture.TwoLetterISOLanguageName <> "iv" Then
                        ' Neutral culture from the two-letter code, e.g. fr-CA gives fr, so
                        ' regional cultures can use the language-level table.
                        Dim GSCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(pobjCurrentCulture.TwoLetterISOLanguageName)
                        strNeutralCultureReturn = objResourceManager.GetString(pstrKey, GSCulture)
                        ' Uses the thread's UI culture and serves only as the comparison value for
                        ' the neutral result.
                        strReturn = objResourceManager.GetString(pstrKey)
                    End If
                Catch ex As Exception
                    '// this way translators won't see a debug exception

                End Try

                '// now see if we have a Localized version in
                '// the resource manager...
                If Not strReturn Is Nothing AndAlso strNeutralCultureReturn <> strReturn Then
                    ' Neutral-language text is preferred whenever it differs from the UI-culture
                    ' text. When the two match, the requested culture is asked directly.
                    strReturn = strNeutralCultureReturn
                Else
                    strReturn = objResourceManager.GetString(pstrKey, pobjCurrentCulture)
                End If

                '// break out of loop if value found
                If strReturn <> "" Then
                    ' An empty string counts as not found, so the search moves on to the next
                    ' manager.
                    Exit While
                End If

            End While
            End SyncLock

            Return strReturn

        End Function

#End Region


        ''' <summary>This method is invoked when running unit tests</summary>
        Public Shared Function GetAllServerDisplayResources() As IDictionary(Of String, String)
            Return GetAllServerDisplayResources(mobjCultureInfo)
        End Function

        ''' <summary>
        ''' Returns only the entries of the display table cached under exactly this culture name.
        ''' The result is empty when Create has not cached that key.
        ''' </summary>
        Public Shared Function GetAllServerDisplayResources(ByVal pobjClientCulture As CultureInfo) As IDictionary(Of String, String)
            Dim dicResources As New Dictionary(Of String, String)
            'For the resourcedictionaryname format see the SPFResources.Create() method for $strResourceName value
            Dim resourceDictionaryName As String = "SPFServerModuleCore|" & DISPLAY_RESOURCE & "|" & pobjClientCulture.Name
            Dim objResourceManager As ResourceManager
            Dim objResourceSet As ResourceSet
            Dim objCurrResource As Object
            Dim objCurrDictEntry As DictionaryEntry
            Dim objEnumerator As IDictionaryEnumerator

            If mobjResourceManagers.ContainsKey(resourceDictionaryName) Then
                objResourceManager = mobjResourceManagers.Item(resourceDictionaryName)
                If objResourceManager Is Nothing = False Then
                    ' createIfNotExists True and tryParents False: only the table for this exact
                    ' culture is read, with no fallback to parent cultures.
                    objResourceSet = objResourceManager.GetResourceSet(pobjClientCulture, True, False)

                    If objResourceSet Is Nothing = False Then
                        objEnumerator = objResourceSet.GetEnumerator

                        While objEnumerator.MoveNext
                            objCurrResource = objEnumerator.Current
                            objCurrDictEntry = DirectCast(objCurrResource, DictionaryEntry)
                            ' Names within one resource set are unique, so Add never meets a
                            ' duplicate key.
                            dicResources.Add(CType(objCurrDictEntry.Key, String), CType(objCurrDictEntry.Value, String))
                        End While
                    End If
                End If
            End If

            Return dicResources
        End Function

    End Class

End Namespace
