' Stands in for the suite's pRoMiSeUtil library: text helpers for SQL.

Namespace pRoMiSeUtil

    Public Class pRoMiSeUtil

        ''' <summary>Doubles single quotes, so the text can stand inside a quoted SQL or filter literal.</summary>
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return Replace(text, "'", "''")
        End Function

        Public Shared Function FormatDateForMySQL(ByVal d As Date) As String
            Return d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
