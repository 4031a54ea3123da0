Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization
Imports System.Collections.Generic

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the response object for CloudBusiness Search Request.
    ''' It returns AdminUI url to activate the corresponding objects when clicked.
    ''' </summary>
    <DataContract()> _
    Public Class FTRODataSearchResponse
        ''' <summary>
        ''' With no constructor, TotalCount starts at 0 and Results at Nothing; readers must check
        ''' Results for Nothing before counting or iterating.
        ''' </summary>
        Private mlngTotalCount As Long
        Private mobjResults As List(Of String)

        ''' <summary>
        ''' The Total count of the Items for the given 'Read' && 'Skip' parameters.
        ''' Example : If there are 2000 Items in a system that can be searched for a given SearchCriteria.
        '''         : If client sends the 'Skip' parameter as 100 & 'Read' as 20, 
        '''            it'll return results of 20 and it amount will depend on the Smartplant System and SSO object
        ''' </summary>
        <DataMember()> _
        Public Property TotalCount() As Long
            Get
                ' TotalCount and the size of Results are set separately and need not match;
                ' TotalCount can exceed the URLs on this page.
                Return mlngTotalCount
            End Get
            Set(ByVal plngTotalCount As Long)
                mlngTotalCount = plngTotalCount
            End Set
        End Property

        ''' <summary>
        ''' The collection of resulted items sent as an adminUI URL for each of the match.
        ''' The Configured AdminUI can be different for each user, so before sending URL, FTR connects to the SSO object
        ''' and generates appropriate URL and adds to the list below.
        ''' </summary>
        <DataMember()> _
        Public Property Results() As List(Of String)
            Get
                ' Entries keep the order the producer added them; nothing here sorts or removes
                ' duplicates.
                Return mobjResults
            End Get
            Set(ByVal pobjResults As List(Of String))
                mobjResults = pobjResults
            End Set
        End Property
    End Class
End Namespace
