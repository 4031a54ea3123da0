' Names the -1, 0 and 1 results of comparing a first value with a second.
Option Explicit On
Option Infer On
Option Strict On

Namespace Forms
    Public Enum enuCompareResult
        FirstIsSmallerThanSecond = -1
        FirstIsEqualToSecond = 0
        FirstIsBiggerThanSecond = 1

    End Enum
End Namespace
