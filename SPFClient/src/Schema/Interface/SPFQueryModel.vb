' Client-side wrappers over schema interfaces that read and write an object's properties and
' follow its relationships: method definitions with argument slots and a linked client API and
' condition, classifications that ask the server which class definitions to create, workflow step
' scheduling, and saved queries. Each class passes its interface name to the base constructor and
' works through the inherited Properties collection and IObject. Workflow dates start at
' ISPFObjectWorkflow.RecalculateStepDates, which hands each first step to
' ISPFObjectWorkflowStep.CalculateStepDates, and that method walks on through successor steps
' recursively. ISPFQuery turns a QueryRequest's XML criteria into ISPFQueryAttr objects linked by
' SPFQueryQueryAttr relationships, and rebuilds a QueryRequest from those objects in the other
' direction.
Imports System.Xml
Imports SPF.Client.Script
Imports SPF.SPFDate
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Administration
Imports SPF.Client.Utility

Namespace Schema.Interface
    ''' <summary>
    ''' Wrapper for the ISPFMethod interface. It joins schema-backed properties (arguments,
    ''' availability flags, cascade name) with three run-time values held only in fields of this
    ''' wrapper.
    ''' </summary>
    Public Class ISPFMethod
        Inherits InterfaceBase
        ''' <summary>
        ''' The next three fields back Criteria, SelectedObjects and SelectedObjectsWithConfigNode.
        ''' They are plain fields, not entries in Properties, so they are not written to the
        ''' underlying object; they stay Nothing until a caller sets them.
        ''' </summary>
        Private mcolSelectedObjects As ObjectDictionary
        Private mstrCriteria As String
        Private mobjSelectedObjectsWithConfig As XmlElement

        Public Sub New(ByVal pobjParent As ClassBase)
            ' The interface name given here is what the base class uses to tie this wrapper to its
            ' parent class object.
            MyBase.New("ISPFMethod", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

        Public Property Criteria() As String
            Get
                Return mstrCriteria
            End Get
            Set(ByVal Value As String)
                mstrCriteria = Value
            End Set
        End Property

        Public Property SelectedObjects() As ObjectDictionary
            Get
                Return mcolSelectedObjects
            End Get
            Set(ByVal value As ObjectDictionary)
                mcolSelectedObjects = value
            End Set
        End Property

        Public Property SelectedObjectsWithConfigNode() As XmlElement
            Get
                Return mobjSelectedObjectsWithConfig
            End Get
            Set(ByVal value As XmlElement)
                mobjSelectedObjectsWithConfig = value
            End Set
        End Property

        ''' <summary>
        ''' The fifteen argument slots all follow one pattern: the getter returns a blank string
        ''' when the property has no value, and the setter writes through Properties.Item with the
        ''' matching SPFArgumentN name.
        ''' </summary>
        Public Property SPFArgument1() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument1")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument1").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument2() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument2")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument2").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument3() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument3")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument3").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument4() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument4")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument4").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument5() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument5")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument5").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument6() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument6")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument6").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument7() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument7")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument7").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument8() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument8")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument8").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument9() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument9")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument9").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument10() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument10")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument10").SetValue(value)
            End Set
        End Property

        Public Property SPFArgument11() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument11")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument11").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument12() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument12")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument12").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument13() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument13")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument13").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument14() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument14")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument14").SetValue(value)
            End Set
        End Property
        Public Property SPFArgument15() As String
            Get
                Return GetPropertyStringOrBlank("SPFArgument15")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFArgument15").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' The availability flags are exposed as strings exactly as stored, not converted to
        ''' Boolean, so callers must compare text.
        ''' </summary>
        Public Property AvailableinDesktop() As String
            Get
                Return GetPropertyStringOrBlank("SPFAvailableinDesktop")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFAvailableinDesktop").SetValue(value)
            End Set
        End Property

        Public Property AvailableinWeb() As String
            Get
                Return GetPropertyStringOrBlank("SPFAvailableinWeb")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFAvailableinWeb").SetValue(value)
            End Set
        End Property

        Public Property CascadeName() As String
            Get
                Return GetPropertyStringOrBlank("SPFCascadeName")
            End Get
            Set(ByVal value As String)
                Properties.Item("SPFCascadeName").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Looks up the linked client API on the client side first and goes to the server only when
        ''' that finds nothing. It returns the API object's Name, or an empty string when neither
        ''' lookup finds a relationship.
        ''' </summary>
        Public ReadOnly Property ClientAPI() As String
            Get
                Dim oISPFClientAPI As ISPFClientAPI
                Dim strClientAPI As String = String.Empty
                oISPFClientAPI = GetClientAPI(ExpandRelationSource.Client)
                If oISPFClientAPI Is Nothing Then
                    ' Reached only when the client-side lookup returned Nothing, so a server round
                    ' trip happens only in that case.
                    oISPFClientAPI = GetClientAPI(ExpandRelationSource.Server)
                End If
                If Not oISPFClientAPI Is Nothing Then
                    strClientAPI = oISPFClientAPI.IObject.Name
                End If
                Return strClientAPI
            End Get
        End Property

        ''' <summary>
        ''' The method sits at End2 of the SPFClientAPIMethods relationship, so the API is taken
        ''' from End1. The source argument decides whether the relationship is found in the client
        ''' cache, on the server, or chosen automatically.
        ''' </summary>
        Public Function GetClientAPI(pobjExpandRelationSource As ExpandRelationSource) As ISPFClientAPI
            Dim oRel As IRel
            'For optimized performance, specify a Client Cache relationship to pick the location
            oRel = IObject.GetEnd2Relationships.GetRel("SPFClientAPIMethods", pobjExpandRelationSource)
            If Not oRel Is Nothing Then
                ' The End1 object is cast to its ISPFClientAPI interface wrapper. Nothing is
                ' returned when no relationship exists.
                Return CType(oRel.GetEnd1.Interfaces("ISPFClientAPI"), ISPFClientAPI)
            End If
            Return Nothing
        End Function

        Public Function GetClientAPI() As ISPFClientAPI
            ' Leaves the choice of lookup location to the relationship layer by passing
            ' ExpandRelationSource.Auto.
            Return GetClientAPI(ExpandRelationSource.Auto)
        End Function

        Public Function GetCondition() As ISPFCondition
            Dim oRel As IRel
            ' The condition is at End2 of SPFMethodCondition, with this method at End1. If no such
            ' relationship exists, Nothing is returned.
            oRel = IObject.GetEnd1Relationships.GetRel("SPFMethodCondition")
            If Not oRel Is Nothing Then
                Return CType(oRel.GetEnd2.Interfaces("ISPFCondition"), ISPFCondition)
            End If
            Return Nothing
        End Function
    End Class
    ''' <summary>
    ''' Wrapper for a classification object. It asks the server which class definitions apply to it
    ''' and can create new objects from that answer.
    ''' </summary>
    Public Class ISPFObjClass
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFObjClass", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

        ''' <summary>
        ''' Creates objects in two steps: a server request for the class definitions that apply to
        ''' this classification, then Utilities.CreateComplexObjects with that result and this
        ''' classification. If the request fails, Nothing is passed on as the definition result.
        ''' </summary>
        Public Function Create() As IObjectDictionary

            Dim oISPFCreateObjRes As CreateClassDefResult
            Dim oNewCreatedObjects As IObjectDictionary

            oNewCreatedObjects = Nothing

            oISPFCreateObjRes = GetCreateClassDefs()
            oNewCreatedObjects = Utilities.CreateComplexObjects(IObject.SPFSession, oISPFCreateObjRes, Me)
            Return oNewCreatedObjects

        End Function

        'If return nothing,the classification has abstract classdef
        Public Function GetMostSpecializedClassDef() As IClassDef
            ' Sends this object's XML node to the server and returns the first returned item that
            ' has the IClassDef interface. It returns Nothing when the reply is empty or holds no
            ' class definition.
            Dim oClassDefRes As IClassDef = Nothing
            Dim oDefDictionary As IObjectDictionary
            Dim oServerRequest As ServerRequest
            Dim oEnumerator As IObjectEnumerator
            Dim obj As IObject

            oServerRequest = New ServerRequest(IObject.SPFSession, "GetMostSpecializedClassDef")
            ' The full object node is sent, not just the OBID, so the server gets the
            ' classification's current state.
            oServerRequest.AddQueryElement(IObject.GetObjectNode)
            oServerRequest.Execute()
            oDefDictionary = oServerRequest.GetItems
            If oDefDictionary.Count > 0 Then
                oEnumerator = oDefDictionary.GetEnumerator
                Do While oEnumerator.MoveNext
                    obj = oEnumerator.Value
                    ' Items that are not class definitions are skipped, and the loop stops at the
                    ' first match, so the result depends on enumeration order.
                    If obj.IsTypeOf("IClassDef") Then
                        oClassDefRes = CType(obj.Interfaces("IClassDef"), IClassDef)
                        Exit Do
                    End If
                Loop
            End If

            Return oClassDefRes
        End Function

        Private Function GetCreateClassDefs() As CreateClassDefResult
            ' SPFObjClassClassDef is the default relationship definition used to reach class
            ' definitions from a classification.
            Return GetCreateClassDefs("SPFObjClassClassDef")
        End Function

        ''' <summary>
        ''' Asks the server for creation details for this classification and flattens the reply into
        ''' one CreateClassDefResult. Keys that never appear stay as empty strings. It returns
        ''' Nothing when the request reports failures or the reply holds no container.
        ''' </summary>
        Private Function GetCreateClassDefs(ByVal pstrRelDefToClassDef As String) As CreateClassDefResult
            Dim oServerRequest As ServerRequest
            Dim oNewDefDictionary As IObjectDictionary
            Dim strClassDef As String
            Dim strComplexGraph As String
            Dim strClassifiedRelDef As String
            Dim strClassifiedClassDef As String
            Dim oStructObj As StructuredObject
            Dim strKey As String
            Dim oKeyEnumerator As System.Collections.IDictionaryEnumerator
            Dim oEnumerator As System.Collections.IEnumerator
            oServerRequest = New ServerRequest(IObject.SPFSession, "GetCreateClassDefs")
            ' The classification is identified by OBID, and the relationship definition name tells
            ' the server which link to follow to the class definitions.
            oServerRequest.AddQueryElement("Classification", IObject.OBID)
            oServerRequest.AddQueryElement("RelDefToClassDef", pstrRelDefToClassDef)
            oServerRequest.Execute()
            If oServerRequest.HasFailures = False Then
                ' The reply XML is expected at /Reply/Container; the session turns that node into
                ' an object dictionary.
                oNewDefDictionary = IObject.SPFSession.InstantiateContainer(oServerRequest.Response.SelectSingleNode("/Reply/Container"))
                If Not oNewDefDictionary Is Nothing Then
                    ' The four values start empty so that a reply without a given key still
                    ' produces a result with a blank value for it.
                    strComplexGraph = ""
                    strClassifiedClassDef = ""
                    strClassifiedRelDef = ""
                    strClassDef = ""
                    ' Walks the structured objects of the container and, in each one, every
                    ' property key. When several structured objects carry the same key, the last
                    ' one read wins. For example, ClassDef "A" followed by ClassDef "B" gives "B".
                    oEnumerator = oNewDefDictionary.GetStructure.GetEnumerator
                    Do While oEnumerator.MoveNext
                        oStructObj = CType(oEnumerator.Current, StructuredObject)
                        oKeyEnumerator = oStructObj.Properties.GetEnumerator
                        Do While oKeyEnumerator.MoveNext
                            strKey = CStr(oKeyEnumerator.Key)
                            ' Keys outside these four are ignored.
                            Select Case strKey
                                Case "ClassDef"
                                    strClassDef = CStr(oKeyEnumerator.Value)
                                Case "ComplexGraph"
                                    strComplexGraph = CStr(oKeyEnumerator.Value)
                                Case "ClassifiedRelDef"
                                    strClassifiedRelDef = CStr(oKeyEnumerator.Value)
                                Case "ClassifiedClassDef"
                                    strClassifiedClassDef = CStr(oKeyEnumerator.Value)
                            End Select
                        Loop
                    Loop
                    Return New CreateClassDefResult(strClassDef, strComplexGraph, strClassifiedRelDef, strClassifiedClassDef)
                End If
            End If
            Return Nothing
        End Function


    End Class

    ''' <summary>
    ''' Wrapper for a workflow attached to an object. It starts the recalculation of its steps'
    ''' dates.
    ''' </summary>
    Public Class ISPFObjectWorkflow
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFObjectWorkflow", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

        Public Sub RecalculateStepDates()
            Dim intCount As Integer
            Dim oFirstSteps As IObjectDictionary
            Dim oEnumerator As IObjectEnumerator
            Dim oStep As ISPFObjectWorkflowStep
            Dim bLastStep As Boolean

            ' Starting points are the End2 objects of the workflow's SPFWorkflowFirstStep
            ' relationships.
            oFirstSteps = IObject.GetEnd1Relationships.GetRels("SPFWorkflowFirstStep").GetEnd2s
            intCount = 0
            oEnumerator = oFirstSteps.GetEnumerator
            Do While oEnumerator.MoveNext
                oStep = CType(oEnumerator.Value.Interfaces("ISPFObjectWorkflowStep"), ISPFObjectWorkflowStep)
                bLastStep = False
                ' Only the last first step in enumeration order is marked last. For example, with
                ' first steps A, B and C, only C gets True. That flag is what lets
                ' CalculateStepDates go on into successor steps, so the chain continues only from
                ' the final sibling, after the earlier siblings already have their dates.
                If intCount = oFirstSteps.Count - 1 Then
                    bLastStep = True
                End If
                oStep.CalculateStepDates(bLastStep)
                intCount += 1
            Loop
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for one step of an object's workflow. It exposes dates and flags and computes the
    ''' step's target and planned dates from its predecessors.
    ''' </summary>
    Public Class ISPFObjectWorkflowStep
        Inherits InterfaceBase
        ''' <summary>
        ''' Cache for PasswordRequired. Nothing means not yet read; GetPasswordFlag fills it on
        ''' first access and it is not refreshed afterwards.
        ''' </summary>
        Private mblnPasswordRequired As Boolean? = Nothing
        ''' <summary>
        ''' Cache for CheckListItems, filled once on first access. It stays an empty list when the
        ''' step has no checklist.
        ''' </summary>
        Private mcolCheckListItems As List(Of IObject) = Nothing

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFObjectWorkflowStep", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

#Region "Properties"

        ''' <summary>
        ''' Not cached: every read works through the relationships again via GetClaimFlag.
        ''' </summary>
        Public ReadOnly Property ClaimRequired() As Boolean
            Get
                Return GetClaimFlag()
            End Get
        End Property
        Public ReadOnly Property PasswordRequired() As Boolean
            Get
                ' The nullable is filled on first access, so .Value below always has a value once
                ' GetPasswordFlag returns.
                If mblnPasswordRequired Is Nothing Then
                    GetPasswordFlag()
                End If
                Return mblnPasswordRequired.Value
            End Get
        End Property

        Public ReadOnly Property CheckListItems() As List(Of IObject)
            Get
                ' Lazy load: the first read builds the list and later reads return the same list
                ' instance.
                If mcolCheckListItems Is Nothing Then
                    GetCheckListItems()
                End If
                Return mcolCheckListItems
            End Get
        End Property

        ''' <summary>
        ''' Successors are the End2 objects of SPFWorkflowStepSuccessStep relationships from this
        ''' step, expanded from the client side.
        ''' </summary>
        Public ReadOnly Property GetNextSteps() As IObjectDictionary
            Get
                Return Me.IObject.GetEnd1Relationships.GetRels("SPFWorkflowStepSuccessStep", ExpandRelationSource.Client).GetEnd2s
            End Get
        End Property

        ''' <summary>
        ''' Predecessors use the same relationship definition in the other direction: steps at End1
        ''' that point to this step.
        ''' </summary>
        Public ReadOnly Property GetPreviousSteps() As IObjectDictionary
            Get
                Return Me.IObject.GetEnd2Relationships.GetRels("SPFWorkflowStepSuccessStep", ExpandRelationSource.Client).GetEnd1s
            End Get
        End Property

        Public ReadOnly Property StepType() As String
            Get
                Dim oWFStep As ISPFWorkflowStep
                ' The step type comes from the ISPFWorkflowStep interface of the same object, not
                ' from this interface.
                oWFStep = CType(Me.IObject.Interfaces("ISPFWorkflowStep"), ISPFWorkflowStep)
                Return oWFStep.StepType
            End Get
        End Property
        ''' <summary>
        ''' The target and planned dates live on this interface, while StepDuration is read from
        ''' ISPFWorkflowStep.
        ''' </summary>
        Public Property TargetDate() As SPFDate
            Get
                Return Me.IObject.Interfaces("ISPFObjectWorkflowStep").Properties("SPFTargetDate").ToDate
            End Get
            Set(ByVal value As SPFDate)
                Me.IObject.Interfaces("ISPFObjectWorkflowStep").Properties("SPFTargetDate").SetValue(value)
            End Set
        End Property

        Public Property PlannedDate() As SPFDate
            Get
                Return Me.IObject.Interfaces("ISPFObjectWorkflowStep").Properties("SPFPlannedDate").ToDate
            End Get
            Set(ByVal value As SPFDate)
                Me.IObject.Interfaces("ISPFObjectWorkflowStep").Properties("SPFPlannedDate").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Returned as text; CalculateStepDates does not use it.
        ''' </summary>
        Public Property StepDuration() As String
            Get
                Return Me.IObject.Interfaces("ISPFWorkflowStep").Properties("SPFStepDuration").ToString
            End Get
            Set(ByVal value As String)
                Me.IObject.Interfaces("ISPFWorkflowStep").Properties("SPFStepDuration").SetValue(value)
            End Set
        End Property

#End Region

#Region "Private/Internal Methods"

        ''' <summary>
        ''' Sets TargetDate and PlannedDate to the same server-based date. With predecessors, that
        ''' is the latest predecessor target date; without them, it is today's UTC date, or
        ''' yesterday's for step types W and V. If this step is the last of its siblings, it then
        ''' recurses into its successors, passing True only to the last successor.
        ''' </summary>
        Friend Sub CalculateStepDates(ByVal pblnLastStepAtThisLevel As Boolean)

            Dim dtServer As Date = Nothing
            Dim bDate As Boolean = False
            Dim oPrevStepEnum As IObjectEnumerator
            Dim oNextStepEnum As IObjectEnumerator
            Dim oISPFObjectWorkflowStep As ISPFObjectWorkflowStep
            Dim oSPFDatePreviousInfo As SPFDate = Nothing
            Dim oStep As ISPFObjectWorkflowStep
            Dim bLastStep As Boolean
            Dim intCount As Integer


            '(1) Get Latest Previous Step Date
            If GetPreviousSteps.Count > 0 Then
                ' Picks the predecessor with the latest target date, comparing local dates. The
                ' first predecessor is always taken because the running value starts as Nothing.
                oPrevStepEnum = GetPreviousSteps.GetEnumerator()
                Do While oPrevStepEnum.MoveNext
                    oISPFObjectWorkflowStep = CType(oPrevStepEnum.Value.Interfaces("ISPFObjectWorkflowStep"), ISPFObjectWorkflowStep)
                    If oSPFDatePreviousInfo Is Nothing OrElse oISPFObjectWorkflowStep.TargetDate.LocalDate.CompareTo(oSPFDatePreviousInfo.LocalDate) > 0 Then
                        oSPFDatePreviousInfo = oISPFObjectWorkflowStep.TargetDate
                    End If
                Loop
                ' The chosen predecessor's server date is carried forward, so the step gets that
                ' same date with no duration added.
                dtServer = oSPFDatePreviousInfo.ServerDate
                bDate = True
            End If

            If bDate = False Then
                ' The type test ignores case, so "w" and "v" also move the default start back one
                ' day.
                If StepType.ToUpper = "W" Or StepType.ToUpper = "V" Then
                    dtServer = Date.UtcNow.Date.AddDays(-1)
                Else
                    dtServer = Date.UtcNow.Date
                End If
            End If
            ' Both dates are built from one server date and pass through the offset adjustment, so
            ' they are always equal after this method.
            Me.TargetDate = MaintainSameDateEvenWithOffset(SPFDate.CreateServer(dtServer))
            Me.PlannedDate = MaintainSameDateEvenWithOffset(SPFDate.CreateServer(dtServer))
            ' Recursion happens only from the last sibling. For example, predecessors P1 and P2 of
            ' a shared successor S are dated first, and S then takes the later of their target
            ' dates.
            If pblnLastStepAtThisLevel = True Then
                intCount = 0
                oNextStepEnum = GetNextSteps.GetEnumerator()
                Do While oNextStepEnum.MoveNext
                    oStep = CType(oNextStepEnum.Value.Interfaces("ISPFObjectWorkflowStep"), ISPFObjectWorkflowStep)
                    bLastStep = False
                    ' GetNextSteps is fetched again on each pass, and the item whose position
                    ' equals its count minus one is marked last, as in RecalculateStepDates.
                    If intCount = GetNextSteps.Count - 1 Then
                        bLastStep = True
                    End If
                    oStep.CalculateStepDates(bLastStep)
                    intCount += 1
                Loop
            End If
        End Sub

        ''' <summary>
        ''' Keeps the calendar date intended on the server when the local view of that instant would
        ''' fall on another day. The shift applies only when the local and server date parts differ.
        ''' </summary>
        Private Function MaintainSameDateEvenWithOffset(ByVal pobjDate As SPFDate) As SPFDate
            ' The offset is taken as a number of hours in text form and converted with CDbl below.
            Dim strOffset As String = pobjDate.GetOffset()
            Dim oSPFDate As SPFDate = pobjDate
            Dim dtServer As Date
            ' This compares only the date parts of the local and server values, so
            ' the shift happens only when the local date differs from the server date.
            If pobjDate.LocalDate.Date.CompareTo(pobjDate.ServerDate.Date) <> 0 Then
                ' The server time moves by the negated offset. For example, an offset of "-5"
                ' moves it 5 hours later, and an offset of "3" moves it 3 hours earlier.
                dtServer = pobjDate.ServerDate.AddHours(-CDbl(strOffset))
                oSPFDate = SPFDate.CreateServer(dtServer)
            End If

            Return oSPFDate
        End Function


        Private Sub GetCheckListItems()
            Dim oRel As IRel
            Dim oEnumerator As IObjectEnumerator
            ' The list is created before any lookup, so a step without a checklist caches an empty
            ' list rather than Nothing.
            mcolCheckListItems = New List(Of IObject)

            ' The step reaches its checklist through SPFObjectWorkflowStepWorkflowStepChkLst, and
            ' from there reaches the checklist's items.
            oRel = Me.IObject.GetEnd1Relationships.GetRel("SPFObjectWorkflowStepWorkflowStepChkLst")
            If Not oRel Is Nothing Then
                Dim oReldict As IRelDictionary
                oReldict = oRel.GetEnd2.GetEnd1Relationships.GetRels("SPFWrkFlwCheckListCheckListItem")
                If oReldict.Count > 0 Then
                    ' Sorting the relationships by OrderValue on IRel sets the order of the
                    ' returned items. For example, order values 10, 20 and 30 give the items in
                    ' that order, whatever the relationships' retrieval order.
                    oReldict.Sort("IRel", "OrderValue")
                    oEnumerator = oReldict.GetEnumerator
                    Do While oEnumerator.MoveNext
                        ' Each entry is the End2 item object of a relationship, not the
                        ' relationship itself.
                        mcolCheckListItems.Add(CType(oEnumerator.Value.Interfaces("IRel"), IRel).GetEnd2)
                    Loop
                End If
            End If
        End Sub


        ''' <summary>
        ''' Decides whether someone must claim the step before working it. Every test below has to
        ''' pass, and any failure leaves the result False.
        ''' </summary>
        Private Function GetClaimFlag() As Boolean
            Dim blnOutput As Boolean = False
            Dim oRoleRecipientObj As IObject
            Dim oParticipantObj As IObject
            Dim strAssign As String

            ' A step that is already claimed never needs a claim.
            If Me.IObject.Interfaces("ISPFObjectWorkflowStep").Properties("SPFStepClaimedInd").ToBoolean = False Then
                strAssign = Me.IObject.Interfaces("ISPFWorkflowStep").Properties("SPFStepGroupAssignInd").ToDisplayString
                ' Only the two single-user assignment modes can require a claim; any other display
                ' value gives False.
                If strAssign = "OneUserPerStep" OrElse strAssign = "OneUserPerRole" Then
                    ' The step's recipient is reached through SPFWorkflowStepStepRecipient, and
                    ' its reason for receipt through SPFRecipientRFR.
                    oRoleRecipientObj = Me.IObject.GetEnd1Relationships.GetRel("SPFWorkflowStepStepRecipient").GetEnd2
                    Dim oRFR As IObject
                    oRFR = oRoleRecipientObj.GetEnd1Relationships.GetRel("SPFRecipientRFR").GetEnd2
                    ' Recipients whose reason for receipt is informational are excluded.
                    If oRFR.Interfaces("ISPFReasonForReceipt").Properties("SPFRFRInfoInd").ToBoolean = False Then    'Not an Fyi
                        strAssign = Me.IObject.Interfaces("ISPFWorkflowStep").Properties("SPFStepGroupAssignInd").ToDisplayString
                        ' In OneUserPerStep mode a claim is always needed at this point.
                        If strAssign = "OneUserPerStep" Then
                            blnOutput = True
                        ElseIf strAssign = "OneUserPerRole" Then
                            oParticipantObj = oRoleRecipientObj.GetEnd1Relationships.GetRel("SPFRecipientParticipant").GetEnd2
                            ' In OneUserPerRole mode a claim is needed only when the recipient's
                            ' participant is a role, tested by the presence of the ISPFRole
                            ' interface.
                            If oParticipantObj.Interfaces.Contains("ISPFRole") Then
                                blnOutput = True
                            End If
                        End If
                    End If
                End If
            End If
            Return blnOutput

        End Function

        Private Sub GetPasswordFlag()
            ' Defaults to False before the lookup, so only an exact "True" display value on the
            ' step's class turns the flag on.
            mblnPasswordRequired = False
            ' The step class is reached through EDG_StepStepClass, and the flag is
            ' SPFPasswordReqdForSignoff on its ISPFStepDefClass interface.
            Dim oObjStepClass As IObject = Me.IObject.GetEnd1Relationships.GetRel("EDG_StepStepClass").GetEnd2
            If oObjStepClass.Interfaces("ISPFStepDefClass").Properties("SPFPasswordReqdForSignoff").ToDisplayString = "True" Then
                mblnPasswordRequired = True
            End If
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Wrapper for a saved query. It converts between a QueryRequest's XML criteria and persisted
    ''' query attribute objects, and finds the method behind the query's menu item.
    ''' </summary>
    Public Class ISPFQuery
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFQuery", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

#Region "Public Methods"

        ''' <summary>
        ''' Creates one SPFQueryAttr object and one SPFQueryQueryAttr relationship for each child
        ''' element whose name starts with "Query". The returned collection holds both, alternating
        ''' object then relationship. Elements of any other name are skipped.
        ''' </summary>
        Public Function GetAttrsFromQueryRequest(ByVal pobjQueryRequest As QueryRequest) As IObjectDictionary
            Dim oSPFQueryAttrObject As IObject
            Dim oRel As IRel
            Dim intIncrementer As Integer
            Dim oQueryObjectCollection As ObjectDictionary = New ObjectDictionary(IObject.SPFSession)


            ' Numbering starts at 10 and steps by 10. For example, the third matching element
            ' makes an object named Name-30 and a relationship with order value "30", leaving gaps
            ' for inserting items later.
            intIncrementer = 10
            For Each oXMLElement As XmlElement In pobjQueryRequest.QueryContainerNode.ChildNodes
                'Search for all Query* nodes
                If oXMLElement.Name.StartsWith("Query") = True Then

                    ' Names and descriptions take the query's own name and description plus the
                    ' counter, so the attribute objects of one query get distinct names.
                    oSPFQueryAttrObject = Utilities.CreateObject(IObject.SPFSession, "SPFQueryAttr", Me.IObject.Name & "-" & intIncrementer.ToString, Me.IObject.Description & "-" & intIncrementer.ToString)
                    oQueryObjectCollection.Add(oSPFQueryAttrObject)
                    ' The second argument to Interfaces lets the interface be added to the new
                    ' object, so the properties below can be added to it.
                    With oSPFQueryAttrObject.Interfaces("ISPFQueryAttr", True)
                        Select Case oXMLElement.Name
                            Case "QueryProperty"
                                .Properties.Add("SPFQryAttrContextUID").SetValue(oXMLElement.GetAttribute("PropertyDefUID"))
                                .Properties.Add("SPFQryAttrValue").SetValue(oXMLElement.GetAttribute("Value"))
                                .Properties.Add("SPFQryAttrUOM").SetValue(oXMLElement.GetAttribute("UOM"))
                                .Properties.Add("SPFQryAttrComplexLevel").SetValue(oXMLElement.GetAttribute("ComplexLevel"))
                                ' The XML element name is stored as the type, and
                                ' GetQueryRequestFromAttrs switches on that type to rebuild the
                                ' request.
                                .Properties.Add("SPFQryAttrType").SetValue(oXMLElement.Name)
                            Case "QueryInterface"
                                .Properties.Add("SPFQryAttrContextUID").SetValue(oXMLElement.GetAttribute("InterfaceUID"))
                                .Properties.Add("SPFQryAttrType").SetValue(oXMLElement.Name)
                            Case "QueryRel"	'QueryRel
                                .Properties.Add("SPFQryAttrContextUID").SetValue(oXMLElement.GetAttribute("RelDefUID"))
                                .Properties.Add("SPFQryAttrValue").SetValue(oXMLElement.GetAttribute("Value"))
                                .Properties.Add("SPFQryAttrRelDirection").SetValue(oXMLElement.GetAttribute("Direction"))
                                .Properties.Add("SPFQryAttrComplexLevel").SetValue(oXMLElement.GetAttribute("ComplexLevel"))
                                .Properties.Add("SPFQryAttrRelPropDefUID").SetValue(oXMLElement.GetAttribute("PropertyDefUID"))
                                .Properties.Add("SPFQryAttrType").SetValue(oXMLElement.Name)
                            Case "QueryPropertyWithCriteria"
                                .Properties.Add("SPFQryAttrValue").SetValue(oXMLElement.GetAttribute("PropComparison"))
                                ' This element type is stored under the shorter type name
                                ' "QueryPropWithComp", which the reverse method also accepts. Only
                                ' its comparison text is kept.
                                .Properties.Add("SPFQryAttrType").SetValue("QueryPropWithComp") 'Can occur at most once.
                        End Select
                    End With
                    ' Links the query at End1 to the attribute at End2, using the counter as the
                    ' relationship's order value.
                    oRel = Utilities.CreateRel(IObject.SPFSession, "SPFQueryQueryAttr", IObject, oSPFQueryAttrObject, intIncrementer.ToString)
                    ' The relationship's object is added next to the attribute so that callers get
                    ' both new objects from one collection.
                    oQueryObjectCollection.Add(oRel.IObject)
                    ' The counter rises only for matching elements, so skipped nodes leave no gaps
                    ' in the numbering.
                    intIncrementer += 10
                End If
            Next
            Return oQueryObjectCollection

        End Function

        Public Function GetQueryRequestFromAttrs() As QueryRequest
            ' Builds a new request bound to the query's session and fills it from the stored
            ' attributes through the overload below.
            Dim oQueryRequest As New QueryRequest(IObject.SPFSession, False)
            GetQueryRequestFromAttrs(oQueryRequest)
            Return oQueryRequest
        End Function

        ''' <summary>
        ''' Reads the query's attribute objects from the server and adds one criterion per attribute
        ''' to the given request, in the dictionary's enumeration order; the relationship order
        ''' values are not used to sort here.
        ''' </summary>
        Public Sub GetQueryRequestFromAttrs(ByVal pobjQueryRequest As QueryRequest)
            Dim oQueryAttrDictionary As IObjectDictionary
            Dim oEnumerator As IObjectEnumerator
            Dim oSPFQueryAttrObject As IObject
            Dim strContextUID As String
            Dim strRelDirection As String
            Dim strRelPropDefUID As String
            Dim strValue As String
            Dim strUOM As String
            Dim intComplexLevel As Integer

            oQueryAttrDictionary = Me.IObject.GetEnd1Relationships.GetRels("SPFQueryQueryAttr", ExpandRelationSource.Server).GetEnd2s
            oEnumerator = oQueryAttrDictionary.GetEnumerator
            Do While oEnumerator.MoveNext
                ' Reset on every pass, so an attribute with an empty complex level passes 0 rather
                ' than the value left from the previous attribute.
                intComplexLevel = 0
                oSPFQueryAttrObject = oEnumerator.Value
                With oSPFQueryAttrObject.Interfaces("ISPFQueryAttr").Properties
                    ' Dispatches on the stored type written by GetAttrsFromQueryRequest.
                    Select Case .Item("SPFQryAttrType").ToDisplayString
                        Case "QueryProperty"
                            strContextUID = .Item("SPFQryAttrContextUID").ToString
                            strValue = .Item("SPFQryAttrValue").ToString
                            strUOM = .Item("SPFQryAttrUOM").ToString
                            ' CInt runs only when the stored level is non-empty; an empty level
                            ' means 0.
                            If .Item("SPFQryAttrComplexLevel").ToString <> "" Then
                                intComplexLevel = CInt(.Item("SPFQryAttrComplexLevel").ToString)
                            End If
                            pobjQueryRequest.AddQueryProperty(strContextUID, strValue, strUOM, intComplexLevel)
                        Case "QueryInterface"
                            strContextUID = .Item("SPFQryAttrContextUID").ToString
                            pobjQueryRequest.AddQueryInterface(strContextUID)
                        Case "QueryRel"
                            strContextUID = .Item("SPFQryAttrContextUID").ToString
                            strValue = .Item("SPFQryAttrValue").ToString
                            strRelDirection = .Item("SPFQryAttrRelDirection").ToString
                            If .Item("SPFQryAttrComplexLevel").ToString <> "" Then
                                intComplexLevel = CInt(.Item("SPFQryAttrComplexLevel").ToString)
                            End If
                            strRelPropDefUID = .Item("SPFQryAttrRelPropDefUID").ToString
                            pobjQueryRequest.AddQueryRelDef(strContextUID, strRelDirection, strRelPropDefUID, strValue, intComplexLevel)
                        ' Both the long and short type names map to the same criterion, which is
                        ' built only from the stored comparison text.
                        Case "QueryPropWithComparison", "QueryPropWithComp"
                            pobjQueryRequest.AddQueryPropertyWithCriteria(.Item("SPFQryAttrValue").ToString)
                        ' Any unrecognised or missing type is treated as an interface criterion
                        ' built from the context UID.
                        Case Else
                            strContextUID = .Item("SPFQryAttrContextUID").ToString
                            pobjQueryRequest.AddQueryInterface(strContextUID)
                    End Select
                End With
            Loop


        End Sub


        ''' <summary>
        ''' Finds the method behind the menu item the query came from. It asks the menu item first
        ''' and falls back to the menu item's SPFGUIAccessControlMethod relationship, read from the
        ''' server. It returns Nothing when neither gives a method.
        ''' </summary>
        Public Function GetMethod() As ISPFMethod
            Dim oMenuItemObj As IObject
            Dim oMethod As ISPFMethod
            Dim oRel As IRel

            ' The query's original menu item is the End2 of SPFQueryOriginalMenuItem.
            oMenuItemObj = Me.IObject.GetEnd1Relationships.GetRel("SPFQueryOriginalMenuItem").GetEnd2
            oMethod = (CType(oMenuItemObj.Interfaces("ISPFMenuItem"), ISPFMenuItem)).GetMethod()
            ' The server-side relationship lookup happens only when the menu item itself gives no
            ' method.
            If oMethod Is Nothing Then
                oRel = oMenuItemObj.GetEnd1Relationships.GetRel("SPFGUIAccessControlMethod", ExpandRelationSource.Server)
                If Not oRel Is Nothing Then
                    oMethod = CType(oRel.GetEnd2.Interfaces("ISPFMethod"), ISPFMethod)
                End If
            End If
            Return oMethod

        End Function
#End Region
    End Class

    ''' <summary>
    ''' Wrapper for a single query attribute. Its properties carry the values that
    ''' GetAttrsFromQueryRequest writes and GetQueryRequestFromAttrs reads back.
    ''' </summary>
    Public Class ISPFQueryAttr
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFQueryAttr", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
            'None
        End Sub

#Region "Public Properties"

        ''' <summary>
        ''' Each getter returns the display string of the property with the same name, and each
        ''' setter writes the raw value under that name.
        ''' </summary>
        Public Property SPFQryAttrValue() As String
            Get
                Return Properties("SPFQryAttrValue").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrValue").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrRelPropDefUID() As String
            Get
                Return Properties("SPFQryAttrRelPropDefUID").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrRelPropDefUID").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrRelDirection() As String
            Get
                Return Properties("SPFQryAttrRelDirection").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrRelDirection").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrContextUID() As String
            Get
                Return Properties("SPFQryAttrContextUID").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrContextUID").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrComplexLevel() As String
            Get
                Return Properties("SPFQryAttrComplexLevel").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrComplexLevel").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrType() As String
            Get
                Return Properties("SPFQryAttrType").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrType").SetValue(Value)
            End Set
        End Property

        Public Property SPFQryAttrUOM() As String
            Get
                Return Properties("SPFQryAttrUOM").ToDisplayString
            End Get
            Set(ByVal Value As String)
                Properties("SPFQryAttrUOM").SetValue(Value)
            End Set
        End Property


#End Region
    End Class
End Namespace
