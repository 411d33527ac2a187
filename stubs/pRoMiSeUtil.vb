' Stand-in for the maker's pRoMiSeUtil library: only the member this library calls.
Namespace pRoMiSeUtil

    Public Class pRoMiSeUtil

        ''' <summary>
        ''' A quoted MySQL date literal, pasted straight into SQL: 1 Nov 2026 gives '2026-11-01'.
        ''' </summary>
        Public Shared Function FormatDateForMySQL(ByVal d As Date) As String
            Return "'" & d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

    End Class

End Namespace
