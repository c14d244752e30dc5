Imports System.Runtime.CompilerServices

''' <summary>
''' Tests one value against a needle, using the comparison kind for the given data type.
''' </summary>
Public Class Match
    Private t As DataTypeMatch
    Private m As MatchT
    Private n As Object
    Private NotModify As Boolean

    Sub New(ByVal mType As DataTypeMatch, ByVal MatchCrit As MatchT, ByVal Needle As Object, Optional ByVal negation As Boolean = False)
        Me.t = mType
        Me.m = MatchCrit
        Me.n = Needle
        Me.NotModify = negation
    End Sub
    Function IsMatch(ByVal haystack As Object) As Boolean
        Dim r As Boolean = False
        Select Case Me.t
            ' Integers are converted to Double, so m_integer and m_double compare alike.
            Case DataTypeMatch.m_double, DataTypeMatch.m_integer
                r = Me.integerMatch(CDbl(haystack))
            Case DataTypeMatch.m_string
                r = Me.StringMatch(CStr(haystack))
            Case DataTypeMatch.m_date
                r = Me.dateMatch(CDate(haystack))
        End Select
        ' Negation is applied last, so a comparison kind the type does not handle (False) becomes
        ' True.
        If NotModify Then
            Return Not r
        Else
            Return r
        End If
    End Function

    Function integerMatch(ByRef haystack As Double)
        Dim match As Boolean = False
        Try
            Select Case Me.m
                Case MatchT.Contains
                    match = InStr(haystack, Me.n) > 0
                Case MatchT.Higher
                    match = haystack > Me.n
                Case MatchT.Lower
                    match = haystack < Me.n
                Case MatchT.EqualTo
                    match = haystack = Me.n
            End Select
        Catch ex As Exception
            Return False
        End Try
        Return match
    End Function

    Function StringMatch(ByRef haystack As String)
        Dim match As Boolean = False
        Select Case Me.m
            Case MatchT.Contains
                ' Both sides are lowercased, so all string comparisons ignore case.
                match = haystack.ToLower.IndexOf(CStr(Me.n).ToLower) > -1
            Case MatchT.EqualTo
                match = haystack.ToLower.Equals(CStr(Me.n).ToLower)
            Case MatchT.Begins_With
                match = InStr(haystack.ToLower, CStr(Me.n).ToLower) = 1
            Case MatchT.ends_with
                ' "report.txt" (10) ending in ".txt" (4) needs the needle at position 10 - 4 + 1 =
                ' 7.
                match = InStrRev(haystack.ToLower, CStr(Me.n).ToLower) = haystack.Length - CStr(Me.n).Length + 1

        End Select
        Return match
    End Function


    Function dateMatch(ByRef haystack As DateTime)
        Dim match As Boolean = False
        Select Case Me.m
            Case MatchT.Higher
                match = haystack > CDate(Me.n)
            Case MatchT.Lower
                match = haystack < CDate(Me.n)
            Case MatchT.EqualTo, MatchT.SameDay
                ' Only the calendar date is compared; the time of day is ignored.
                match = (haystack.Year = CDate(Me.n).Year) AndAlso (haystack.Month = CDate(Me.n).Month) AndAlso (haystack.Day = CDate(Me.n).Day)
            Case MatchT.SameMonth
                match = (haystack.Year = CDate(Me.n).Year) AndAlso (haystack.Month = CDate(Me.n).Month)
            Case MatchT.SameYear
                match = (haystack.Year = CDate(Me.n).Year)

        End Select
        Return match
    End Function


    Function attributesMatch(ByVal haystack As List(Of String))
        Dim match As Boolean = False

        For Each x As Integer In CType(Me.n, List(Of Integer))
            If haystack.Contains(x) Then
                Return True
            End If
        Next

    End Function
End Class
