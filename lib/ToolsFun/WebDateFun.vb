Imports System.Globalization

Namespace ToolsFun
    ''' <summary>Dates typed into the pages' text boxes.</summary>
    Public Module WebDateFun

        ''' <summary>Reads a date typed as ROC ("115/01/05", "115-1-5", "1150105", "990105": year + 1911) or
        ''' Gregorian ("2026/01/05", "20260105"); a time after the date is ignored. Returns it as
        ''' "yyyy/MM/dd" for SQL and CDate (parKind 0, the only form the callers ask for), or Nothing
        ''' when the text is empty or not a valid date (callers test Is Nothing or &amp; "" = "").</summary>
        Public Function StrToDate(ByVal parDate As String, Optional ByVal parKind As Integer = 0) As String
            Dim strDate As String = Trim(parDate & "")
            If strDate = "" Then Return Nothing
            strDate = strDate.Split(" "c)(0)
            Dim intY, intM, intD As Integer
            If Regex.IsMatch(strDate, "^\d{6,8}$") Then
                ' digits only: the last four are month and day, the rest the year
                intY = CInt(strDate.Substring(0, strDate.Length - 4))
                intM = CInt(strDate.Substring(strDate.Length - 4, 2))
                intD = CInt(strDate.Substring(strDate.Length - 2))
            Else
                Dim objMatch As Match = Regex.Match(strDate, "^(\d{1,4})[/\-.](\d{1,2})[/\-.](\d{1,2})$")
                If Not objMatch.Success Then Return Nothing
                intY = CInt(objMatch.Groups(1).Value)
                intM = CInt(objMatch.Groups(2).Value)
                intD = CInt(objMatch.Groups(3).Value)
            End If
            If intY < 1000 Then
                If intY = 0 Then Return Nothing
                intY += 1911 '民國年
            End If
            If intY > 9999 OrElse intM < 1 OrElse intM > 12 OrElse intD < 1 OrElse intD > Date.DaysInMonth(intY, intM) Then Return Nothing
            Return New Date(intY, intM, intD).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function

    End Module
End Namespace
