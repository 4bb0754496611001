' Runs queued rows of the sisEventos table in a polling loop. The load handler picks the
' event-type filter and poll interval from IntOperacao and from sisConfiguracaoGeral. For
' operation 32 or PrmOperaPEvExecGr, it then calls Timer_Timer repeatedly until sair becomes True.
' Each pass that is due reads the matching rows and dispatches each one by TipoEvento to a
' processing routine; it then logs to WelnoLia.Ini, stamps FixaTiposEventos, and deletes or marks
' the row. The fields sair, dtTime2, strFiltroEventos and dtTimeUltimaAccao carry state between
' passes, and Form_Unload ends the loop by setting sair before closing the form.
Imports WelnoLia.LordaVex
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql

Public Class frmLogExecucao

    Private LogExecucao_Hide As Boolean

    ''' <summary>
    ''' Start of the last pass that ran. It begins at Date's default value, so the first Timer_Timer
    ''' call finds the interval already elapsed.
    ''' </summary>
    Private dtTime2 As Date
    ''' <summary>
    ''' Time of the last logged action. Its default value makes the one-hour test after the first
    ''' pass true whenever DirectoriaAplicacao is set.
    ''' </summary>
    Private dtTimeUltimaAccao As Date
    ''' <summary>
    ''' Loop control for load: while it is False, Timer_Timer keeps being called. An error in a pass
    ''' or a call to Form_Unload sets it True.
    ''' </summary>
    Dim sair As Boolean
    Dim strAccao As String
    ''' <summary>
    ''' SQL condition on sisEventos.TipoEvento, built in load and shortened in Timer_Timer once a
    ''' PrmEventoPE row has run.
    ''' </summary>
    Dim strFiltroEventos As String
    Dim dtPeriodicidadeEventos As Date
    Dim dtTime As Date

    Private Declare Function GetTickCount Lib "kernel32" () As Long

    Private Sub frmLogExecucao_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo TrataErro

        ' Stays False when neither connection setting applies, so the configured interval is not
        ' read and the 10-second default holds.
        Dim BAcessoBaseEventos As Boolean
        Dim strPeriodicidadeEventos As String

        sair = True
        ' The whole time of day is used as the poll interval, so this default means one pass at
        ' most every 10 seconds.
        dtPeriodicidadeEventos = #12:00:10 AM#

        If BaseAccessCronos <> "" Then
            BAcessoBaseEventos = True
        ElseIf BaseSqlCronos <> "" Then
            If strServidor <> "" Then
                BAcessoBaseEventos = True
            Else
                BAcessoBaseEventos = False
            End If
        End If

        ' The three group operations query type 18 instead of 16; every other operation queries 16
        ' instead of 18.
        strFiltroEventos = IIf(IntOperacao = PrmOperaPEvREmGr Or IntOperacao = PrmOperaPEvREmGrAuto Or IntOperacao = PrmOperaPEvExecGr, "sisEventos.TipoEvento in(11,12,13,14,15,17,18,19)", "sisEventos.TipoEvento in(11,12,13,14,15,16,17,19)")

        If IntOperacao = PrmOperaPEvREmGr Then 'Verificação
            strAccao = "Processamento do ponto em curso"
        ElseIf IntOperacao = PrmOperaPEvREmGrAuto Then 'Verificação
            strAccao = "Processamento obras em curso"
        ElseIf IntOperacao = 32 Or IntOperacao = PrmOperaPEvExecGr Then 'verificação
            sair = False
            strAccao = "Execução de eventos."
            LogExecucao_Hide = True
        Else
            strAccao = "Verificação em curso"
        End If

        'ver periodicidade a correr os eventos
        If BAcessoBaseEventos Then
            strPeriodicidadeEventos = FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "PeriodicidadeEventos", "Codigo=1", "")
            If strPeriodicidadeEventos <> "" Then
                ' The whole time of day of this value is read later, so "00:01:30" polls every 90
                ' seconds and "00:05:00" every 300 seconds.
                dtPeriodicidadeEventos = Format$(CDate(strPeriodicidadeEventos), "HH:mm:ss")
            End If
        End If

        ' This loop runs inside the load handler, so load does not return until a pass fails or
        ' Form_Unload sets sair. Timer_Timer returns at once while the interval has not passed.
        While sair <> True
            Timer_Timer()
        End While

        GoTo FuncSair
TrataErro:
        ' Errors in load are shown only when MsgOk is 2; otherwise they are dropped.
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (Form_Load): " & Err.Description, vbCritical, "Erro")
        End If
FuncSair:
    End Sub

    Private Sub Form_Resize()
        On Error Resume Next

        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            Me.LogExecucao_Hide = True
        End If
    End Sub

    Private Sub sysTray_MouseDown(ByVal Index As Integer, ByVal Button As Integer, _
                         ByVal Id As Long)
        ' Button values 2 and 1 lead to the same unload; any other value does nothing.
        If Button = 2 Then
            Call Form_Unload(0)
        ElseIf Button = 1 Then
            Call Form_Unload(0)
        End If
    End Sub

    ''' <summary>
    ''' One poll pass: it skips when too soon, otherwise queries pending rows, runs each by type,
    ''' then logs, stamps and removes it. i records the step reached so the error log shows where a
    ''' pass failed.
    ''' </summary>
    Private Sub Timer_Timer()
        On Error GoTo TrataErro
        Dim i As Integer
        Dim TT As Long
        Dim tblEventos As New DataTable
        Dim bVer As Boolean
        Dim b As Integer, bExecutado As Boolean, Accao As String, accao2 As String, FiltroTipoEvento As String

        FiltroTipoEvento = ""
        accao2 = ""

        ' If the clock has moved back, resetting the start makes TT 0, so this pass is skipped
        ' unless the interval is zero.
        If Now < dtTime2 Then dtTime2 = Now
        TT = DateDiff(DateInterval.Second, dtTime2, Now)

        'Sair Valor de Retorno Erro
        i = 1

        ' Example: with an interval of 00:00:10, TotalSeconds is 10, so a call 7 seconds after the
        ' last pass exits here, while one 12 seconds after continues.
        If TT < dtPeriodicidadeEventos.TimeOfDay.TotalSeconds Then Exit Sub
        dtTime2 = Now

        ' Because And binds tighter than Or in SQL, the appended clause selects type 14 rows
        ' without the Contador, Status and null conditions.
        If InStr(strFiltroEventos, ",14") Then
            FiltroTipoEvento = " Or sisEventos.TipoEvento=14 "
        End If
        ' Contador is returned as Evento, the key later used to delete or mark each row. Rows need
        ' all four range fields non-null.
        Accao = "Select Contador As Evento, NumeroEmpregado, Data, TipoEvento, EmpregadoIni, EmpregadoFim, DataInicio, DataFim, Parametros From sisEventos Where sisEventos.Contador > 0 And (sisEventos.Status Is Null Or sisEventos.TipoEvento<>19) And " & strFiltroEventos & " And (Not EmpregadoIni Is Null And Not EmpregadoFim Is Null And Not DataInicio Is Null And Not DataFim Is Null)" & FiltroTipoEvento
        tblEventos = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Accao)

        If tblEventos.Rows.Count > 0 Then
            '''''se chegar a execução parar executador
            If DirectoriaAplicacao <> "" Then
                ' b is still 0 here, so this line names only the first row's type.
                FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", Now & " " & "Execução evento " & tblEventos.Rows(b).Item("TipoEvento") & " operação " & IntOperacao)
            End If
        End If


        For b = 0 To tblEventos.Rows.Count - 1

            i = 2
            If tblEventos.Rows(b).Item("TipoEvento") = PrmEventoRecPon Then 'Recolha do ponto
                accao2 = "Execução do evento 11, 'Recolha do ponto' em curso"

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoProcPon Then 'Verificação
                If Not IsDBNull(tblEventos.Rows(b).Item("EmpregadoIni")) And Not IsDBNull(tblEventos.Rows(b).Item("EmpregadoFim")) Then
                    accao2 = "Proc. ponto entre " & tblEventos.Rows(b).Item("DataInicio") & " e " & tblEventos.Rows(b).Item("DataFim") & ", Filtro: >= " & tblEventos.Rows(b).Item("EmpregadoIni") & " e <= " & tblEventos.Rows(b).Item("EmpregadoFim")
                Else
                    accao2 = "Proc. ponto entre " & tblEventos.Rows(b).Item("DataInicio") & " e " & tblEventos.Rows(b).Item("DataFim")
                End If

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoProcObras Then 'Proc obras
                accao2 = "Proc. obras entre " & tblEventos.Rows(b).Item("DataInicio") & " e " & tblEventos.Rows(b).Item("DataFim")
            Else
                If tblEventos.Rows(b).Item("TipoEvento") = PrmEventoPE Or tblEventos.Rows(b).Item("TipoEvento") = PrmEventoRecMar Then
                    accao2 = "Execução do evento " & tblEventos.Rows(b).Item("TipoEvento") & ", 'verificação' em curso"
                End If
            End If

            ' With bVer True, the row is stamped and deleted after dispatch; the PrmEventoPE and
            ' PrmEventoExecMde branches set it False to keep the row.
            bVer = True
            If tblEventos.Rows(b).Item("TipoEvento") = PrmEventoRecPon Then 'recolha
                i = PrmEventoRecPon

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoProcPon Then 'Verificação
                i = PrmEventoProcPon
                If ProcessamentoPonto(False, tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), tblEventos.Rows(b).Item("Evento"), "") = True Then
                    ' 121 and 122 record in the step marker whether ProcessamentoPonto succeeded
                    ' or failed.
                    i = 121
                Else
                    i = 122
                End If
                bExecutado = True

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoProcObras Then 'Proc obras
                ProcessamentoObras.ProcessamentoExtrasObras(tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), 0, 0, "", "", tblEventos.Rows(b).Item("Evento"))

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoPE And IntOperacao <> 32 Then 'integração
                i = PrmEventoPE
                bExecutado = PontoPrevisto(tblEventos.Rows(b).Item("Evento") + 1)
                ' Dropping ",14" removes 14 from the IN list and stops the extra Or clause on
                ' later passes; this row is not deleted.
                strFiltroEventos = Replace(strFiltroEventos, ",14", "")
                bVer = False
            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoRecMar Then
                i = PrmEventoRecMar
                ' The SQL routine is used only when an SQL database is configured and TemCampo
                ' finds Horario1 in DiasProcEmpregado.
                If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
                    DiasProcessamentoEmpregadoSql(tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), True, tblEventos.Rows(b).Item("TipoEvento"), tblEventos.Rows(b).Item("Evento"), 0)
                Else
                    DiasProcessamentoEmpregado(tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), True, tblEventos.Rows(b).Item("TipoEvento"), tblEventos.Rows(b).Item("Evento"), 0)
                End If
                bVer = True

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = 16 Then
                ' Type 16 rows run nothing but still reach Seguinte with bVer True, so they are
                ' stamped and deleted.
                GoTo Seguinte

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoVerHI_HF Then
                i = PrmEventoVerHI_HF
                VerHoraInicioFimDia(tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), tblEventos.Rows(b).Item("Evento"))

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoFaltasPontoWeb Then
                i = PrmEventoFaltasPontoWeb
                inserirFaltasPontoWeb(tblEventos.Rows(b).Item("EmpregadoIni"), tblEventos.Rows(b).Item("EmpregadoFim"), tblEventos.Rows(b).Item("DataInicio"), tblEventos.Rows(b).Item("DataFim"), tblEventos.Rows(b).Item("Evento"), "")

            ElseIf tblEventos.Rows(b).Item("TipoEvento") = PrmEventoExecMde Then
                RunCronosMde(tblEventos.Rows(b).Item("Parametros"))

                'Actualiza estado do evento conforme registo
                FuncoesWeb.AlteraCampoTabela("sisEventos", "Status", 1, "Contador=" & tblEventos.Rows(b).Item("Evento"))
                ' The row is kept with Status 1; the query's Status test drops it from later
                ' passes only when its type is 19.
                bExecutado = True
                bVer = False
            End If

Seguinte:
            ' bExecutado is not reset between rows, so once any row sets it, later rows in the
            ' same pass also write accao2 to the log.
            If DirectoriaAplicacao <> "" And bExecutado Then
                i = 3
                FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", Now & " " & accao2)
                dtTimeUltimaAccao = Now
            End If

            If bVer Then
                i = 4
                FuncoesWeb.AlteraCampoTabela("FixaTiposEventos", "UltimaExecucao", "'" & Format$(Now, "yyyy-MM-dd HH:mm") & "'", "TipoEvento=" & tblEventos.Rows(b).Item("TipoEvento"))

                'tira o evento da tabela para não ficar em loop
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From sisEventos Where Contador=" & tblEventos.Rows(b).Item("Evento"))
            End If
        Next

        tblEventos.Clear()

        i = 5
        ' Example: in PrmOperaPEvExecGr mode, with a last action 20 minutes ago and nothing
        ' executed in this pass, the first test fails and the form unloads, which ends the load
        ' loop.
        If DirectoriaAplicacao <> "" And DateDiff(DateInterval.Hour, dtTimeUltimaAccao, Now) >= 1 Then
            i = 6
            dtTimeUltimaAccao = Now
        ElseIf IntOperacao = PrmOperaPEvExecGr And bExecutado = False Then
            i = 7
            Form_Unload(0)
        End If
        i = 8
        ' The log file kept during the pass is deleted at its end, unless IntOperacao is 32 and
        ' MsgOk is non-zero.
        If Dir$(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" And (IntOperacao <> 32 Or MsgOk = 0) Then Kill(DirectoriaAplicacao & "\WelnoLia.Ini")

        Exit Sub
TrataErro:
        ' The error line holds step marker i, the last action text and the time. Setting sair
        ' stops the loop in load.
        FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LogExecucao(" & i & ") " & accao2 & "" & Now() & " " & Err.Description)
        sair = True
    End Sub

    ''' <summary>
    ''' Closing takes two stages: the first call sets sair and calls itself, and the second call,
    ''' seeing sair True, deletes the log file and closes the form.
    ''' </summary>
    Private Sub Form_Unload(ByVal Cancel As Integer)
        On Error GoTo TrataErro
        If sair = False Then
            ' The three group operations close without asking; the others ask the user.
            If IntOperacao = PrmOperaPEvREmGr Or IntOperacao = PrmOperaPEvREmGrAuto Or IntOperacao = PrmOperaPEvExecGr Then
                sair = True
                If Dir$(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
                Call Form_Unload(0)
            ElseIf MsgBox("Deseja Sair da Aplicação?", 36, "Sair") = vbYes Then
                sair = True
                If Dir$(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
                Call Form_Unload(0)
            Else
                ' Cancel is passed by value, so this assignment does not reach the caller.
                Cancel = -1
            End If
        Else
            If Dir$(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
            Me.Close()
        End If
        Exit Sub
TrataErro:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns an empty string whatever Msg is; Tempo holds the seconds since dtTime.
    ''' </summary>
    Public Function MostrarEvolucao(ByVal Msg As String) As Object

        Dim Tempo As Long

        MostrarEvolucao = ""

        Tempo = DateDiff(DateInterval.Second, dtTime, Now)

    End Function

End Class
