' Builds ODBC escape literals for timestamps and dates, formatted with the invariant culture so
' the SQL text does not depend on the server's locale.
Option Strict On
Option Explicit On 

Imports System.Data.Odbc

Module UtilModule

    Public Function FormatDateTime(ByVal dt As Date) As String
        Return "{ ts '" & dt.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' }"
    End Function

    Public Function FormatDate(ByVal dt As Date) As String
        Return "{ d '" & dt.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "' }"
    End Function
End Module
