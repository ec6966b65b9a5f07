''' <summary>
''' Holds application-wide constants, alert colors and one shared session reference, which stays
''' Nothing until assigned.
''' </summary>
Module Variaveis
    Public Const sNomeAplicacao As String = "isiSepaBeldemex"
    Public Const iNumeroAplicacao As Integer = 14


    Public myboxAlertBackColor As System.Drawing.Color = System.Drawing.Color.FromArgb(0, 115, 198)
    Public myboxAlertForeColor As System.Drawing.Color = System.Drawing.Color.White

    Public mySession As cl_sessao
End Module
