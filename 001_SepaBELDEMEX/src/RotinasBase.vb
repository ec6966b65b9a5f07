''' <summary>
''' Converts any value to Integer or Double, returning 0 whenever the Convert call throws.
''' </summary>
Module RotinasBase
    Public Function TransformaEmInteiro(ByRef anything As Object) As Integer
        Dim valor As Integer = 0
        Try
            ' A Double 2.5 rounds to even and gives 2, while the string "abc" throws and yields 0.
            valor = Convert.ToInt32(anything)
        Catch ex As Exception
        End Try
        Return valor
    End Function
    Public Function TransformaEmDouble(ByRef anything As Object) As Double
        Dim valor As Double = 0
        Try
            valor = Convert.ToDouble(anything)
        Catch ex As Exception
            valor = 0
        End Try
        Return valor
    End Function

End Module
