''' <summary>
''' KVPSort orders filters by these values, so declaration order is evaluation order.
''' </summary>
Public Enum Search_Locations
    Content
    Title
    DateCreated
    DateModified
    LastAccessTime
    Filesize
End Enum
