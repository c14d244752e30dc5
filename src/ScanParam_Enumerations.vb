''' <summary>
''' Enumerations naming scan locations, value types and comparison criteria used by Match, plus
''' license states.
''' </summary>
Public Enum Search_Locations
    sType = 1
    LastAccessTime = 2
    DateModified = 3
    DateCreated = 4
    Title = 5
    Filesize = 6
    Content = 7
End Enum

Public Enum DataTypeMatch
    m_double
    m_date
    m_string
    m_integer
End Enum

Public Enum MatchT
    Contains
    Begins_With
    ends_with
    Lower
    Higher
    EqualTo
    SameDay
    SameMonth
    SameYear
End Enum

Public Enum LicenseState
    None
    Purchased
    TrialRunning
    TrialExpired
    Refund
    ''' <summary>
    ''' Chargeback shares Refund's value, so the two cannot be told apart.
    ''' </summary>
    Chargeback = Refund
    HASH_CHECHK_FAILED
End Enum
