''' <summary>
''' Answers the modal dialogs opened by code that a test runs on its own thread. ComDialogos runs
''' acao while a System.Windows.Forms.Timer, which ticks inside the dialogs' message loops, looks
''' for a new modal form: a message box is closed and its text recorded; any other dialog takes the
''' next answer of respostas, in the order the dialogs open. A String is typed into the dialog's
''' TextBox (under Mono an InputBox is a plain Form) and OK pressed; Nothing presses Cancel; a
''' delegate such as Sub(f As Form) is run on the dialog and must close it. A dialog left without an
''' answer is closed and "?" plus its title recorded; a failing answer records "!" plus the error.
''' Returns the texts recorded, in order.
''' </summary>
Public Module Dialogos

    Public Function ComDialogos(ByVal acao As Action, ByVal ParamArray respostas() As Object) As List(Of String)
        Dim lTextos As New List(Of String)
        ' A lone Nothing reaches the ParamArray as a Nothing array: one Cancel.
        Dim qRespostas As New Queue(Of Object)(If(respostas, {Nothing}))
        Dim lVistos As New List(Of Form)
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick,
                Sub()
                    Dim oDialogo As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not lVistos.Contains(f))
                    If oDialogo Is Nothing Then Exit Sub
                    lVistos.Add(oDialogo)
                    Try
                        If oDialogo.GetType.Name = "MessageBoxForm" Then
                            lTextos.Add(CStr(oDialogo.GetType.GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(oDialogo)))
                            oDialogo.Close()
                        ElseIf qRespostas.Count = 0 Then
                            lTextos.Add("?" & oDialogo.Text)
                            oDialogo.Close()
                        Else
                            Dim oResposta As Object = qRespostas.Dequeue
                            If TypeOf oResposta Is [Delegate] Then
                                CType(oResposta, [Delegate]).DynamicInvoke(oDialogo)
                            ElseIf oResposta Is Nothing Then
                                oDialogo.CancelButton.PerformClick()
                            Else
                                oDialogo.Controls.OfType(Of TextBox).First.Text = CStr(oResposta)
                                oDialogo.AcceptButton.PerformClick()
                            End If
                        End If
                    Catch ex As Exception
                        lTextos.Add("!" & ex.GetBaseException.Message)
                        oDialogo.Close()
                    End Try
                End Sub
            oTimer.Start()
            acao()
        End Using
        Return lTextos
    End Function

End Module
