Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento
    ''' <summary>
    ''' Expects strSql to return the columns Data, NumeroEmpregado, CentroCusto and
    ''' CentroCustoActual, with rows grouped by NumeroEmpregado so the per-employee progress count
    ''' stays right.
    ''' </summary>
    Public Sub DiasProcessamentoEmpregado2(ByVal strSql As String, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal blnVariosHorariosporDia As Boolean, ByVal intTipoEvento As Integer)
        'processa por empregado
        On Error GoTo TrataErro
        Dim blnFeriado As Boolean, blnVesperaFeriado As Boolean
        Dim intHorario As Integer
        Dim rsProcess As New DataTable
        Dim datInicio As Date, rsProcessHorario As New DataTable
        Dim i As Integer, intDiaSemana As Integer, intHorario2 As Integer, intHorario3 As Integer
        Dim ReAnt As Long, recAfect As Long, Causa As String, strIlike As String

        'se a base de dados fôr SQL server, adaptação para comparação de datas (a função format em SQl Server dá erro)
        If Principal.BaseSqlCronos <> "" Then
            strIlike = "'"
        Else
            strIlike = "#"
        End If

        'testa se o campo Data de HorarioEmpregado é null
        Dim StrTmp As String = "Update HorarioEmpregado Set HorarioEmpregado.Data = Cast(HorarioEmpregado.DataVigor As Date) Where HorarioEmpregado.Data Is Null"
        ' This backfill runs only on SQL Server, since it uses the Cast syntax.
        If Principal.BaseSqlCronos <> "" Then
            FastExecNonQuery(StrTmp)
        End If
        'Query com a designação das datas verdadeira para cada dia
        Dim Fronteira As Date
        Dim blnProcessamentoVesperaFeriado As Boolean = LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0)

        rsProcess = FastExecReader(strSql)
        Dim lngCount As Long = 0
        ' Falls back to noon as the day boundary when the setting cannot be read.
        Fronteira = LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")
        Dim intTmp As Integer
        ReAnt = 0
        datInicio = Nothing
        For i = 0 To rsProcess.Rows.Count - 1
            If ReAnt <> rsProcess.Rows(i).Item("NumeroEmpregado") Then intHorario = 0 'vai verificar se há horários alterados
            Causa = ""
            ' Reset for each row. "*" is passed to DiaFeriado when no territorial zone is looked
            ' up, and is also the lookup's fallback.
            Dim ZTCC As String = "*"
            ' The cost-centre zone is looked up only when the stored centre is missing or differs
            ' from the current one. Equal centres keep "*".
            If IsDBNull(rsProcess.Rows(i).Item("CentroCusto")) And Not IsDBNull(rsProcess.Rows(i).Item("CentroCustoActual")) Then
                Causa = rsProcess.Rows(i).Item("CentroCustoActual")
                ZTCC = LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(Causa, "'", "''") & "'", "*")
            ElseIf Not IsDBNull(rsProcess.Rows(i).Item("CentroCustoActual")) Then
                Causa = rsProcess.Rows(i).Item("CentroCustoActual")
                If rsProcess.Rows(i).Item("CentroCusto") <> rsProcess.Rows(i).Item("CentroCustoActual") Then
                    ZTCC = LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(Causa, "'", "''") & "'", "*")
                End If
            End If

            ' When the setting is off, blnVesperaFeriado is never assigned and stays False, so
            ' code -3 is never produced.
            If blnProcessamentoVesperaFeriado Then
                blnVesperaFeriado = Funcoes.DiaFeriado(DateAdd(DateInterval.Day, 1, rsProcess.Rows(i).Item("Data")), ZTCC)
            End If

            blnFeriado = Funcoes.DiaFeriado(rsProcess.Rows(i).Item("Data"), ZTCC)

            ' Day codes are -1 for a holiday, -3 for the eve of a holiday, or Weekday 1 to 7
            ' (Sunday = 1). A holiday outranks an eve.
            If blnFeriado Then
                intDiaSemana = -1
            Else
                If blnVesperaFeriado Then
                    intDiaSemana = -3
                Else
                    intDiaSemana = Weekday(rsProcess.Rows(i).Item("Data"))
                End If
            End If

            If intDiaSemana <> -1 And ZTCC <> "*" Then 'adicionada 20.06.2013
                If blnProcessamentoVesperaFeriado Then
                    blnVesperaFeriado = Funcoes.DiaFeriado(DateAdd(DateInterval.Day, 1, rsProcess.Rows(i).Item("Data")), ZTCC)
                End If
                blnFeriado = Funcoes.DiaFeriado(rsProcess.Rows(i).Item("Data"), ZTCC)
                'Alterado 24-03-08
                If blnFeriado Then
                    intDiaSemana = -1
                Else
                    If blnVesperaFeriado Then
                        intDiaSemana = -3
                    Else
                        intDiaSemana = Weekday(rsProcess.Rows(i).Item("Data"))
                    End If
                End If
            End If

            intTmp = intHorario

            'Introduzido dia 24.07.2014
            'Caso a data anterior do empregado seja menor ou caso o horário que se anteriormente verificou seja 0 ou null vai buscar o horário
            'há caso em que para o dia de processamento atual e empregado actual o horário anterior é 0, logo vai tentar obtê-lo outra vez
            'convêm retornar isto de forma a testar se há impacto em situações em que uma linha por dia num turno de largos dias por linha..
            'está a aumentar a performance!
            If datInicio <= rsProcess.Rows(i).Item("Data") Or intHorario = 0 Then
                intHorario = Funcoes.verHorarioEmpregadoData(rsProcess.Rows(i).Item("NumeroEmpregado"), rsProcess.Rows(i).Item("Data"), datInicio, intTmp, intDiaSemana, blnVariosHorariosporDia, intHorario2, intHorario3)
            Else
                intTmp = Funcoes.VerificarHorarioDiaTrabalho(intTmp, rsProcess.Rows(i).Item("Data"), intDiaSemana)
            End If

            ' The CentroCusto column is overwritten only when a current cost centre exists.
            If Causa = "" Then
                ' strIlike wraps both the boundary time and the yyyy-MM-dd date, so the same
                ' statement works with either database's date literal syntax.
                recAfect = FastExecNonQuery("Update DiasProcEmpregado Set FronteiraInicioFimDia=" & strIlike & Fronteira & strIlike & ", DiadeSemana=" & intDiaSemana & ", Horario=" & intHorario & ", Horario2=" & intHorario2 & ", Horario3=" & intHorario3 & ", HorarioDiaTrabalho=" & intTmp & " WHERE DiasProcEmpregado.NumeroEmpregado=" & rsProcess.Rows(i).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strIlike & Format(rsProcess.Rows(i).Item("Data"), "yyyy-MM-dd") & strIlike)
            Else
                recAfect = FastExecNonQuery("Update DiasProcEmpregado Set FronteiraInicioFimDia=" & strIlike & Fronteira & strIlike & ", DiadeSemana=" & intDiaSemana & ", Horario=" & intHorario & ", Horario2=" & intHorario2 & ", Horario3=" & intHorario3 & ", HorarioDiaTrabalho=" & intTmp & ", CentroCusto='" & Replace(Causa, "'", "''") & "'" & " WHERE DiasProcEmpregado.NumeroEmpregado=" & rsProcess.Rows(i).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strIlike & Format(rsProcess.Rows(i).Item("Data"), "yyyy-MM-dd") & strIlike)
            End If

            'NOTA: num empreendimento com câmaras e colaboradores isento de batimento fixo, no cronos winents este processamento tem custo muito elevado, 
            'na realização de processamentos - deve ser avaliado!

            If ReAnt <> rsProcess.Rows(i).Item("NumeroEmpregado") Or i = 0 Then
                lngCount = lngCount + 1
                'avalia se é para indicar o número de registos a processar, isto apenas para eventos de tipo consolida
                'uma descrição no evento indicaria que se trata de um cálculo, assim conseguiriamos apresentar o evento correcto
                If intTipoEvento <> 14 Then 'foi adicionado IF 21.10.2011 - AtualizaEco, tipo 14, não retorna total de registos ou o número de empregados, apresenta registos a processar...
                    ' Events of type 14 skip progress logging.
                    sisEventosLog(Principal.lngEvento, rsProcess.Rows(i).Item("NumeroEmpregado"), Principal.lngTotalEmpregados, lngCount, dtIniProcessamento, "A verificar.")
                End If
            End If

            ReAnt = rsProcess.Rows(i).Item("NumeroEmpregado")
        Next
        rsProcess.Clear()
        Exit Sub

' Any error stops the loop, so rows already updated stay updated and the rest are left untouched.
' The error is written to ErrosWS.txt when MsgOk is 0 and shown in a message box otherwise.
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamento2() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub
End Module
