' Stand-in for the POS system's CLRUtility assembly, which is not available here: only the member
' that Report_Promotions.aspx.vb calls.

Namespace CLRUtility
    Public Class Utilitys
        ''' <summary>
        ''' Returns d as an ODBC date literal, {d 'yyyy-MM-dd'}.
        ''' </summary>
        Public Shared Function FormatDate(ByVal d As Date) As String
            Return "{d '" & d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'}"
        End Function
    End Class
End Namespace
