' Orders filter pairs by their Search_Locations value alone, ascending, so FlexSearch can sort its
' filters before running them.
Imports System
Imports System.Collections

Public Class KVPSort
    Implements IComparer(Of KeyValuePair(Of Match, Search_Locations))

    Public Function Compare(x As KeyValuePair(Of Match, Search_Locations), y As KeyValuePair(Of Match, Search_Locations)) As Integer Implements IComparer(Of KeyValuePair(Of Match, Search_Locations)).Compare

        Compare = x.Value.CompareTo(y.Value)
    End Function
End Class
