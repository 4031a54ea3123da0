' Provides a concurrent dictionary with a filter that works on a snapshot, and a concurrency level
' capped at eight that Processor computes once and caches for every later dictionary construction.
Namespace SPF.Common.LiteClasses
    Public Class CustomConcurrentDictionary(Of T1, T2)
        Inherits Concurrent.ConcurrentDictionary(Of T1, T2)

        ''' <summary>
        ''' Filters a point-in-time copy taken with ToArray, so the predicate runs over a stable
        ''' array even while other threads add or remove entries; the result is a new array.
        ''' </summary>
        Public Function Where(ByVal pobjFunc As Func(Of KeyValuePair(Of T1, T2), Boolean)) As KeyValuePair(Of T1, T2)()
            Dim lcolWhere() As KeyValuePair(Of T1, T2) = Nothing
            lcolWhere = Me.ToArray()
            Dim objqueryList = From lobjItem In lcolWhere Where pobjFunc(lobjItem)
            Return objqueryList.ToArray()
        End Function

        Public Sub New()
            MyBase.New(Processor.ConcurrencyLevel, 1)
        End Sub
    End Class

    Public Class Processor
        ''' <summary>
        ''' A value of -1 means not yet computed; after the first read it holds the smaller of
        ''' ProcessorCount and 8, e.g. 4 on a four-core machine and 8 on a sixteen-core one.
        ''' </summary>
        Private Shared mintCachedConcurrencyLevel As Integer = -1
        Public Shared ReadOnly Property ConcurrencyLevel As Integer
            Get
                If mintCachedConcurrencyLevel = -1 Then
                    If Environment.ProcessorCount >= 8 Then
                        mintCachedConcurrencyLevel = 8
                    Else
                        mintCachedConcurrencyLevel = Environment.ProcessorCount
                    End If
                End If
                Return mintCachedConcurrencyLevel
            End Get
        End Property
    End Class

End Namespace
