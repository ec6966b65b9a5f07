Imports System.IO

Public Class Log_file

    ''' <summary>
    ''' An empty path writes to a daily file in the PUBLIC folder, e.g.
    ''' isiLog_05-Mar-&lt;year&gt;.txt. The month name follows the current culture. Only IOException
    ''' returns False; other exceptions propagate.
    ''' </summary>
    Function Log_escrever(ByVal sPercursoFicheiro As String, ByVal sMensagem As String) As Boolean

        Dim sFicheiro As String = sPercursoFicheiro
        If sFicheiro.Trim = "" Then sFicheiro = Environment.GetEnvironmentVariable("PUBLIC") & "\isiLog_" & Date.Today.ToString("dd-MMM-yyyy") & ".txt"

        Dim sw As StreamWriter = Nothing

        Try
            ' Check if file already exists. If not, create file. 
            If Not File.Exists(sFicheiro) Then
                sw = File.CreateText(sFicheiro)
            Else
                ' Open text file for writing (append to existing file). 
                sw = File.AppendText(sFicheiro)
            End If
            ' Write to text file.
            sw.WriteLine(Date.Now() & ":" & sMensagem)
            Return True
        Catch ex As IOException
            Return False
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Function

End Class
