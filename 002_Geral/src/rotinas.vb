''' <summary>
''' Returns valor.ToString, or an empty string when that call throws, as it does for Nothing.
''' </summary>
Module Rotinas


    Function transformaEmString(ByVal valor As Object) As String
        Dim myResultado As String = String.Empty
        Try
            myResultado = valor.ToString
        Catch ex As Exception
            myResultado = ""
        End Try
        Return myResultado
    End Function

End Module
