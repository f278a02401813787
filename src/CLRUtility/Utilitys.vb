Namespace CLRUtility
    Public Class Utilitys
        ' The SQL literal of a date and time, quotes included: callers put none around it.
        Public Shared Function FormatDate(ByVal dtmDate As Date) As String
            Return "'" & dtmDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        End Function
    End Class
End Namespace
