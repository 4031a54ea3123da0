' Decides once, from two integers given at construction, whether a counter is active. The counter
' is enabled when the bitwise And of its mask and the status is positive, so status 5 enables mask
' 4 but not mask 2.
Namespace SPF.Server.Perfmon.Base
    ''' <summary>
    ''' Base class for an SPF performance counter
    ''' </summary>
    Public MustInherit Class BasePerfmonCounter
        Implements Interfaces.IPerfmonCounter

        Private mintPerfmonStatus As Integer
        Private mintCounterMask As Integer

        Protected Sub New(ByVal pintPerfmonStatus As Integer, _
                          ByVal pintCounterMask As Integer)

            mintPerfmonStatus = pintPerfmonStatus
            mintCounterMask = pintCounterMask

        End Sub

        Public ReadOnly Property IsEnabled As Boolean Implements Interfaces.IPerfmonCounter.IsEnabled
            Get
                Return (mintCounterMask And mintPerfmonStatus) > 0
            End Get
        End Property

    End Class
End Namespace
