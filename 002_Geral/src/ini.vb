''' <summary>
''' Reads and writes an ini-style text file: [Section] lines followed by Key=Value lines. Section
''' and key names ignore case.
''' </summary>
Public Class ini

    Public Property FicheiroIni As String = String.Empty

    ''' <summary>
    ''' Returns "" when the file, the section or the key is missing.
    ''' </summary>
    Function Ler(ByVal sSeccao As String, ByVal sChave As String) As String
        If Not IO.File.Exists(FicheiroIni) Then Return ""
        Dim lLinhas As List(Of String) = IO.File.ReadAllLines(FicheiroIni).ToList
        Dim i As Integer = ProcuraChave(lLinhas, sSeccao, sChave)
        If i < 0 Then Return ""
        Return Mid(lLinhas(i), InStr(lLinhas(i), "=") + 1).Trim
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key (and its section) when missing.
    ''' </summary>
    Function Escrever(ByVal sSeccao As String, ByVal sChave As String, ByVal sValor As String) As Boolean
        Dim lLinhas As New List(Of String)
        If IO.File.Exists(FicheiroIni) Then lLinhas = IO.File.ReadAllLines(FicheiroIni).ToList
        Dim i As Integer = ProcuraChave(lLinhas, sSeccao, sChave)
        If i >= 0 Then
            lLinhas(i) = sChave & "=" & sValor
        Else
            Dim iSeccao As Integer = lLinhas.FindIndex(Function(s) String.Equals(s.Trim, "[" & sSeccao & "]", StringComparison.OrdinalIgnoreCase))
            If iSeccao < 0 Then
                lLinhas.Add("[" & sSeccao & "]")
                lLinhas.Add(sChave & "=" & sValor)
            Else
                Dim iFim As Integer = iSeccao + 1
                Do While iFim < lLinhas.Count AndAlso Not lLinhas(iFim).Trim.StartsWith("[")
                    iFim += 1
                Loop
                lLinhas.Insert(iFim, sChave & "=" & sValor)
            End If
        End If
        IO.File.WriteAllLines(FicheiroIni, lLinhas)
        Return True
    End Function

    ''' <summary>
    ''' Index of the key's line inside the section, or -1.
    ''' </summary>
    Private Function ProcuraChave(ByVal lLinhas As List(Of String), ByVal sSeccao As String, ByVal sChave As String) As Integer
        Dim bNaSeccao As Boolean = False
        For i As Integer = 0 To lLinhas.Count - 1
            Dim sLinha As String = lLinhas(i).Trim
            If sLinha.StartsWith("[") Then
                bNaSeccao = String.Equals(sLinha, "[" & sSeccao & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf bNaSeccao AndAlso InStr(sLinha, "=") > 0 AndAlso String.Equals(Left(sLinha, InStr(sLinha, "=") - 1).Trim, sChave, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

End Class
