Namespace SPF.Common.DifferenceClasses


    ''' <summary>
    ''' Overall state for a difference
    ''' </summary>
    Public Enum DifferenceOverallState
        [New] = 1                                                   'If at least one object is new
        Updated = 2                                                 'At least one object updated (for index)
        Deleted = 3                                                 'At least one object is deleted
        Identical = 4                                               'All objects identical/no differences
    End Enum


    ''' <summary>
    ''' State of a single difference
    ''' </summary>
    Public Enum DifferenceState
        Added = 1
        Changed = 2
        Matched = 3
        Removed = 4
        Unmodified = 5
        Conflict = 6
        Adding = 7
        Removing = 8
    End Enum

End Namespace
