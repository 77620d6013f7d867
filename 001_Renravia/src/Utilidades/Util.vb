' Turns loosely typed values into SQL literal text for building statements. Blank input becomes
' the keyword Null, and any conversion error returns an empty string instead of throwing.
Option Compare Text

Namespace Utilidades
Public Class Util
    Public Shared Function SqlFecha(aFec) As String
        Dim vFec As String
        Try
            If IsBlank(aFec) Then
                vFec = "Null"
            ElseIf CDate(aFec).TimeOfDay = TimeSpan.Zero Then
                vFec = "{ d '" & Format(aFec, "yyyy-MM-dd") & "' }"
            Else
                vFec = "{ ts '" & Format(aFec, "yyyy-MM-dd HH:mm:ss.fff") & "' }"
            End If
        Catch ex As Exception
            vFec = ""
        End Try
        Return vFec
    End Function
    Public Shared Function IsBlank(ByVal aValue) As Boolean
        Dim vuelta As Boolean
        ' OrElse short-circuits, so ToString is never called on Nothing. A string of spaces does
        ' not count as blank.
        vuelta = IsDBNull(aValue) OrElse IsNothing(aValue) OrElse aValue.ToString = ""
        Return vuelta
    End Function
    Public Shared Function SQLString(ByVal aStr) As String
        Dim aux As String

        Try
            ' An empty string is not Null here: it becomes ''.
            If IsDBNull(aStr) Or IsNothing(aStr) Then
                aux = "Null"
            Else
                ' Doubling quotes turns it's into 'it''s'.
                aux = "'" & aStr.ToString.Replace("'", "''") & "'"
            End If
        Catch ex As Exception
            aux = ""
        End Try

        SQLString = aux
    End Function

    Public Shared Function SQLBoolean(ByVal aVal) As String
        Dim aux As String

        Try
            If IsBlank(aVal) Then
                aux = "Null"
            ElseIf CBool(aVal) Then
                aux = "1"
            Else
                aux = "0"
            End If
        Catch ex As Exception
            aux = ""
        End Try

        SQLBoolean = aux
    End Function

    Public Shared Function VGetString(aValor) As String
        Dim valor As String
        If aValor Is Nothing Then
            valor = ""
        Else
            valor = aValor.ToString
        End If
        Return valor
    End Function

    Public Shared Function SQLInteger(ByVal aVal) As String
        Dim aux As String

        Try
            If IsBlank(aVal) Then
                aux = "Null"
            Else
                ' Invariant culture keeps "." as the decimal separator. CDec does not round, so
                ' 2.5 stays "2.5".
                aux = CDec(aVal).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
            aux = ""
        End Try

        SQLInteger = aux
    End Function

End Class
End Namespace
