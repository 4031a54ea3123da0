' Carries a request to index objects with Text Refiner. It pairs one FTROptions object, which
' applies to the whole batch, with a list of FTRData entries, each describing one object to index.
' Both members start as Nothing and are plain get/set pairs, so a caller must assign them before
' use.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization
Imports System.Collections.Generic
Imports SPF.Common.FTR.Contracts.Types

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the parameters for Text Refiner indexing. 
    ''' </summary>
    <DataContract()> _
    Public Class FTRIndexRequest

#Region "Private Variables"
        Private mobjFTROptions As FTROptions
        Private mobjListOfObjectsToIndex As List(Of FTRData)
#End Region

        Public Sub New()
            mobjFTROptions = Nothing
            mobjListOfObjectsToIndex = Nothing
        End Sub

        ''' <summary>
        ''' The FTR Options property.
        ''' </summary>
        ''' <value>FTROptions</value>
        <DataMember()> _
        Public Property FTROptions() As FTROptions
            Get
                Return mobjFTROptions
            End Get
            Set(ByVal pobjFTROptions As FTROptions)
                mobjFTROptions = pobjFTROptions
            End Set
        End Property

        ''' <summary>
        ''' The list of files to index
        ''' </summary>
        <DataMember()> _
        Public Property ListOfObjectsToIndex() As List(Of FTRData)
            Get
                Return mobjListOfObjectsToIndex
            End Get
            Set(ByVal pobjList As List(Of FTRData))
                mobjListOfObjectsToIndex = pobjList
            End Set
        End Property

        ''' <summary>
        ''' MemberwiseClone copies only the two references. The clone and the original therefore
        ''' share the same FTROptions and the same List(Of FTRData), and adding to or clearing the
        ''' list through one is visible through the other.
        ''' </summary>
        Public Function ShallowCopy() As FTRIndexRequest
            Return DirectCast(Me.MemberwiseClone(), FTRIndexRequest)
        End Function

    End Class
End Namespace
