Imports SPF
Imports SPF.Client
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model

''' <summary>
''' xUnit makes a new instance for each test, so each test gets its own fake server on a fresh port
''' and its own connection; Dispose stops that server.
''' </summary>
Public Class SPFClientTests
    Implements IDisposable

    ''' <summary>
    ''' The login reply gives a session ID, the user with an SQL limit of 200, one configuration
    ''' level, one role and one module, all checked by the session and request tests.
    ''' </summary>
    Private Const LoginReply As String =
        "<Reply><SessionID>S1</SessionID>" &
        "<Container><SPFLoginUser><IObject OBID=""U1"" UID=""U1"" Name=""alice"" TerminationDate="""" LastUpdatedDate=""2024/01/01-00:00:00""/>" &
        "<ISPFLoginUser SPFLoginName=""alice"" SPFMaximumSQLLimit=""200""/></SPFLoginUser></Container>" &
        "<QueryConfigs><ConfigurationQuery><Level OBID=""C1"" Name=""Plant1"" DomainUID=""PL""/></ConfigurationQuery></QueryConfigs>" &
        "<ConfigurationCreate/><Roles><SPFRole><IObject OBID=""R1"" UID=""R1"" Name=""Admin"" TerminationDate=""""/></SPFRole></Roles>" &
        "<AccessibleModules><Module ModuleID=""M1""/></AccessibleModules></Reply>"

    ''' <summary>
    ''' A pump with three interfaces; its Status attribute holds an entry UID and a name joined by a
    ''' colon, and carries a value record child.
    ''' </summary>
    Private Const PumpXml As String =
        "<Pump><IObject OBID=""P1"" UID=""PU1"" Name=""P-101"" Description=""Feed pump"" TerminationDate="""" LastUpdatedDate=""2024/02/01-10:00:00""/>" &
        "<ISPFFile SPFLocalFileName=""a.txt"" SPFFileDate=""2024/03/04-05:06:07"" Status=""e1Open:Open""><Status><Val DisplayName=""Opened"" CreationDate="""" CreationUser=""alice""/></Status></ISPFFile>" &
        "<IPump Rated=""True"" Stages=""3""/></Pump>"

    Private ReadOnly mobjServer As FakeServer
    Private ReadOnly mobjConnection As New SPFConnection

    Public Sub New()
        mobjServer = New FakeServer(AddressOf Answer)
        mobjConnection.Servers.Add("Test", "127.0.0.1:" & mobjServer.Port, "spf")
        ' Selects the only server, the one on the fake server's port.
        mobjConnection.Servers.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Replies by the Method element of each query; any method not listed gets an empty Reply, so
    ''' calls a test does not care about still get a well-formed answer.
    ''' </summary>
    Private Function Answer(ByVal pnodQuery As XmlElement) As String
        Select Case pnodQuery.SelectSingleNode("Method").InnerText
            Case "Login"
                Return LoginReply
            Case "GetScopedBysForIDefs"
                Return "<Reply><IDefs><IDef UID=""ISPFFile"" DAs=""File""><SBy UID=""SPFFileDate"" TUID=""DateTimeType"" DAs=""File date"" SUID=""spfdatetime"" IUID=""ISPFFile"" REQD=""True""/></IDef></IDefs></Reply>"
            Case "GetClassDefsWithTheirDomain"
                Return "<Reply><Item ClassDefUID=""Pump"" DomainUID=""PL""/></Reply>"
            Case "GetObjByOBID"
                Return "<Reply><Container>" & PumpXml.Replace("P-101", "P-102") & "</Container></Reply>"
            Case Else
                Return "<Reply/>"
        End Select
    End Function

    Private Function LogIn() As SPFSession
        Return mobjConnection.Login("alice", "secret", "", "", "", "", True, "host1", "false")
    End Function

    Private Function LoadPump(ByVal pobjSession As SPFSession) As IObject
        Dim objDoc As New XmlDocument
        objDoc.LoadXml(PumpXml)
        ' The pump is built from the constant's XML on the client side, without asking the server.
        Return pobjSession.InstantiateObject(objDoc.DocumentElement)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mobjServer.Dispose()
    End Sub

    <Fact>
    Public Sub LoginSendsTheHashedPasswordAndBuildsTheSessionFromTheReply()
        Dim objSession As SPFSession = LogIn()

        Dim nodLogin As XmlElement = mobjServer.LastRequest("Login")
        Assert.Equal("alice", nodLogin.SelectSingleNode("UserName").InnerText)
        ' The password must arrive hashed by the same utility, not as plain text.
        Assert.Equal(SPF.Utilities.SecurityUtilities.CreateHashFromPassword("secret"), nodLogin.SelectSingleNode("Password").InnerText)
        Assert.Equal("host1", nodLogin.SelectSingleNode("HostName").InnerText)
        ' No Domain element is sent for this login.
        Assert.Null(nodLogin.SelectSingleNode("Domain"))
        Assert.Equal("S1", objSession.SessionID)
        Assert.Equal("alice", objSession.User.SPFLoginName)
        ' The new session becomes the connection's selected session.
        Assert.Same(objSession, mobjConnection.Sessions.SelectedItem)
        Assert.Equal({"M1"}, objSession.AccessibleModules.ToArray)
        ' The session asked for the scopes of the basic interfaces right after the login.
        Assert.Equal("spfdatetime", objSession.PropertiesScopedByUID("SPFFileDate"))
    End Sub

    <Fact>
    Public Sub RefusedLoginThrowsTheServersMessage()
        ' An Exception element in the reply, with number n and message m, is expected to become a
        ' LoadException that carries both.
        mobjServer.Answer = Function(q) "<Reply><Exception n=""7"" m=""Invalid username or password""/></Reply>"
        Dim objError As LoadException = Assert.Throws(Of LoadException)(Function() LogIn())
        Assert.Equal(7, objError.Number)
        Assert.Contains("Invalid username or password", objError.Message)
        ' A refused login must leave no session behind.
        Assert.Equal(0, mobjConnection.Sessions.Count)
    End Sub

    <Fact>
    Public Sub ServerRequestWritesTheSessionInfoBeforeTheQueryElements()
        Dim objRequest As New ServerRequest(LogIn(), "GetObjByOBID")
        objRequest.AddQueryElement("OBID", "P1")

        Dim nodQuery As XmlElement = objRequest.Request.DocumentElement
        ' Method comes first, then SessionInfo, then the query elements in the order they were
        ' added.
        Assert.Equal({"Method", "SessionInfo", "OBID"}, nodQuery.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name).ToArray)
        Assert.Equal("GetObjByOBID", objRequest.ServerAPI)
        Dim nodInfo As XmlNode = nodQuery.SelectSingleNode("SessionInfo")
        Assert.Equal("S1", nodInfo.SelectSingleNode("SessionID").InnerText)
        ' SessionInfo repeats what the login reply gave: level C1, role R1 and SQL limit 200,
        ' while the host name comes from the login call.
        Assert.Equal("C1", nodInfo.SelectSingleNode("ConfigurationQuery/Level/@OBID").Value)
        Assert.Equal("R1", nodInfo.SelectSingleNode("Roles/Object/@OBID").Value)
        Assert.Equal("host1", nodInfo.SelectSingleNode("ClientMachineName").InnerText)
        Assert.Equal("VBCLIENT", nodInfo.SelectSingleNode("CalledFrom").InnerText)
        Assert.Equal("alice", nodInfo.SelectSingleNode("UserName").InnerText)
        Assert.Equal("200", nodInfo.SelectSingleNode("CMaxSQLLimit").InnerText)
        Assert.Equal("DatabaseDefault", nodInfo.SelectSingleNode("CaseSensitivity").InnerText)

        objRequest.Execute()
        ' The GetObjByOBID reply renames the pump to P-102, which shows that GetItems reads the
        ' server's reply and not the request.
        Assert.Equal("P1", mobjServer.LastRequest("GetObjByOBID").SelectSingleNode("OBID").InnerText)
        Assert.Equal("P-102", objRequest.GetItems().Item(0).Name)
    End Sub

    <Fact>
    Public Sub ServerFaultBecomesAServerException()
        Dim objRequest As New ServerRequest(LogIn(), "Query")
        ' The fake server turns this reply into a 500 SOAP fault, which Execute is expected to
        ' raise as SPFServerException with the fault text.
        mobjServer.Answer = Function(q) "<Fault>Query failed"
        Dim objError As SPFServerException = Assert.Throws(Of SPFServerException)(Sub() objRequest.Execute())
        Assert.Contains("Query failed", objError.Message)
    End Sub

    <Fact>
    Public Sub ObjectIsReadFromTheServerXmlAndWrittenBack()
        Dim objPump As IObject = LoadPump(LogIn())

        Assert.Equal("Pump", objPump.ClassDefinitionUID)
        Assert.Equal("P1", objPump.OBID)
        Assert.Equal("P-101", objPump.Name)
        Assert.False(objPump.IsTerminated)
        ' Property values are reached by interface name and then by property name.
        Assert.Equal("a.txt", objPump.Interfaces("ISPFFile").Properties("SPFLocalFileName").ToString)

        Dim nodPump As XmlElement = CType(objPump.GetNode(), XmlElement)
        ' GetNode writes the interfaces back in the order they were read.
        Assert.Equal({"IObject", "ISPFFile", "IPump"}, nodPump.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name).ToArray)
        Assert.Equal("P1", nodPump.SelectSingleNode("IObject/@OBID").Value)
        Assert.Equal("e1Open:Open", nodPump.SelectSingleNode("ISPFFile/@Status").Value)
        Assert.Equal("3", nodPump.SelectSingleNode("IPump/@Stages").Value)

        ' A created object is written without the server's identity and dates.
        objPump.Status = ObjectStatus.Created
        nodPump = CType(objPump.GetNode(), XmlElement)
        ' For a created object OBID and LastUpdatedDate are left out, but the UID is kept.
        Assert.Null(nodPump.SelectSingleNode("IObject/@OBID"))
        Assert.Null(nodPump.SelectSingleNode("IObject/@LastUpdatedDate"))
        Assert.Equal("PU1", nodPump.SelectSingleNode("IObject/@UID").Value)
    End Sub

    <Fact>
    Public Sub RefreshDropsTheInterfacesAndPropertiesTheServerNoLongerSends()
        Dim objPump As IObject = LoadPump(LogIn())
        ' Rated is added on the client side so the refresh has a property to drop.
        objPump.Interfaces("IPump").Properties.Add("Rated", ScopedByTypes.Boolean)
        Dim objDoc As New XmlDocument
        objDoc.LoadXml("<Pump><IObject OBID=""P1"" Name=""P-101"" TerminationDate="""" LastUpdatedDate=""2024/02/01-10:00:00""/><IPump Stages=""4""/></Pump>")

        ' The element has no ISPFFile and only Stages under IPump, so Refresh is expected to drop
        ' the rest and change Stages from 3 to 4.
        objPump.Refresh(objDoc.DocumentElement, Nothing)

        Assert.False(objPump.Interfaces.Contains("ISPFFile"))
        Assert.False(objPump.Interfaces("IPump").Properties.Contains("Rated"))
        Assert.Equal(4, objPump.Interfaces("IPump").Properties("Stages").ToInteger)
    End Sub

    <Fact>
    Public Sub PropertiesAreSetAndReadWithTheirDisplayStrings()
        Dim objPump As IObject = LoadPump(LogIn())
        Dim objFile As IInterface = objPump.Interfaces("ISPFFile")
        Dim objChanged As New List(Of String)
        ' AttributeValueChanged is expected once for each SetValue, which the list of names at the
        ' end checks in order.
        AddHandler objPump.AttributeValueChanged, Sub(a) objChanged.Add(a.Name)

        ' An enum keeps its entry UID; the display string is its value record's display name.
        Dim objStatus As [Property] = objFile.Properties("Status")
        objStatus.ScopedBy = ScopedByTypes.Enum
        Assert.Equal("Opened", objStatus.ToDisplayString)
        ' The internal string is the part before the colon, while the display string comes from
        ' the value record's DisplayName, Opened, not from the text after the colon.
        Assert.Equal("e1Open", objStatus.ToInternalString)
        objStatus.SetValue("e1Closed:Closed")
        ' After a new value of the same shape, DisplayValue is the text after the colon, Closed.
        Assert.Equal("Closed", objStatus.DisplayValue)

        ' Adding a property that already exists as an attribute reads its value from the element,
        ' parsing the server date text into ServerDate.
        Dim objDate As [Property] = objFile.Properties.Add("SPFFileDate", ScopedByTypes.Date)
        Assert.Equal(New Date(2024, 3, 4, 5, 6, 7), objDate.ToDate.ServerDate)
        Assert.Equal(objDate.ToDate.ToDateTimeDisplayString, objDate.ToDisplayString)
        objDate.SetValue(SPFDate.CreateServer(New Date(2025, 1, 2)))
        ' ToString writes the date in the server's format, ending with milliseconds.
        Assert.Equal("2025/01/02-00:00:00:000", objDate.ToString)

        Dim objRated As [Property] = objPump.Interfaces("IPump").Properties.Add("Rated", ScopedByTypes.Boolean)
        objRated.SetValue(False)
        ' A Boolean false is written as the text False, and Value gives back a Boolean.
        Assert.Equal("False", objRated.ToString)
        Assert.False(CBool(objRated.Value))
        ' Setting a Double on a property read as 3 gives the string 2.5.
        objPump.Interfaces("IPump").Properties("Stages").SetValue(2.5)
        Assert.Equal("2.5", objPump.Interfaces("IPump").Properties("Stages").ToString)

        Assert.Equal({"Status", "SPFFileDate", "Rated", "Stages"}, objChanged.ToArray)
        ' A missing property gives an empty string and is not added to the properties, as the
        ' Contains check confirms.
        Assert.Equal("", CType(objFile, InterfaceBase).GetPropertyStringOrBlank("Missing"))
        Assert.False(objFile.Properties.Contains("Missing"))
    End Sub

    <Fact>
    Public Sub InterfaceDictionaryCreatesTheTypedWrapper()
        Dim objPump As IObject = LoadPump(LogIn())

        ' Known interface names get their typed wrappers and other names the default wrapper,
        ' while IObject is the object itself.
        Assert.IsType(Of ISPFFile)(objPump.Interfaces("ISPFFile"))
        Assert.IsType(Of InterfaceDefault)(objPump.Interfaces("IPump"))
        Assert.Same(objPump, objPump.Interfaces("IObject"))
        ' Item with False does not create a missing interface, whereas Add does, and the IRel
        ' wrapper points back to its object.
        Assert.Null(objPump.Interfaces.Item("IRel", False))
        Dim objRel As IInterface = objPump.Interfaces.Add("IRel")
        Assert.IsType(Of IRel)(objRel)
        Assert.Same(objPump, CType(objRel, IRel).IObject)
        ' Four: the three interfaces read from the XML plus the added IRel.
        Assert.Equal(4, objPump.Interfaces.Count)
    End Sub

    <Fact>
    Public Sub ALoadedRelationshipIsExpandedFromEitherEnd()
        Dim objSession As SPFSession = LogIn()
        Dim objPump As IObject = LoadPump(objSession)
        Dim objDoc As New XmlDocument
        objDoc.LoadXml("<Motor><IObject OBID=""M1"" UID=""MU1"" Name=""M-1"" TerminationDate=""""/></Motor>")
        Dim objMotor As IObject = objSession.InstantiateObject(objDoc.DocumentElement)
        objDoc.LoadXml("<Rel><IObject OBID=""REL1"" UID=""RU1"" TerminationDate=""""/><IRel DefUID=""PumpMotor"" OBID1=""P1"" UID1=""PU1"" OBID2=""M1"" UID2=""MU1""/></Rel>")
        ' The Rel element's IRel ends name the pump and the motor loaded above by their OBIDs and
        ' UIDs.
        Dim objRel As IRel = objSession.InstantiateObject(objDoc.DocumentElement)

        ' From the pump's end-1 relationships, PumpMotor leads to the motor at end 2; from the
        ' motor's end-2 relationships it leads back to the pump at end 1.
        Assert.Same(objMotor, objPump.GetEnd1Relationships.GetRels("PumpMotor", ExpandRelationSource.Client).GetEnd2s.Item(0))
        Assert.Same(objPump, objMotor.GetEnd2Relationships.GetRel("PumpMotor", ExpandRelationSource.Client).GetEnd1)
        ' With * as the definition, the relationship is found by the UID of its other end.
        Assert.Same(objRel, objPump.GetEnd1Relationships.GetRel("*", "MU1"))
        ' An unknown definition gives an empty list rather than Nothing.
        Assert.Equal(0, objPump.GetEnd1Relationships.GetRels("Other", ExpandRelationSource.Client).Count)
    End Sub

    <Fact>
    Public Sub LogOnAndErrorFormsLoadTheirDesignerResources()
        Dim objClient As New SPFWindowsClient With {.SPFConnection = mobjConnection}
        Using objLogOn As New SPF.Client.Forms.UserLogin(objClient)
            Assert.Equal("Log On", objLogOn.Text)
            ' The log-on form shows the selected server's name as its host name.
            Assert.Equal("Test", objLogOn.Hostname)
            Assert.Equal("*"c, objLogOn.txtPassword.PasswordChar)
        End Using

        ' The error dialog is modal: read it and close it once it is idle on screen.
        Dim strShown As String = Nothing
        Dim objClose As EventHandler =
            Sub(s, e)
                For Each objForm As ExceptionDialog In System.Windows.Forms.Application.OpenForms.OfType(Of ExceptionDialog).ToList
                    Dim objImage As System.Windows.Forms.PictureBox = CType(objForm.Controls.Find("picErrorImage", True)(0), System.Windows.Forms.PictureBox)
                    ' Records the dialog's title and the width of its error image before closing
                    ' it.
                    strShown = objForm.Text & " " & objImage.Image.Width
                    objForm.Close()
                Next
            End Sub
        AddHandler System.Windows.Forms.Application.Idle, objClose
        ' ShowException does not return while the modal dialog is open; the Idle handler closes it
        ' from inside that loop.
        ExceptionDialog.ShowException(New SPFException(7229, New InvalidOperationException("inner")), Nothing)
        RemoveHandler System.Windows.Forms.Application.Idle, objClose
        ' The title Error and an image 32 pixels wide show that the designer resources were
        ' loaded.
        Assert.Equal("Error 32", strShown)
    End Sub

    <Fact>
    Public Sub CommitSendsCreatedAndUpdatedObjectsApart()
        Dim objSession As SPFSession = LogIn()
        Dim objPump As IObject = LoadPump(objSession)
        ' CreateObject makes a new pump that the server does not have yet, next to the loaded one.
        Dim objNew As IObject = Schema.Utilities.CreateObject(objSession, "Pump", "P-200", "New pump")
        Dim objDictionary As New ObjectDictionary(objSession)
        objDictionary.Add(objPump)
        objDictionary.Add(objNew)

        ' Commit is expected to send one WizardProcessor request whose container holds the new
        ' pump under CreatesAndInstructionsOnly and the loaded pump under UpdatesOnly.
        objDictionary.Commit()

        Dim nodContainer As XmlNode = mobjServer.LastRequest("WizardProcessor").SelectSingleNode("Container")
        Assert.Equal("P-200", nodContainer.SelectSingleNode("Container[@CreatesAndInstructionsOnly='True']/Pump/IObject/@Name").Value)
        Assert.Equal("P1", nodContainer.SelectSingleNode("Container[@UpdatesOnly='True']/Pump/IObject/@OBID").Value)
    End Sub

    <Fact>
    Public Sub TheLatestValueOfAConsolidatedSetComesFromTheLastUpdatedObject()
        Dim objSession As SPFSession = LogIn()
        Dim objDoc As New XmlDocument
        ' A second pump with its own identity, a name that sorts first, a later LastUpdatedDate
        ' and Stages 5.
        objDoc.LoadXml(PumpXml.Replace("P1", "P2").Replace("PU1", "PU2").Replace("P-101", "A-100").Replace("2024/02/01", "2024/05/01").Replace("Stages=""3""", "Stages=""5"""))
        Dim objDictionary As New ObjectDictionary(objSession)
        objDictionary.Add(LoadPump(objSession))
        objDictionary.Add(objSession.InstantiateObject(objDoc.DocumentElement))
        ' Sorting by name puts A-100 first.
        objDictionary.Sort("IObject", "Name")

        ' Stages is expected from the pump updated last, so the value is 5, and the result is
        ' marked with a yellow back colour.
        Dim objLatest As SPF.SmartComponentModel.ISmartAttribute = objDictionary.GetLatestPropertyValueForConsolidatedSet("Stages")

        Assert.Equal("5", objLatest.DisplayValue)
        Assert.Equal(Drawing.Color.Yellow, objLatest.BackColor)
        ' The dictionary is sorted back by name.
        Assert.Equal("A-100", objDictionary.Item(0).Name)
    End Sub

    <Fact>
    Public Sub ACompareResultsAttributesAreEnumeratedAsSmartAttributes()
        Dim objDoc As New XmlDocument
        objDoc.LoadXml("<Property Name=""Stages"" Value1=""3"" Value2=""4""/>")
        Dim objEnumerator As SPF.SmartComponentModel.ISmartAttributeEnumerator = New ComparePropertiesResult(objDoc.DocumentElement, Nothing).Attributes.GetEnumerator()
        Dim lstAttributes As New List(Of String)
        While objEnumerator.MoveNext()
            lstAttributes.Add(objEnumerator.Attribute.DisplayName & "=" & objEnumerator.Attribute.DisplayValue)
        End While
        Assert.Equal({"Name=Stages", "Value1=3", "Value2=4"}, lstAttributes)
    End Sub

End Class
