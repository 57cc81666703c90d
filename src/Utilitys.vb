Imports System.Globalization

Namespace CLRUtility
    ''' <summary>
    ''' Formats dates as quoted SQL literals, to be placed into SQL as they are.
    ''' </summary>
    Public Class Utilitys

        Public Shared Function FormatDate(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function FormatDateTime(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

    End Class
End Namespace
