Imports System.Globalization

Namespace ToolsFun
    ''' <summary>Lenient number parsing, as C's atoi/atof: a leading number is read, thousands separators
    ''' are skipped, and empty, Nothing, DBNull or text without a number give 0.</summary>
    Public Class StrFun

        Public Shared Function atof(ByVal parVal As Object) As Double
            Dim strVal As String = Convert.ToString(parVal).Replace(",", "").Trim()
            Dim objMatch As Match = Regex.Match(strVal, "^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?")
            Dim dblVal As Double
            If objMatch.Success AndAlso Double.TryParse(objMatch.Value, NumberStyles.Float, CultureInfo.InvariantCulture, dblVal) Then Return dblVal
            Return 0
        End Function

        ''' <summary>The integer part of atof; 0 also when it does not fit an Integer.</summary>
        Public Shared Function atoi(ByVal parVal As Object) As Integer
            Dim dblVal As Double = Math.Truncate(atof(parVal))
            If dblVal > Integer.MaxValue OrElse dblVal < Integer.MinValue Then Return 0
            Return CInt(dblVal)
        End Function

    End Class
End Namespace
