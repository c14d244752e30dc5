' Tests a single haystack value against a stored needle using a chosen comparison. The constructor
' fixes the data type, criterion, needle and negation flag. IsMatch then converts the haystack to
' that type and sends it to the numeric, string or date matcher. It inverts the result last when
' negation is set. String comparisons ignore case by lowercasing both sides, and a criterion a
' matcher has no case for leaves its result False.
Imports System.Runtime.CompilerServices

Public Class Match
    Private dataType As DataTypeMatch
    Private criterion As MatchT
    Private needle As Object
    Private negate As Boolean

    Sub New(ByVal mType As DataTypeMatch, ByVal MatchCrit As MatchT, ByVal Needle As Object, Optional ByVal negation As Boolean = False)
        Me.dataType = mType
        Me.criterion = MatchCrit
        Me.needle = Needle
        Me.negate = negation
    End Sub
    Function IsMatch(ByVal haystack As Object) As Boolean
        Dim r As Boolean = False
        Select Case Me.dataType
            Case DataTypeMatch.m_double, DataTypeMatch.m_integer
                r = Me.integerMatch(CDbl(haystack))
            Case DataTypeMatch.m_string
                r = Me.StringMatch(CStr(haystack))
            Case DataTypeMatch.m_date
                r = Me.dateMatch(CDate(haystack))
        End Select
        ' Negation is applied after the typed comparison, so a criterion the matcher does not
        ' handle becomes True when negated.
        If negate Then
            Return Not r
        Else
            Return r
        End If
    End Function

    Function integerMatch(ByRef haystack As Double)
        Dim match As Boolean = False
        ' Any exception raised while comparing against the needle, such as a needle that cannot
        ' convert to a number, yields False instead of propagating.
        Try
            Select Case Me.criterion
                Case MatchT.Contains
                    ' InStr compares text forms, so haystack 12.5 contains needle 2 because "12.5"
                    ' holds "2".
                    match = InStr(haystack, Me.needle) > 0
                Case MatchT.Higher
                    match = haystack > Me.needle
                Case MatchT.Lower
                    match = haystack < Me.needle
                Case MatchT.EqualTo
                    match = haystack = Me.needle
            End Select
        Catch ex As Exception
            Return False
        End Try
        Return match
    End Function

    Function StringMatch(ByRef haystack As String)
        Dim match As Boolean = False
        Select Case Me.criterion
            Case MatchT.Contains
                match = haystack.ToLower.IndexOf(CStr(Me.needle).ToLower) > -1
            Case MatchT.EqualTo
                match = haystack.ToLower.Equals(CStr(Me.needle).ToLower)
            Case MatchT.Begins_With
                match = InStr(haystack.ToLower, CStr(Me.needle).ToLower) = 1
            Case MatchT.ends_with
                ' For "Report.TXT" and ".txt", InStrRev gives 7 and 10 - 4 + 1 = 7, so it matches.
                match = InStrRev(haystack.ToLower, CStr(Me.needle).ToLower) = haystack.Length - CStr(Me.needle).Length + 1

        End Select
        Return match
    End Function


    Function dateMatch(ByRef haystack As DateTime)
        Dim match As Boolean = False
        Select Case Me.criterion
            Case MatchT.Higher
                match = haystack > CDate(Me.needle)
            Case MatchT.Lower
                match = haystack < CDate(Me.needle)
            Case MatchT.EqualTo, MatchT.SameDay
                ' Only year, month and day are compared, so EqualTo ignores the time of day
                ' exactly as SameDay does.
                match = (haystack.Year = CDate(Me.needle).Year) AndAlso (haystack.Month = CDate(Me.needle).Month) AndAlso (haystack.Day = CDate(Me.needle).Day)
            Case MatchT.SameMonth
                match = (haystack.Year = CDate(Me.needle).Year) AndAlso (haystack.Month = CDate(Me.needle).Month)
            Case MatchT.SameYear
                match = (haystack.Year = CDate(Me.needle).Year)

        End Select
        Return match
    End Function


    Function attributesMatch(ByVal haystack As List(Of String))
        Dim match As Boolean = False

        ' The needle must hold a List(Of Integer), and each integer is looked up among the
        ' haystack strings by its text form.
        For Each x As Integer In CType(Me.needle, List(Of Integer))
            If haystack.Contains(x) Then
                Return True
            End If
        Next

    End Function
End Class
