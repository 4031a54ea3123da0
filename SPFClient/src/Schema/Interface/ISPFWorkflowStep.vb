' Exposes a workflow step object through InterfaceBase. StepType walks the chain from step to step
' definition, to step class, to step type, and returns the step type's name. BackwardsPathExists
' does a depth-first search from a given step over the success-step and failure-step
' relationships, reporting whether this step can be reached. A caller-supplied Hashtable is shared
' by every recursive call to mark steps already visited.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.BusinessProcess
Imports SPF.Client.Resources

Namespace Schema.Interface

Public Class ISPFWorkflowStep
    Inherits SPF.Client.Schema.Model.InterfaceBase

#Region " Constructors "

    Public Sub New(ByVal pobjParent As ClassBase)
        ' Registers this wrapper under the interface name "ISPFWorkflowStep".
        MyBase.New("ISPFWorkflowStep", pobjParent)
    End Sub

#End Region

#Region " Initialise properties "
    Protected Overrides Sub OnInitialiseProperties()
    End Sub
#End Region

#Region " Property Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' StepType      
    ''' </summary>
    ''' <remarks>Gets the Step Type object where the Step Class is the one associated with the step instance. </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property StepType() As String
        Get
            ' The step definition is read from end 2 of SPFWorkflowStepStepDef with no check for
            ' Nothing.
            Dim objISPFStepDef As IObject = Me.IObject.GetEnd1Relationships.GetRel("SPFWorkflowStepStepDef").GetEnd2()
            Dim objISPFStepClass As IObject
            ' Each hop prefers the relationship expanded on the client and asks the server source
            ' only when the client has none.
            If objISPFStepDef.GetEnd1Relationships.GetRel("SPFStepDefStepClass", ExpandRelationSource.Client) Is Nothing Then
                objISPFStepClass = objISPFStepDef.GetEnd1Relationships.GetRel("SPFStepDefStepClass", ExpandRelationSource.Server).GetEnd2()
            Else
                objISPFStepClass = objISPFStepDef.GetEnd1Relationships.GetRel("SPFStepDefStepClass", ExpandRelationSource.Client).GetEnd2()
            End If

            Dim objISPFStepType As IObject
            ' Same client-then-server lookup, one level up, from step class to step type.
            If objISPFStepClass.GetEnd1Relationships.GetRel("SPFStepClassStepType", ExpandRelationSource.Client) Is Nothing Then
                objISPFStepType = objISPFStepClass.GetEnd1Relationships.GetRel("SPFStepClassStepType", ExpandRelationSource.Server).GetEnd2()
            Else
                objISPFStepType = objISPFStepClass.GetEnd1Relationships.GetRel("SPFStepClassStepType", ExpandRelationSource.Client).GetEnd2()
            End If

            ' The result is the step type object's Name, not a value taken from this step's own
            ' properties.
            Return objISPFStepType.Name
        End Get
    End Property

#End Region

#Region "Recursive Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' BackwardsPathExists
    ''' </summary>
    ''' <remarks>This Recursive function determines if a "backwards path" exists in the workflow.</remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function BackwardsPathExists(ByVal pobjFromStep As ISPFWorkflowStep, ByVal phshUniqueSteps As Hashtable) As Boolean
        ' Each call expects a Hashtable keyed by OBID; a fresh one per search gives correct
        ' results. A step already in the table is not explored again, so cycles end and a repeated
        ' visit returns False.
        Dim objSuccessEnumerator As IObjectEnumerator
        Dim objFailureEnumerator As IObjectEnumerator

        If Not phshUniqueSteps.Contains(pobjFromStep.IObject.OBID) Then
            phshUniqueSteps.Add(pobjFromStep.IObject.OBID, pobjFromStep)

            ' Reaching this step returns True at once. If the starting step is this step, the
            ' result is True with no traversal.
            If pobjFromStep.IObject.OBID = Me.IObject.OBID Then
                Return True
            End If

            'Iterate the success steps
            objSuccessEnumerator = pobjFromStep.IObject.GetEnd2Relationships.GetRels("SPFWorkflowStepSuccessStep", ExpandRelationSource.Client).GetEnd1s.GetEnumerator()
            ' Neighbours are the end-1 objects of SPFWorkflowStepSuccessStep relationships that
            ' have the current step at end 2, each expanded on the client only.
            While objSuccessEnumerator.MoveNext()
                ' OrElse skips recursion when the neighbour is this step. Otherwise the search
                ' descends depth first, and the first True ends every level.
                If objSuccessEnumerator.Value.OBID = Me.IObject.OBID OrElse BackwardsPathExists(DirectCast(objSuccessEnumerator.Value.Interfaces("ISPFWorkflowStep"), ISPFWorkflowStep), phshUniqueSteps) Then
                    Return True
                End If
            End While
            objSuccessEnumerator = Nothing

            'Iterate the failure steps
            objFailureEnumerator = pobjFromStep.IObject.GetEnd2Relationships.GetRels("SPFWorkflowStepFailureStep", ExpandRelationSource.Client).GetEnd1s.GetEnumerator()
            ' Failure-step links are searched only after every success-step branch has returned
            ' False.
            While objFailureEnumerator.MoveNext()
                If objFailureEnumerator.Value.OBID = Me.IObject.OBID OrElse BackwardsPathExists(DirectCast(objFailureEnumerator.Value.Interfaces("ISPFWorkflowStep"), ISPFWorkflowStep), phshUniqueSteps) Then
                    Return True
                End If
            End While
            objFailureEnumerator = Nothing

        End If

        ' Also reached for a step already in the table, which ends that branch.
        Return False

    End Function

#End Region

End Class

End Namespace
