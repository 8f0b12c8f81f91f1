''' <summary>
''' Supplies small helpers: three-letter English month and weekday abbreviations from 1-based
''' numbers, and random strings built by drawing characters from a source string. The functions keep
''' no state of their own and can be called in any order.
''' </summary>
Module SelfService

#Region "Methods"
    ''' <summary>
    ''' Maps 1 to 12 onto Jan to Dec; any other number matches no Case, so the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetEnglishMonthName(ByVal MonthSN As Integer) As String
        On Error Resume Next

        Select Case MonthSN
            Case 1
                GetEnglishMonthName = "Jan"
            Case 2
                GetEnglishMonthName = "Feb"
            Case 3
                GetEnglishMonthName = "Mar"
            Case 4
                GetEnglishMonthName = "Apr"
            Case 5
                GetEnglishMonthName = "May"
            Case 6
                GetEnglishMonthName = "Jun"
            Case 7
                GetEnglishMonthName = "Jul"
            Case 8
                GetEnglishMonthName = "Aug"
            Case 9
                GetEnglishMonthName = "Sep"
            Case 10
                GetEnglishMonthName = "Oct"
            Case 11
                GetEnglishMonthName = "Nov"
            Case 12
                GetEnglishMonthName = "Dec"
        End Select
    End Function

    ''' <summary>
    ''' Maps 1 to 7 onto Sun to Sat, so 1 is Sunday; out-of-range numbers return Nothing.
    ''' </summary>
    Public Function GetEnglishWeekdayName(ByVal WeekdaySN As Integer) As String
        On Error Resume Next

        Select Case WeekdaySN
            Case 1
                GetEnglishWeekdayName = "Sun"
            Case 2
                GetEnglishWeekdayName = "Mon"
            Case 3
                GetEnglishWeekdayName = "Tue"
            Case 4
                GetEnglishWeekdayName = "Wed"
            Case 5
                GetEnglishWeekdayName = "Thu"
            Case 6
                GetEnglishWeekdayName = "Fri"
            Case 7
                GetEnglishWeekdayName = "Sat"
        End Select
    End Function

    ''' <summary>
    ''' Draws each character independently from source, so characters can repeat: length 3 over "ab"
    ''' could give "bba". An empty source yields an empty result.
    ''' </summary>
    Public Function GetRndString(ByVal source As String, ByVal length As Integer) As String
        On Error Resume Next

        ' Zero or negative lengths return an empty string before any drawing.
        If length <= 0 Then
            Return ""
        End If

        Dim RndString As String = String.Empty

        ' Reseeds the shared Visual Basic random generator from the system timer before drawing.
        Randomize()
        For i As Integer = 1 To length
            ' For "abc", Rnd()*3 lies in [0,3); Int plus 1 gives 1, 2 or 3, each equally likely.
            RndString &= Mid(source, Int(Rnd() * source.Length) + 1, 1)
        Next i

        Return RndString
    End Function
#End Region

End Module
