' Wraps the login-user object's properties as typed values and sends user changes to the server.
' Most properties read and write the underlying Properties collection by name, converting between
' stored strings and Booleans, integers or enums. Setting UOMDisplaySet does not change the object
' directly: it queues relationship create or terminate instructions in a private dictionary.
' SaveUserPreferences later sends the user object together with that queue in one InternalLoader
' request and then empties it, so the setter must run before the save for the change to reach the
' server. ChangeUserPassword and HasPasswordExpired rely on the password and password-date
' properties held on the same object.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Administration
Imports SPF.Client.Forms
Imports SPF.Client.Shortcuts

Namespace Schema.Interface
    Public Class ISPFLoginUser
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFLoginUser interface
        ''' </summary>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFLoginUser", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        ''' <summary> Gets or sets if System should show hidden files</summary>
        Public Property SPFShowHiddenFile() As Boolean
            Get
                Return Properties("SPFShowHiddenFile").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("SPFShowHiddenFile").SetValue(value)
            End Set
        End Property

        ''' <summary> Gets or sets Number of minutes after which system should start warning</summary>
        Public Property SPFSignOffTimeOut() As Integer
            Get
                ' Checks presence first, so a user object without this property reports 0 minutes
                ' rather than reading a missing entry; the setter below has no such check.
                If Properties.Contains("SPFSignOffTimeOut") Then
                    Return Properties("SPFSignOffTimeOut").ToInteger
                End If
                Return 0
            End Get
            Set(ByVal value As Integer)
                Properties("SPFSignOffTimeOut").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or the sets the password for the user, initialised in the logon request</summary>
        Public Overridable Property SPFPassword() As String
            Get
                ' Read through GetPropertyDisplayString; ChangeUserPassword sends this value as
                ' the old password, so it must hold the current password before a change.
                Return GetPropertyDisplayString("SPFPassword")
            End Get
            Set(ByVal value As String)
                Properties("SPFPassword").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets the login name of the user</summary>
        Public Overridable Property SPFLoginName() As String
            Get
                Return GetPropertyDisplayString("SPFLoginName")
            End Get
            Set(ByVal value As String)
                Properties("SPFLoginName").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets the number of maximum objects to return from SQL method</summary>
        Public Property SPFMaximumSQLLimit() As Integer
            Get
                'Check the flag
                If GetClass.SPFSession.OverrideMaxSQLLimit = True Then
                    ' When the session's OverrideMaxSQLLimit flag is set, the stored limit is
                    ' ignored and 10000 is returned; the setter still writes the stored value,
                    ' which is returned again once the flag is cleared.
                    Return 10000
                End If
                Return Properties("SPFMaximumSQLLimit").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFMaximumSQLLimit").SetValue(value)
            End Set
        End Property

        ''' <summary> Gets or Sets the Max Level of Reference for File Object</summary>
        Public Property SPFNestedReferenceFileLevel() As Integer
            Get
                Return Properties("SPFNestedReferenceFileLevel").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFNestedReferenceFileLevel").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or Sets the number of minutes the Inbox will automatically refresh</summary>
        Public Property SPFInboxRefresh() As Integer
            Get
                Return Properties("SPFInboxRefresh").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFInboxRefresh").SetValue(value)
                ' Raised after the new value is stored, so handlers that read SPFInboxRefresh see
                ' the new interval; it fires on every set, even if the value is unchanged.
                RaiseEvent InboxIntervalAltered()
            End Set
        End Property

        Public Event InboxIntervalAltered()

        ''' <summary>Gets or sets the SPFExpandRelType of the user</summary>
        Public Property SPFExpandToOption() As SPFExpandRelType
            Get
                ' Maps stored text to the enum: "TreeView" gives TreeView, "NewItems" gives
                ' NewItemsView, and any other text, including empty or "NewWindow", gives
                ' NewWindow.
                Select Case Properties("SPFExpandToOption").ToDisplayString
                    Case "TreeView" : Return SPFExpandRelType.TreeView
                    Case "NewItems" : Return SPFExpandRelType.NewItemsView
                    Case Else : Return SPFExpandRelType.NewWindow
                End Select
            End Get
            Set(ByVal value As SPFExpandRelType)
                ' Inverse of the getter, so every enum value round-trips: any value other than
                ' TreeView and NewItemsView is stored as "NewWindow".
                Dim lstrValue As String
                Select Case value
                    Case SPFExpandRelType.TreeView : lstrValue = "TreeView"
                    Case SPFExpandRelType.NewItemsView : lstrValue = "NewItems"
                    Case Else : lstrValue = "NewWindow"
                End Select
                Properties("SPFExpandToOption").SetValue(lstrValue)
            End Set
        End Property

        ''' <summary>Gets or sets the SPFUserMaintenance of the user</summary>
        Public Property SPFUserMaintenance() As Boolean
            Get
                Return Properties("SPFUserMaintenance").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("SPFUserMaintenance").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets the UoM Display Sets assigned to the user.</summary>
        Public Property UOMDisplaySet() As IObject
            Get
                ' Passes ExpandRelationSource.Server to the lookup, while the setter's lookup of
                ' the existing relationship uses the default source; no relationship gives
                ' Nothing, otherwise the set at End2 is returned.
                Dim lclsRel As IRel = Me.IObject.GetEnd1Relationships.GetRel("SPFLoginUserDefaultUoMDisplaySet", ExpandRelationSource.Server)

                If lclsRel Is Nothing Then
                    Return Nothing
                Else
                    Return lclsRel.GetEnd2
                End If
            End Get
            Set(ByVal value As IObject)
                ' Nothing is treated as the empty UID, meaning no default set.
                Dim lstrUOMDisplaySetUID As String = ""
                If Not value Is Nothing Then
                    lstrUOMDisplaySetUID = value.UID
                End If

                ' Decides whether the default changes. Existing rel to set A and value A queues
                ' nothing; existing rel to A and value B queues a terminate for the old rel and a
                ' create for B; existing rel and Nothing queues only the terminate; no rel and
                ' Nothing queues nothing; no rel and value B queues only the create.
                Dim lblnChanged = False
                Dim lclsExistingRel As IRel = Me.IObject.GetEnd1Relationships.GetRel("SPFLoginUserDefaultUoMDisplaySet")
                If Not lclsExistingRel Is Nothing Then
                    If lstrUOMDisplaySetUID <> lclsExistingRel.GetEnd2.UID Then
                        lblnChanged = True

                        'Add instruction to terminate the existing Class Relationship.
                        Dim lobjDeleteInstruction As IObject = Utilities.CreateDeleteInstruction(Me.IObject.SPFSession, lclsExistingRel.IObject.UID, "Terminated")
                        ' Instructions are only queued here; nothing reaches the server until
                        ' SaveUserPreferences sends and clears this queue.
                        UOMDisplaySetItems.Add(lobjDeleteInstruction)
                    End If
                ElseIf lstrUOMDisplaySetUID <> "" Then
                    lblnChanged = True
                End If
                ' The non-empty check keeps a clear-to-Nothing from creating a relationship with
                ' no End2 object.
                If lblnChanged = True And lstrUOMDisplaySetUID <> "" Then
                    'Add instruction to create the Class Relationship.
                    Dim lclsRel As IRel = Utilities.CreateRel(GetClass.SPFSession, "SPFLoginUserDefaultUoMDisplaySet", Me.IObject, value)
                    UOMDisplaySetItems.Add(lclsRel.IObject)
                End If
            End Set
        End Property

        'The below variable and property is required when Setting Default UOM Display Set for each User.
        Private mobjUOMDisplayItems As IObjectDictionary
        ''' <summary>
        ''' Created lazily on first use and tied to this object's session; SaveUserPreferences drops
        ''' the reference after copying it, so the next access starts an empty queue.
        ''' </summary>
        Private ReadOnly Property UOMDisplaySetItems() As IObjectDictionary
            Get
                If mobjUOMDisplayItems Is Nothing Then
                    mobjUOMDisplayItems = New ObjectDictionary(Me.IObject.SPFSession)
                End If
                Return mobjUOMDisplayItems
            End Get
        End Property

        ''' <summary>Gets or sets the SPFWarningDialogCount of the user</summary>
        Public Property SPFWarningDialogCount() As Integer
            Get
                Return Properties("SPFWarningDialogCount").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFWarningDialogCount").SetValue(value)
            End Set
        End Property

        Private mstrLocalFileServiceURL As String

        ''' <summary>Gets ISPFEmailUser interface</summary>
        Public ReadOnly Property ISPFEmailUser() As ISPFEmailUser
            Get
                ' Returns the ISPFEmailUser interface of the same class object, so both interfaces
                ' share one underlying object.
                Return GetClass.Interfaces("ISPFEmailUser")
            End Get
        End Property

        ''' <summary>Gets or sets NotificationType of Email</summary>
        Public Property NotificationType() As String
            Get
                'Expecting Value e1Email by default
                Return Properties("SPFNotificationType").ToInternalString
            End Get
            Set(ByVal value As String)
                ' Default stored when the value matches neither a contained object nor a display
                ' name.
                Dim lstrNotificationType As String = "e1Email"
                Dim lclsRelationships As IObjectDictionary
                Dim lclsClassDef As IClassDef = Me.IObject.SPFSession.ClientSchema.Item(Me.IObject.SPFSession.User.IObject.ClassDefinitionUID)
                Dim lclsUserUpdateContainer As IObject
                Dim lclsEnumerator As IObjectEnumerator

                'Get NotificationType container
                lclsUserUpdateContainer = Me.IObject.SPFSession.ClientSchema.Container.Item("e1NotificationTypes")

                ' The candidate values are the objects the e1NotificationTypes container holds
                ' through Contains relationships, expanded from the client side only.
                lclsRelationships = lclsUserUpdateContainer.GetEnd1Relationships.GetRels("Contains", SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2s

                ' A value that matches a contained object directly is stored unchanged; otherwise
                ' it is treated as a display name.
                If lclsRelationships.Contains(value) Then
                    lstrNotificationType = value
                Else
                    lclsEnumerator = lclsRelationships.GetEnumerator
                    Do While lclsEnumerator.MoveNext
                        ' Compares against each object's GUIDisplayAs and keeps its UID; the loop
                        ' does not stop at a match, so with duplicate display names the last match
                        ' wins.
                        If value = lclsEnumerator.Value.GUIDisplayAs Then
                            lstrNotificationType = lclsEnumerator.Value.UID
                        End If
                    Loop
                    lclsEnumerator = Nothing
                End If

                ' The getter returns the internal string, so after setting by display name it
                ' yields the matched UID, not the text that was passed in.
                Properties("SPFNotificationType").SetValue(lstrNotificationType)
            End Set
        End Property


        ''' <summary> Returns the value based on the option which user selects of Login User Name option in Tools-Options</summary>
        ''' <value></value>
        ''' <returns> Returns string based on the option which user selects in Tools-Options</returns>
        Public ReadOnly Property SPFLoginNameDisplayAs() As String
            Get
                Dim lstrLoginName = String.Empty
                Dim lstrLoginNameUserNameOption As String

                ' If the options object has no SPFLoginUserNameOption property, the object's Name
                ' is shown.
                If Me.IObject.SPFSession.SPFOptions.Interfaces("ISPFLoginUserNameOptions").Properties("SPFLoginUserNameOption") Is Nothing Then
                    Return Me.IObject.Name
                End If
                lstrLoginNameUserNameOption = Me.IObject.SPFSession.SPFOptions.Interfaces("ISPFLoginUserNameOptions").Properties("SPFLoginUserNameOption").ToInternalString

                ' Example with Name N and login L: e1SPFLoginUserLoginName gives L,
                ' e1SPFLoginUserName gives N, e1SPFLoginUserBoth gives "N (L)", and any other
                ' option gives N.
                Select Case lstrLoginNameUserNameOption
                    Case "e1SPFLoginUserLoginName"
                        ' The condition parses as Not ((SPFLoginName Is Nothing) = True), so it
                        ' only runs when a login name exists; otherwise the empty string is
                        ' returned.
                        If Not SPFLoginName Is Nothing = True Then lstrLoginName = SPFLoginName.ToString
                    Case "e1SPFLoginUserName"
                        lstrLoginName = Me.IObject.Name
                    Case "e1SPFLoginUserBoth"
                        ' With no login name this option returns an empty string, not the Name
                        ' alone.
                        If Not SPFLoginName Is Nothing = True Then lstrLoginName = (Me.IObject.Name & " (" & SPFLoginName.ToString & ")")
                    Case Else
                        lstrLoginName = Me.IObject.Name
                End Select
                Return lstrLoginName
            End Get
        End Property

        ''' <summary>
        ''' Extended to Change User Password and Update it on Server
        ''' </summary>
        ''' <param name="pstrNewPassword">The new user password to be stored</param>
        ''' <remarks></remarks>
        Public Overridable Sub ChangeUserPassword(ByVal pstrNewPassword As String)

            Dim lblnRequestFromLoginUser As Boolean
            Dim lclsRequest As ServerRequest

            lblnRequestFromLoginUser = True

            'Build the request
            lclsRequest = New ServerRequest(Me.IObject.SPFSession, "ChangeUserPassword")
            ' The request carries the login name, the password currently held on this object as
            ' the old password, and the new one.
            lclsRequest.AddQueryElement("UserName", Me.SPFLoginName)
            lclsRequest.AddQueryElement("OldPassword", Me.SPFPassword)
            lclsRequest.AddQueryElement("NewPassword", pstrNewPassword)

            lclsRequest.Execute()
            ' On failure an SPFException with code 7229 wraps the server's failure and SPFPassword
            ' keeps its old value, so a later attempt still sends the right old password.
            If lclsRequest.HasFailures Then
                Throw New SPFException(7229, lclsRequest.GetFailureException)
            End If

            'Set new password on server as successfully changed
            Me.SPFPassword = pstrNewPassword
        End Sub

        ''' <summary>
        ''' Extended to SaveUser Preferences
        ''' </summary>        
        Public Sub SaveUserPreferences()

            Dim lobjObjectDictionary As ObjectDictionary
            Dim lclsServerRequest As ServerRequest

            ' The user object goes in first, then any queued UoM display-set instructions, so all
            ' are sent in one InternalLoader request.
            lobjObjectDictionary = New ObjectDictionary(Me.IObject.SPFSession)
            lobjObjectDictionary.Add(Me.IObject)

            If Not (UOMDisplaySetItems Is Nothing) Then
                lobjObjectDictionary.AddRange(UOMDisplaySetItems)
                ' The queue is cleared before the request runs, so instructions from a failed save
                ' are not kept for another attempt.
                mobjUOMDisplayItems = Nothing
            End If

            lclsServerRequest = New ServerRequest(Me.IObject.SPFSession, "InternalLoader")
            ' The dictionary is serialised in the InternalLoader node output form, the same name
            ' as the request.
            lclsServerRequest.AddQueryElement(lobjObjectDictionary.GetNode(Collection.NodeOutputTypes.InternalLoader))

            lclsServerRequest.Execute()
            If lclsServerRequest.HasFailures Then
                ' Failures surface with the same error code 7229 used by ChangeUserPassword.
                Throw New SPFException(7229, lclsServerRequest.GetFailureException)
            End If
        End Sub

        ''' <summary>
        ''' Extended to Check wheather Password Has Expired
        ''' </summary>
        Public Function HasPasswordExpired() As Boolean
            ' A missing or empty last-update value means the password is reported as not expired.
            If Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFLastPasswordUpdate") Is Nothing OrElse Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFLastPasswordUpdate").DisplayValue Is Nothing OrElse Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFLastPasswordUpdate").DisplayValue = "" Then
                Return False
            End If

            Dim llngLastPasswordChanged As DateTime
            Dim llngDaysBeforePasswordExpires As Integer
            Dim lstrDisplayValue As String
            Dim lstrYear As String
            Dim lstrMonth As String
            Dim lstrDay As String
            Dim lstrHour As String
            Dim lstrMinute As String
            Dim lstrSecond As String
            Dim lstrMillisecond As String
            Dim lblnPasswordHasExpired As Boolean

            'This is in the format Year/Month/Date Hour:Minute:Second:Millisecond
            lstrDisplayValue = Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFLastPasswordUpdate").ToString
            ' Fixed offsets expect "yyyy/MM/dd HH:mm:ss:fff": year at characters 0-3, month 5-6,
            ' day 8-9, hour 11-12, minute 14-15, second 17-18, millisecond 20-22, with the
            ' separators skipped; a string shorter than 23 characters makes Substring throw.
            lstrYear = lstrDisplayValue.Substring(0, 4)
            lstrMonth = lstrDisplayValue.Substring(5, 2)
            lstrDay = lstrDisplayValue.Substring(8, 2)
            lstrHour = lstrDisplayValue.Substring(11, 2)
            lstrMinute = lstrDisplayValue.Substring(14, 2)
            lstrSecond = lstrDisplayValue.Substring(17, 2)
            lstrMillisecond = lstrDisplayValue.Substring(20, 3)

            ' The digit strings are converted implicitly to integers for the DateTime constructor;
            ' out-of-range parts such as month 13 throw.
            llngLastPasswordChanged = New DateTime(lstrYear, lstrMonth, lstrDay, lstrHour, lstrMinute, lstrSecond, lstrMillisecond, DateTimeKind.Unspecified)

            ' Zero, or a missing or empty SPFDaysBetweenPasswordChange, means passwords never
            ' expire.
            llngDaysBeforePasswordExpires = 0

            If Not Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFDaysBetweenPasswordChange") Is Nothing AndAlso Not Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFDaysBetweenPasswordChange").DisplayValue Is Nothing AndAlso Not Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFDaysBetweenPasswordChange").DisplayValue = "" Then
                ' The display text is converted implicitly to Integer, so non-numeric text throws.
                llngDaysBeforePasswordExpires = Me.IObject.Interfaces("ISPFLoginUser").Properties("SPFDaysBetweenPasswordChange").DisplayValue
            End If

            If llngDaysBeforePasswordExpires > 0 Then
                ' Example: with 90 days allowed, 90.5 elapsed days gives TotalDays above 90 and
                ' expiry; exactly 90 days does not, since the comparison is strict. Elapsed time
                ' is measured from local DateTime.Now against the parsed value.
                If (DateTime.Now - llngLastPasswordChanged).TotalDays > llngDaysBeforePasswordExpires Then
                    ' The value 1 converts to True.
                    lblnPasswordHasExpired = 1
                End If
            End If

            If lblnPasswordHasExpired Then
                Return True
            Else
                Return False
            End If
        End Function

    End Class
End Namespace
