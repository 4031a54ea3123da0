' Models a report view definition on the client. It loads the definition's column details and
' picklists from the server, can lay the column settings of a saved adhoc report over them, and
' turns them into an adhoc report request. The adhoc-report constructor calls GetViewDefDetails
' first. It then matches each saved report detail to a loaded column by edge and property name and
' copies the display, sort, prompt and criteria settings across. BuildReportQuery walks the loaded
' columns to write the REPORTDETAILS XML and, on the way, records whether any column is output and
' whether any is a date-time column; ExecuteReport reads those flags only after calling it. Output
' options such as the CSV delimiters live in the property bag, and their getters fall back to
' defaults when the stored text is empty.
Imports SPF.Client.Global.Constants
Imports SPF.Client.Resources
Imports SPF.Client.Schema.Collection
Namespace Schema.Interface

    Public Class IViewDef
        Inherits SPF.Client.Schema.Model.InterfaceBase

        ''' <summary>
        ''' Column details of the view definition, loaded from the server by GetViewDefDetails.
        ''' BuildReportQuery reads this field directly, so it must already be filled by the
        ''' adhoc-report constructor or the ViewDefDetails getter before a report is built.
        ''' </summary>
        Private mobjViewDefDetails As IViewDefDetailCollection
        ''' <summary>
        ''' PICKLISTS element from the most recent GetViewDefDetails reply; details read it through
        ''' their view definition reference in GetPicklist.
        ''' </summary>
        Private mnodPickLists As System.Xml.XmlNode
        ''' <summary>
        ''' Set by BuildReportQuery when any column has the DATETIMETYPE type. Nothing here resets
        ''' it, so once True it stays True for this object.
        ''' </summary>
        Private mblnIsClientTimeZoneInfoRequired As Boolean = False
        ''' <summary>
        ''' Recomputed on each BuildReportQuery call; ExecuteReport throws when it is still False
        ''' afterwards.
        ''' </summary>
        Private mblnIsAnyReportItemsChecked As Boolean = False

        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IViewDef", pobjParent)
        End Sub

        ''' <summary>
        ''' Builds the object from a saved adhoc report. Only SPFAdhocReport and
        ''' SPFBackgroundAdhocReport objects are applied; for any other class the details stay
        ''' unloaded and the properties untouched, so ViewDefDetails loads them lazily later.
        ''' </summary>
        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase, ByVal pobjSPFAdhocReport As IObject)
            MyBase.New("ISPFAdhocReport", pobjParent)

            If pobjSPFAdhocReport.ClassDefinitionUID = "SPFAdhocReport" OrElse pobjSPFAdhocReport.ClassDefinitionUID = "SPFBackgroundAdhocReport" Then
                ' Loads the full column list first, because the saved report details are merged
                ' into these columns rather than added as new ones.
                Me.mobjViewDefDetails = Me.GetViewDefDetails
                Me.SavedViewDefName = pobjSPFAdhocReport.Name
                Me.SavedViewDefDesc = pobjSPFAdhocReport.Description

                ' IsDefined guards the Parse below. Stored text that is not an OutputTypes name
                ' after upper-casing leaves OutputTo at its getter default instead of throwing.
                If [Enum].IsDefined(GetType(OutputTypes), pobjSPFAdhocReport.Interfaces("ISPFAdhocReport").Properties("SPFReportOutputTo").DisplayValue.ToUpper) Then
                    Me.OutputTo = CType([Enum].Parse(GetType(OutputTypes), pobjSPFAdhocReport.Interfaces("ISPFAdhocReport").Properties("SPFReportOutputTo").DisplayValue.ToUpper), OutputTypes)
                End If

                Me.SelectedXLTemplate = pobjSPFAdhocReport.Interfaces("ISPFAdhocReport").Properties("SPFReportSelectedTemplate").DisplayValue

                ' CSV settings are read only from reports that carry the CSV interface; otherwise
                ' the delimiter and format getters keep returning their defaults.
                If pobjSPFAdhocReport.Interfaces.Contains("ISPFAdhocCSVReport") Then
                    With pobjSPFAdhocReport.Interfaces("ISPFAdhocCSVReport")
                        Me.PropertiesDelimiter = .Properties("SPFPropertiesDelimiter").DisplayValue
                        Me.UOMValueDelimiter = .Properties("SPFUOMValueDelimiter").DisplayValue
                        ' Keeps only the text before the first colon of the property's string
                        ' form; text without a colon is kept whole.
                        Me.DateTimeFormat = .Properties("SPFReportDateTimeFormat").ToString.Split(":"c)(0)
                        Me.EncodingFormat = .Properties("SPFReportCharacterEncoding").DisplayValue
                        Me.SplitUOM = .Properties("SPFSplitUOM").ToBoolean
                    End With
                End If

                ' Each saved report detail is matched to a loaded column with the same edge
                ' definition and property name. Saved details with no matching column are ignored,
                ' and columns with no saved detail keep their server values.
                For Each lobjObj As IObject In pobjSPFAdhocReport.GetEnd1Relationships.GetRels("SPFReportReportDetail").GetEnd2s
                    Dim mstrEdgeDef As String = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetEdge").DisplayValue
                    Dim mstrPropName As String = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetName").DisplayValue

                    For Each lobjVDetail As IObject In Me.mobjViewDefDetails
                        Dim mobjViewDetail As IViewDefDetail = DirectCast(lobjVDetail.Interfaces("IViewDefDetail"), IViewDefDetail)

                        If mobjViewDetail.EdgeDefName = mstrEdgeDef AndAlso mobjViewDetail.PropertyName = mstrPropName Then
                            mobjViewDetail.DisplayAs = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetDisplayAs").DisplayValue
                            mobjViewDetail.DisplayIndicator = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetOutput").DisplayValue.ToUpper = "TRUE"
                            Dim rptSortOrderSequence = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetSortOrder").DisplayValue
                            ' Empty sort order text becomes 0; any other text goes through CInt,
                            ' which throws if the text is not numeric.
                            If String.IsNullOrEmpty(rptSortOrderSequence) Then
                                mobjViewDetail.SortSequence = 0
                            Else
                                mobjViewDetail.SortSequence = CInt(rptSortOrderSequence)
                            End If

                            mobjViewDetail.Prompt = lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetPrompt").DisplayValue.ToUpper = "TRUE"
                            ' Sort direction is stored as one of two resource strings.
                            ' BuildReportQuery compares SortType against the same two strings to
                            ' write the asc attribute, so both places must use matching resource
                            ' numbers.
                            If lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetSortAscending").DisplayValue.ToUpper = "TRUE" Then
                                mobjViewDetail.SortType = SPFResources.GetString(7647)
                            Else
                                mobjViewDetail.SortType = SPFResources.GetString(7646)
                            End If

                            ' The column position is written straight onto the underlying
                            ' IViewDefDetail property because the collection sort after the loop
                            ' orders by SPFRptDetColumn.
                            If lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetColumn").DisplayValue <> "" Then
                                mobjViewDetail.IObject.Interfaces("IViewDefDetail").Properties("SPFRptDetColumn").SetValue(lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetColumn").DisplayValue)
                            End If

                            If lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetCriteria").DisplayValue IsNot Nothing AndAlso lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetCriteria").DisplayValue.Length > 0 Then
                                ' Criteria are rebuilt as new, locally created ViewDefCrit objects
                                ' and appended to the column's Criteria collection.
                                For Each objDetail As String In Me.SplitReportDetailCriteria(lobjObj.Interfaces("ISPFReportDetail").Properties("SPFRptDetCriteria").DisplayValue)
                                    ' For example, "=|a,b||AND" splits into "=", "a,b", "" and
                                    ' "AND".
                                    Dim arrSPFRptDetCriteria As String() = objDetail.Split("|"c)
                                    'arrSPFRptDetCriteria(0) Oper e.g. contains
                                    'arrSPFRptDetCriteria(1) InputCriteria
                                    'arrSPFRptDetCriteria(2) InputCriteria 2 if exists e.g. between 20 and 100
                                    'arrSPFRptDetCriteria(3) AndOr indicator e.g. and or ||

                                    Dim objEmptyObject As IObject = Utilities.CreateObjectLocally(Me.IObject.SPFSession, "ViewDefCrit", "", "")

                                    Dim mobjViewDetailCrit As IViewDefDetCrit = DirectCast(objEmptyObject.Interfaces("IViewDefDetCrit"), IViewDefDetCrit)

                                    mobjViewDetailCrit.Operator = arrSPFRptDetCriteria(0)
                                    ' Single quotes are stripped here because BuildReportQuery
                                    ' adds quotes only when the value does not already start with
                                    ' one; 'abc' is stored as abc and later sent as 'abc'.
                                    mobjViewDetailCrit.InputCriteria = arrSPFRptDetCriteria(1).Replace("'", "")

                                    ' A second value is appended after a space, so the values "20"
                                    ' and "100" give the input text "20 100".
                                    If arrSPFRptDetCriteria(2).Length > 0 Then
                                        mobjViewDetailCrit.InputCriteria &= " " & arrSPFRptDetCriteria(2)
                                    End If

                                    ' The AND test runs after the OR test, so text containing both
                                    ' ends as AND. Text containing neither leaves AndOr at the
                                    ' value the new object was created with.
                                    If arrSPFRptDetCriteria(3).ToUpper.IndexOf("OR") > -1 Then
                                        mobjViewDetailCrit.AndOr = "Or"
                                    End If
                                    If arrSPFRptDetCriteria(3).ToUpper.IndexOf("AND") > -1 Then
                                        mobjViewDetailCrit.AndOr = "AND"
                                    End If

                                    mobjViewDetail.Criteria.Add(mobjViewDetailCrit)

                                Next
                            End If

                            ' Stops at the first matching column, so when several columns share an
                            ' edge and property pair only the earliest one is updated.
                            Exit For
                        End If
                    Next

                    mstrEdgeDef = ""
                    mstrPropName = ""
                Next

                ' Reorders the columns by their column position once all the saved values are
                ' applied.
                Me.mobjViewDefDetails.Sort("IViewDefDetail", "SPFRptDetColumn")

            End If
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        ''' <summary>
        ''' Splits saved criteria text into one string per criterion. A criterion ends at the first
        ''' comma after its "||", so commas in the values stay inside it. For example,
        ''' "=|a,b||AND,&gt;|7||" gives "=|a,b||AND" and "&gt;|7||". The result is empty when the
        ''' text has no "||", and any text after the last comma that has no "||" is dropped.
        ''' </summary>
        Private Function SplitReportDetailCriteria(ByVal pstrSPFRptDetCriteria As String) As String()
            Dim larrCriteria As String() = New String() {}
            Dim liCriteriaCount As Integer = 0
            Dim llngIdx As Integer = 0
            Dim llngIdxHld As Integer = 0

            Do While True
                ' Searches for the next "||" from the start of the current criterion; when none is
                ' found the split is complete.
                Dim lintCriteriaOnePosition As Integer = pstrSPFRptDetCriteria.IndexOf("||", llngIdx)
                If lintCriteriaOnePosition = -1 Then
                    Exit Do
                End If

                ' The comma search begins at the "||", so commas inside the values before it do
                ' not end the criterion.
                Dim lintCriteriaTwoPosition As Integer = pstrSPFRptDetCriteria.IndexOf(","c, lintCriteriaOnePosition)
                Dim lstrCriteria As String
                If lintCriteriaTwoPosition = -1 Then
                    ' With no comma after the "||", the rest of the text is the final criterion.
                    lstrCriteria = pstrSPFRptDetCriteria.Substring(llngIdx)
                Else
                    lstrCriteria = pstrSPFRptDetCriteria.Substring(llngIdx, (lintCriteriaTwoPosition - llngIdx))
                End If
                ' Grows the result by one slot per criterion; liCriteriaCount is the index of the
                ' slot being filled.
                Array.Resize(larrCriteria, (liCriteriaCount + 1))
                larrCriteria.SetValue(lstrCriteria, liCriteriaCount)
                'Next two lines are in this structure to handle if using extended criteria by operator
                If lintCriteriaTwoPosition = -1 Then
                    Exit Do
                End If
                liCriteriaCount = (liCriteriaCount + 1)
                ' The next criterion starts just after the comma. After a trailing comma this
                ' equals the text length, where IndexOf finds no "||" and the loop ends.
                llngIdxHld = (lintCriteriaTwoPosition + 1)
                llngIdx = llngIdxHld
            Loop
            Return larrCriteria
        End Function

        ''' <summary>
        ''' Stored as the Boolean's text and read back through ToBoolean, so a value set by the
        ''' constructor round-trips as True or False.
        ''' </summary>
        Public Overridable Property SplitUOM As Boolean
            Get
                Return Properties("SPFSplitUOM").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("SPFSplitUOM").SetValue(value.ToString)
            End Set
        End Property

        Public Overridable Property IsComparisonViewDef As Boolean
            Get
                Return Properties("IsComparisonViewDef").ToBoolean
            End Get
            Set(value As Boolean)
                Properties("IsComparisonViewDef").SetValue(value.ToString)
            End Set
        End Property

        Public Overridable Property GraphDefnUID As String
            Get
                Return Properties("GraphDefnUID").ToDisplayString()
            End Get
            Set(value As String)
                Properties("GraphDefnUID").SetValue(value)
            End Set
        End Property

        Public Property SavedViewDefName As String
            Get
                Return Properties("SavedViewDefName").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("SavedViewDefName").SetValue(value)
            End Set
        End Property
        Public Property SavedViewDefDesc As String
            Get
                Return Properties("SavedViewDefDesc").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("SavedViewDefDesc").SetValue(value)
            End Set
        End Property
        ''' <summary>
        ''' Nothing in the stored text means LISTVIEW; otherwise the upper-cased text is parsed, and
        ''' text that is not an OutputTypes name makes Enum.Parse throw. The setter stores the enum
        ''' name, so values set here always parse back.
        ''' </summary>
        Public Property OutputTo As OutputTypes
            Get
                If Properties("OutputTo").ToDisplayString Is Nothing Then
                    Return CType([Enum].Parse(GetType(OutputTypes), "LISTVIEW".ToUpper), OutputTypes)
                Else
                    Return CType([Enum].Parse(GetType(OutputTypes), Properties("OutputTo").ToDisplayString.ToUpper), OutputTypes)
                End If
            End Get
            Set(ByVal value As OutputTypes)
                Properties("OutputTo").SetValue(value.ToString)
            End Set
        End Property
        Public Property SelectedXLTemplate As String
            Get
                Return Properties("SelectedXLTemplate").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("SelectedXLTemplate").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Empty or missing text falls back to a comma, so setting an empty string brings back the
        ''' default.
        ''' </summary>
        Public Property PropertiesDelimiter As String
            Get
                Dim lstrPropertiesDelimiter As String = ","
                If Not String.IsNullOrEmpty(Properties("PropertiesDelimiter").ToDisplayString) Then
                    lstrPropertiesDelimiter = Properties("PropertiesDelimiter").ToDisplayString
                End If
                Return lstrPropertiesDelimiter
            End Get
            Set(ByVal value As String)
                Properties("PropertiesDelimiter").SetValue(value)
            End Set
        End Property
        ''' <summary>
        ''' Falls back to a single space when nothing is stored.
        ''' </summary>
        Public Property UOMValueDelimiter As String
            Get
                Dim lstrUOMValueDelimiter As String = " "
                If Not String.IsNullOrEmpty(Properties("UOMValueDelimiter").ToDisplayString) Then
                    lstrUOMValueDelimiter = Properties("UOMValueDelimiter").ToDisplayString
                End If
                Return lstrUOMValueDelimiter
            End Get
            Set(ByVal value As String)
                Properties("UOMValueDelimiter").SetValue(value)
            End Set
        End Property
        ''' <summary>
        ''' Falls back to the iso-8859-15 encoding name when nothing is stored; ExecuteReport passes
        ''' the value to the server as text.
        ''' </summary>
        Public Property EncodingFormat As String
            Get
                Dim lstrEncodingFormat As String = "iso-8859-15" 'default
                If Not String.IsNullOrEmpty(Properties("EncodingFormat").ToDisplayString) Then
                    lstrEncodingFormat = Properties("EncodingFormat").ToDisplayString
                End If
                Return lstrEncodingFormat
            End Get
            Set(ByVal value As String)
                Properties("EncodingFormat").SetValue(value)
            End Set
        End Property
        ''' <summary>
        ''' Reads DisplayValue rather than ToDisplayString, and returns the fixed default format
        ''' string when that value is empty.
        ''' </summary>
        Public Property DateTimeFormat As String
            Get
                Dim ldatFormat As String = "e1DTdd-MM-yyyy"
                If Not String.IsNullOrEmpty(Properties("DateTimeFormat").DisplayValue) Then
                    ldatFormat = Properties("DateTimeFormat").DisplayValue
                End If
                Return ldatFormat
            End Get
            Set(ByVal value As String)
                Properties("DateTimeFormat").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Replaced on each GetViewDefDetails call. It is Nothing when the reply had no PICKLISTS
        ''' element, and GetPicklist treats that as having no picklist.
        ''' </summary>
        Public Property PicklistNode() As System.Xml.XmlNode
            Get
                Return mnodPickLists
            End Get
            Set(ByVal value As System.Xml.XmlNode)
                mnodPickLists = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the details from the server on first read. The setter ignores Nothing, so once
        ''' loaded the collection can be replaced but not cleared through this property.
        ''' </summary>
        Public Property ViewDefDetails As IViewDefDetailCollection
            Get
                If Me.mobjViewDefDetails Is Nothing Then
                    Me.mobjViewDefDetails = Me.GetViewDefDetails
                End If
                Return mobjViewDefDetails
            End Get
            Set(ByVal value As IViewDefDetailCollection)
                If Not value Is Nothing Then
                    mobjViewDefDetails = value
                End If
            End Set
        End Property

        Public ReadOnly Property IsClientTimeZoneInfoRequired As Boolean
            Get
                Return mblnIsClientTimeZoneInfoRequired
            End Get
        End Property

        ''' <summary>
        ''' Asks the server for the view definition's details with a GetViewDefDetailsForReport
        ''' request and returns them as a new collection. It also refreshes PicklistNode and loads
        ''' the reply's ViewAndRel container into the session.
        ''' </summary>
        Public Function GetViewDefDetails() As IViewDefDetailCollection
            Dim lobjServerRequest As New SPF.Client.Administration.ServerRequest(Me.GetClass.SPFSession, "GetViewDefDetailsForReport")
            'v6.0 Retrieve the FromReportInfoVia RelationShip to get the real ViewDef as the Hidden Adhoc ViewDef is created by newly
            If Me.IObject.GetEnd1Relationships.GetRel("SPFAdhocReportViewDef", SPF.Client.Schema.Collection.ExpandRelationSource.Client) IsNot Nothing Then
                lobjServerRequest.AddQueryElement(Me.IObject.GetEnd1Relationships.GetRel("SPFAdhocReportViewDef").GetEnd2.GetObjectNode)
            Else
                ' Without that relationship, this object's own node is the query.
                lobjServerRequest.AddQueryElement(Me.IObject.GetObjectNode)
            End If
            lobjServerRequest.Execute()
            Me.PicklistNode = lobjServerRequest.Response.SelectSingleNode("/Reply/VIEWDEF/PICKLISTS")
            ' Each VIEWDEFDET node of the reply becomes one detail, and the collection receives
            ' this interface as its owner.
            Dim lcolViewDefDetails As New IViewDefDetailCollection(Me.GetClass.SPFSession, Me, lobjServerRequest.Response.SelectNodes("/Reply/VIEWDEF/VIEWDEFDETAILS/VIEWDEFDET"))
            Me.GetClass.SPFSession.InstantiateContainer(lobjServerRequest.Response.SelectSingleNode("/Reply/ViewAndRel"))
            Return lcolViewDefDetails
        End Function

        ''' <summary>
        ''' Builds a SERVERREQUEST/ADHOCREPORT document. It holds a NAME element, a VIEWDEF element
        ''' naming the definition, and under REPORTDETAILS one REPORTDETAIL per loaded column, each
        ''' with an INPUT child per criterion. It also resets and sets the two flags that
        ''' ExecuteReport checks afterwards.
        ''' </summary>
        Public Function BuildReportQuery() As System.Xml.XmlDocument
            Dim mobjAdhoc As IViewDefDetCrit

            Dim objXMLDoc As New System.Xml.XmlDocument
            objXMLDoc = New System.Xml.XmlDocument
            Dim objRoot As System.Xml.XmlElement
            Dim objAdhocReport As System.Xml.XmlElement
            Dim objReportDetails As System.Xml.XmlElement
            Dim objReportDetail As System.Xml.XmlElement
            Dim objInput As System.Xml.XmlElement

            objRoot = objXMLDoc.CreateElement("SERVERREQUEST")
            objXMLDoc.AppendChild(objRoot)

            objAdhocReport = objXMLDoc.CreateElement("ADHOCREPORT")
            objRoot.AppendChild(objAdhocReport)

            Dim objName As System.Xml.XmlElement = objXMLDoc.CreateElement("NAME")
            objName.SetAttribute("n", Me.SavedViewDefName)
            objAdhocReport.AppendChild(objName)

            Dim objViewDef As System.Xml.XmlElement = objXMLDoc.CreateElement("VIEWDEF")
            ' A saved report names the related view definition by UID, which needs the
            ' SPFAdhocReportViewDef relationship to be present on the client; an unsaved one uses
            ' this object's Name.
            If Me.SavedViewDefName <> "" Then
                'v6.0 Change the UID to the real ViewDef UID- named ViewDef
                objViewDef.SetAttribute("n", Me.IObject.GetEnd1Relationships.GetRel("SPFAdhocReportViewDef", SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2.UID)
            Else
                objViewDef.SetAttribute("n", Me.IObject.Name)
            End If
            objAdhocReport.AppendChild(objViewDef)

            objReportDetails = objXMLDoc.CreateElement("REPORTDETAILS")
            objAdhocReport.AppendChild(objReportDetails)

            ' Reset first, so a column unchecked since the last build is no longer counted.
            Me.mblnIsAnyReportItemsChecked = False
            For Each larrItem As IObject In Me.mobjViewDefDetails
                Dim mobjViewDetail As IViewDefDetail = DirectCast(larrItem.Interfaces("IViewDefDetail"), IViewDefDetail)

                objReportDetail = objXMLDoc.CreateElement("REPORTDETAIL")
                ' Every column gets a REPORTDETAIL, whether it is output or not; the output
                ' attribute tells the server which columns are shown.
                objReportDetails.AppendChild(objReportDetail)

                If mobjViewDetail.DisplayIndicator = True Then
                    Me.mblnIsAnyReportItemsChecked = True
                End If

                objReportDetail.SetAttribute("name", mobjViewDetail.PropertyName)
                objReportDetail.SetAttribute("output", mobjViewDetail.DisplayIndicator.ToString)
                objReportDetail.SetAttribute("sort", mobjViewDetail.SortSequence.ToString)
                objReportDetail.SetAttribute("label", mobjViewDetail.DisplayAs)
                objReportDetail.SetAttribute("prompt", mobjViewDetail.Prompt.ToString)
                objReportDetail.SetAttribute("edge", mobjViewDetail.EdgeDefName)

                ' Only DATETIMETYPE columns raise the time zone flag; DATE columns do not, though
                ' both kinds have their criteria reformatted below.
                If Not Me.mblnIsClientTimeZoneInfoRequired AndAlso mobjViewDetail.PropertyType.ToUpper = "DATETIMETYPE" Then
                    Me.mblnIsClientTimeZoneInfoRequired = True
                End If

                ' A SortType that matches neither sort resource string, such as an empty one,
                ' sends an empty asc attribute.
                Select Case mobjViewDetail.SortType

                    Case SPFResources.GetString(7647)
                        objReportDetail.SetAttribute("asc", "True")
                    Case SPFResources.GetString(7646)
                        objReportDetail.SetAttribute("asc", "False")
                    Case Else
                        objReportDetail.SetAttribute("asc", "")
                End Select

                'Criteria
                If mobjViewDetail.Criteria IsNot Nothing Then
                    If mobjViewDetail.Criteria.Count > 0 Then
                        For Each objCrit As System.Collections.DictionaryEntry In mobjViewDetail.Criteria
                            mobjAdhoc = DirectCast(DirectCast(objCrit.Value, IObject).Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
                            Dim lstrCriteria As String = mobjAdhoc.InputCriteria
                            Dim lstrOperators As String = Nothing
                            ' Operator text is converted by the details collection before it is
                            ' written to the op attribute.
                            lstrOperators = Me.ViewDefDetails.ConvertOperators(mobjAdhoc.Operator)
                            If (mobjViewDetail.PropertyType.ToUpper = "DATE" OrElse mobjViewDetail.PropertyType.ToUpper = "DATETIMETYPE") AndAlso Not String.IsNullOrEmpty(mobjAdhoc.InputCriteria) Then
                                ''' If Date,DateTime then format date string according to server date string conventions.
                                ''' Normally would try and do this using PrepareObjectforCreateRequest in ServerRequest object since this is
                                ''' available to calls using general server request like this and the ObjectPanel code etc. however for
                                ''' criteria we are not dealing with a formal Iobject or other object structures expected by the server side
                                ''' handlers so need to use a custom handler interface for criteria at this stage.
                                Dim lDate As Date = Nothing
                                ' Only text that Date.TryParse accepts under the current culture
                                ' is rewritten in the server format; other text is sent unchanged
                                ' apart from the quoting below.
                                If Date.TryParse(mobjAdhoc.InputCriteria, lDate) Then
                                    Dim lDateObj = SPF.SPFDate.CreateLocal(lDate)
                                    lstrCriteria = lDateObj.ToServerString
                                End If
                            End If
                            'cater for text megacriteria functionality
                            If Not lstrCriteria.StartsWith("'") Then
                                lstrCriteria = String.Concat("'", lstrCriteria, "'")
                            End If
                            ' Asterisk wildcards become percent signs after quoting, so ab* is
                            ' sent as 'ab%'.
                            If lstrCriteria.IndexOf("*"c) > -1 Then
                                lstrCriteria = lstrCriteria.Replace("*", "%")
                            End If
                            objInput = objXMLDoc.CreateElement("INPUT")
                            objInput.SetAttribute("op", lstrOperators)
                            objInput.SetAttribute("val", lstrCriteria)
                            objInput.SetAttribute("ao", mobjAdhoc.AndOr)
                            objReportDetail.AppendChild(objInput)
                        Next
                    End If
                End If
            Next

            Return objXMLDoc

        End Function

        Public Function ExecuteReport() As System.Xml.XmlDocument
            Return Me.ExecuteReport(False, Nothing)
        End Function

        Public Function ExecuteReportToContainer() As ObjectDictionary
            Return Me.ExecuteReportToContainer(False, Nothing)
        End Function

        ''' <summary>
        ''' Runs the report, and when the reply holds a FILEURL, downloads that file to a temporary
        ''' folder, loads it as XML and instantiates its /Reply/Container into the session. Returns
        ''' Nothing when there is no reply, no FILEURL, or no downloaded file.
        ''' </summary>
        Public Function ExecuteReportToContainer(ByVal pblnRunInBackground As Boolean, ByVal pdatStartDate As SPFDate) As ObjectDictionary
            Dim lodcObjects As ObjectDictionary = Nothing
            Dim lxmlReply As System.Xml.XmlDocument = Me.ExecuteReport(pblnRunInBackground, pdatStartDate)

            If lxmlReply IsNot Nothing Then
                Dim lxmlFileURL As System.Xml.XmlNode = lxmlReply.SelectSingleNode("/Reply/FILEURL")
                If lxmlFileURL IsNot Nothing Then
                    Dim strFileURL As String = lxmlFileURL.InnerText
                    Dim strFile As String = SPF.Utilities.FileUtilities.DownloadFileToTempDir(strFileURL)
                    If IO.File.Exists(strFile) Then
                        Dim lxmlDoc As New System.Xml.XmlDocument
                        lxmlDoc.Load(strFile)
                        lodcObjects = Me.IObject.SPFSession.InstantiateContainer(lxmlDoc.SelectSingleNode("/Reply/Container"))
                    End If
                End If
            End If

            Return lodcObjects
        End Function

        ''' <summary>
        ''' Sends a RunAdhocReport request made of the built report XML plus option elements, and
        ''' returns the server's reply. Server exceptions and failures are thrown to the caller.
        ''' </summary>
        Public Function ExecuteReport(ByVal pblnRunInBackground As Boolean, ByVal pdatStartDate As SPFDate) As System.Xml.XmlDocument
            ' Must run before the checks below, because it sets the output and time zone flags
            ' they read.
            Dim lxmlReportDetails As System.Xml.XmlDocument = BuildReportQuery()

            'v6.0 if there is no output items selected, return an Error message
            If Me.mblnIsAnyReportItemsChecked = False Then
                Throw New SPFException(17536)
            End If

            Dim objServerRequest As New SPF.Client.Administration.ServerRequest(Me.GetClass.SPFSession, "RunAdhocReport", Me.GetClass.SPFSession.QueryBySelectedConfigsOnly)
            objServerRequest.AddQueryElement(lxmlReportDetails.DocumentElement)

            'v6.0 Change the UID to the real ViewDef UID- named ViewDef
            If Me.SavedViewDefName <> "" Then
                ' Chooses the view definition the same way as the VIEWDEF element in
                ' BuildReportQuery, except that an unsaved report sends this object's UID here
                ' rather than its Name.
                objServerRequest.AddQueryElement("ViewDefUID", Me.IObject.GetEnd1Relationships.GetRel("SPFAdhocReportViewDef", SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2.UID)
            Else
                objServerRequest.AddQueryElement("ViewDefUID", Me.IObject.UID)
            End If

            If Not String.IsNullOrEmpty(OutputTo.ToString) Then
                objServerRequest.AddQueryElement("OutputMode", OutputTo.ToString)
            End If

            If Not String.IsNullOrEmpty(SelectedXLTemplate) Then
                objServerRequest.AddQueryElement("TemplateUID", SelectedXLTemplate.ToString)
            End If

            ' RunInBackground is always sent as the Boolean's text; StartDate goes only with
            ' background runs that have a start date.
            objServerRequest.AddQueryElement("RunInBackground", CStr(pblnRunInBackground))
            If pblnRunInBackground AndAlso Not pdatStartDate Is Nothing Then
                objServerRequest.AddQueryElement("StartDate", pdatStartDate.ToServerString)
            End If

            ' CSV options are sent only for CSV or CSVREPEATED output, compared without regard to
            ' case, and the getters supply defaults for any option that was not set.
            If String.Compare(OutputTo.ToString, "CSV", True) = 0 OrElse String.Compare(OutputTo.ToString, "CSVREPEATED", True) = 0 Then
                objServerRequest.AddQueryElement("SPFReportPropertiesDelimiter", Me.PropertiesDelimiter)
                objServerRequest.AddQueryElement("SPFReportUOMValueDelimiter", Me.UOMValueDelimiter)
                objServerRequest.AddQueryElement("SPFReportDateTimeFormat", Me.DateTimeFormat)
                objServerRequest.AddQueryElement("SPFReportEncodingFormat", Me.EncodingFormat)

                objServerRequest.AddQueryElement("SplitUOM", Me.SplitUOM.ToString)
            End If

            ' The client time zone and date-time pattern are sent only when a date-time column
            ' exists and the output is not LISTVIEW. ClearCachedData makes TimeZoneInfo.Local
            ' reflect the machine's current time zone setting.
            If Me.mblnIsClientTimeZoneInfoRequired AndAlso Not OutputTo = OutputTypes.LISTVIEW Then
                System.TimeZoneInfo.ClearCachedData()
                objServerRequest.AddQueryElement("ClientTimeZoneInfoId", System.TimeZoneInfo.Local.Id)
                ' The pattern is the current culture's short date pattern and long time pattern,
                ' joined by a space.
                objServerRequest.AddQueryElement("ClientDateTimeFormat", (System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern))
            End If

            objServerRequest.Execute()

            ' Only the first exception is thrown, cast to SPFException.
            If objServerRequest.HasExceptions Then
                Throw DirectCast(objServerRequest.GetExceptions(0), SPFException)
            End If

            If objServerRequest.HasFailures Then
                Throw objServerRequest.GetFailureException
            End If

            Return objServerRequest.Response

        End Function

        ''' <summary>
        ''' Removes the criteria from every prompted column and sets its InputCriteria to a resource
        ''' prompt text; non-prompted columns keep their criteria. It goes through ViewDefDetails,
        ''' so it may trigger the server load.
        ''' </summary>
        Public Sub ClearPromptedCriteria()
            For Each larrItem As IObject In ViewDefDetails
                Dim mobjViewDetail As IViewDefDetail = DirectCast(larrItem.Interfaces("IViewDefDetail"), IViewDefDetail)
                If mobjViewDetail.Prompt Then
                    mobjViewDetail.Criteria.Clear()
                    mobjViewDetail.InputCriteria = SPFResources.GetStringWithElipses(7688)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the first column whose edge definition and property name both match exactly, or
        ''' Nothing when no column matches. Reading ViewDefDetails may load the details from the
        ''' server first.
        ''' </summary>
        Public Function GetViewDetailForEdgeAndProperty(ByVal pstrEdgeDefName As String, ByVal pstrPropertyName As String) As IViewDefDetail
            Dim mobjViewDetail As IViewDefDetail = Nothing
            Dim objViewDefDetail As IViewDefDetail = Nothing

            For Each larrItem As IObject In ViewDefDetails
                mobjViewDetail = DirectCast(larrItem.Interfaces("IViewDefDetail"), IViewDefDetail)
                If mobjViewDetail.EdgeDefName = pstrEdgeDefName AndAlso mobjViewDetail.PropertyName = pstrPropertyName Then
                    objViewDefDetail = mobjViewDetail

                    Exit For
                End If
            Next

            Return objViewDefDetail
        End Function
    End Class
End Namespace
