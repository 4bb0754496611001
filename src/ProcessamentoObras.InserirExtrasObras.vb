' Records overtime punches for site workers and removes duplicate or overlapping site punches.
' inserirExtrasObras writes each filled row of the extras array through InserirPontoObra. When
' CodigoExtra is positive and TipoHorarioAnt is 3 or more, it also recomputes the day's balance
' through somaHorasNormaisObras and saldos and inserts one more extra record. It then passes the
' result to escaloesObras. EliminarPontosRepetidosObras reads PontoObras rows ordered by employee
' and start, compares each row with the last row it kept, and deletes or trims records with direct
' SQL. Both functions route errors to a log file when MsgOk is 0, and to a message box otherwise.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module ProcessamentoObras

#Region "Variaveis"

    'Este indice é utilizado para as especialidades do obras

    'Este indice é utilizado para as especialidades do obras

    'Variavel com código trabalho periodo normal, para IN e OUT


#End Region

#Region "Extras"

    'Se o funcionário entrou e saiu num trabalho periodo normal então as horas extras inseridas antes das horas normais serão do totaldiaextras(i,3) 
    'diferente de vazio ao contrário das horas extras inseridas depois das horas normais que ficarão do totaldiaextras(i,1) ao  totaldiaextras(i,2).

    Public Function inserirExtrasObras(ByVal dt As DataTable, ByVal i As Integer, ByVal varNumeroEmpregado As Long, ByVal varData As Date, _
                                ByVal TipoHorarioAnt As Integer, ByVal HorarioAnt As Long, ByVal FaltouTodoDia As Boolean, _
                                ByVal dtMinimoHoras As Date, ByVal totaldiaFaltas As Object, _
                                ByVal dtArredondarFaltasPara As Date, ByVal varArredondarFaltasDepoisDe As Date, _
                                ByVal dtLimiteSuperiorTempoFalta As Date, ByVal Funcao As Integer, _
                                ByVal totaldiaEfectivo As Object, ByVal totaldiaextras As Object, _
                                ByVal CodigoExtra As Integer, ByVal varArredondarExtrasPara As Date, _
                                ByVal varArredondarExtrasDepoisDe As Date, ByVal varLimiteInferiorTempoExtra As Date, _
                                ByVal aTrabalhar As Boolean, ByVal HorasDia As Date, ByVal ultimoEmpregado As Boolean, ByRef blnRepetir As Boolean) As Boolean

        ' Holds the duration handed to InserirPontoObra. Midnight stands for zero time, and the
        ' variable is reset to midnight before the loop and after the balance insert.
        Dim dtTempoExtra As Date
        Dim CodigoEspEscalao As Integer
        Dim GrupoEspecialidade As Integer

        ' Keeps the saldos result so escaloesObras still receives it after dtTempoExtra is
        ' cleared. It stays at midnight when the balance branch does not run.
        Dim dtExtraSaldos As Date
        Dim blnFimNormal As Boolean

        Dim DifTempo As Date
        ' Becomes True as soon as any extras row is inserted, and is passed on to escaloesObras.
        Dim DiaFim As Boolean


        ' Any runtime error jumps to TrataErro, which reports Err.Description and leaves the
        ' function with the False set just below.
        On Error GoTo TrataErro

        inserirExtrasObras = False
        ' A zero or negative employee number returns at once, with nothing written.
        If varNumeroEmpregado <= 0 Then
            Exit Function
        End If

        dtTempoExtra = #12:00:00 AM#
        'pode ter mais que uma saída porque o empregado pode fazer extras mais que uma vez no mesmo dia resposta a um telefonema de serviço
        For i = 0 To indiceExtras

            ' A row is used only when both its duration (column 3) and its start (column 1) are
            ' later than midnight. For example, a row with start 18:00, end 20:00 and duration
            ' 2:00 is inserted, while a row whose duration is 0:00 is skipped. Columns 0 and 4 of
            ' intTotaldiaextras supply the codes, and the Boolean argument is True only when
            ' column 5 equals "1:00:00". The loop runs up to the module-level indiceExtras and
            ' uses i as its counter.
            If totaldiaextras(i, 3) > #12:00:00 AM# And totaldiaextras(i, 1) > #12:00:00 AM# Then

                dtTempoExtra = totaldiaextras(i, 3)
                DiaFim = True

                InserirPontoObra(varNumeroEmpregado, varData, totaldiaextras(i, 1), totaldiaextras(i, 2), _
                               dtTempoExtra, intTotaldiaextras(i, 0), intTotaldiaextras(i, 4), varArredondarExtrasPara, _
                               varArredondarExtrasDepoisDe, varLimiteInferiorTempoExtra, TipoHorarioAnt, totaldiaextras(i, 5) = "1:00:00", _
                              blnRepetir, 0)
            End If

        Next

        'Se ele faz horas de um trabalho já no tipo de horário noturno ENTÂO as horas extras têm oque ser a noturnas

        If CodigoExtra > 0 And TipoHorarioAnt >= 3 Then

            'O tipo de horário indica o tipo de trabalho que ele faz
            If CodNormalNoturno <> 0 Then
                ' The group comes from EspecialidadesEscaloes rows with nonzero NumeroHorasNormais
                ' and then filters the Escalao lookup on the next line. When CodNormalNoturno is
                ' 0, CodigoEspEscalao stays 0, and the balance record below is inserted with 0.
                GrupoEspecialidade = FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "Grupo", "NumeroHorasNormais <> 0", 0)

                CodigoEspEscalao = FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "Escalao", "Not NumeroHorasEscalao Is Null And NumeroHorasEscalao > '1899-12-30 12:00:00 AM' And Grupo = " & GrupoEspecialidade, 0)

            End If

            'so para aparecer nas extras
            IniArr(totaldiaEfectivo, indiceEfectivo, True)
            ' totaldiaEfectivo was reset just before this call. The value returned here is
            ' replaced by the saldos call on the next line before anything reads it.
            dtTempoExtra = somaHorasNormaisObras(varNumeroEmpregado, varData, totaldiaEfectivo, DifTempo, blnFimNormal, #12:00:00 AM#, #12:00:00 AM#)

            ' The date goes to saldos as a yyyy-MM-dd string. The time it returns is treated as
            ' the day's extra time.
            dtTempoExtra = saldos(varNumeroEmpregado, TipoHorarioAnt, HorarioAnt, Format(varData, "yyyy-MM-dd"), HorasDia, totaldiaEfectivo, False, #12:00:00 AM#, 0, 0, 1, #12:00:00 AM#)
            dtExtraSaldos = dtTempoExtra

            'dtTempoExtra so aparece nas extras se for maior que zero, é usada apenas para verificar se fez extras
            If dtTempoExtra > #12:00:00 AM# And dtTempoExtra >= varLimiteInferiorTempoExtra Then

                ' The record's start and end are both varData, the type is fixed at 2, and the
                ' flag is read from column 5 of the last extras row (indiceExtras). For example, a
                ' balance of 1:30 with a lower limit of 0:30 is inserted, while 0:20 is not.
                InserirPontoObra(varNumeroEmpregado, varData, varData, varData, dtTempoExtra, 2, CodigoExtra, _
                                           varArredondarExtrasPara, varArredondarExtrasDepoisDe, varLimiteInferiorTempoExtra, TipoHorarioAnt, totaldiaextras(indiceExtras, 5) = "1:00:00", _
                                           blnRepetir, CodigoEspEscalao)

            End If

            dtTempoExtra = #12:00:00 AM#

        Else

        End If

        'SÓ HÁ EXTRAS NOS RELOGIO OBRAS PONTO SE HOUVER ESCALOES DE EXTRAS NOS RELOGIO OBRAS PARA O EMPREGADOS

        If varNumeroEmpregado > 0 Then

            ' Runs for every positive employee number, a condition the early exit already
            ' guarantees. It receives DiaFim from the loop and the saved balance.
            escaloesObras(varNumeroEmpregado, varData, TipoHorarioAnt, HorarioAnt, totaldiaEfectivo, _
                    HorasDia, DiaFim, dtExtraSaldos, blnArredondarEntradaSaidaDia)

        End If

        Exit Function

TrataErro:

        ' With MsgOk at 0, a timestamped line naming the function is appended to ErrosWS.txt under
        ' DirectoriaAplicacao. Any other value shows a message box.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " inserirExtrasObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function

    End Function

#End Region

    ''' <summary>
    ''' Compares each punch with the last kept one. The kept punch is held in lngNEmpregado,
    ''' TipoEmissor, OrdemTrabalho, Oficina, Fase, dataInicio and datafim. Every DELETE is limited
    ''' to rows with Exportado=0. Returns True after a full pass, or False when an error reaches
    ''' TrataErro.
    ''' </summary>
    Public Function EliminarPontosRepetidosObras(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, _
                ByVal DataIni As Date, ByVal IntervaloPontosRepetidos As Date) As Boolean


        Dim dataFim As Date
        Dim dataFimAnt As Date
        Dim PontoRepetido As Boolean
        Dim dataInicio As Date
        Dim TipoEmissor As Integer
        Dim OrdemTrabalho As Long
        Dim Oficina As String
        Dim Fase As Integer

        Dim dtDados As New DataTable
        Dim intCont As Integer
        Dim lngNEmpregado As Long
        Dim strSql As String

        Dim strComp As String = ""

        On Error GoTo TrataErro

        EliminarPontosRepetidosObras = False

        ' A start employee of 0 means all employees. Otherwise the range is inclusive at both
        ' ends.
        If lngNumeroEmpregadoIni <> 0 Then
            strComp = " And PontoObras.NumeroEmpregado>=" & lngNumeroEmpregadoIni & " And PontoObras.NumeroEmpregado<=" & lngNumeroEmpregadoFim
        End If

        ' The ordering by employee and then start is required, because each row is checked only
        ' against the previously kept row. Rows without an end are excluded.
        strSql = "SELECT PontoObras.Emissor,PontoObras.OrdemTrabalho,PontoObras.Oficina,PontoObras.Fase, " & _
        "PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, PontoObras.DataHoraFim, " & _
        "PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal " & _
            "FROM PontoObras " & _
            "WHERE PontoObras.DataHoraInicio >= '" & Format(DataIni, "yyyy-MM-dd") & "' AND Not PontoObras.DataHoraFim Is null" & strComp & _
            " ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio"


        dtDados = LigacaoFastOLEDB.FastExecReader(strSql)


        lngNEmpregado = 0
        ' A midnight dataInicio means nothing is kept yet, so the first row skips every check and
        ' becomes the kept row.
        dataInicio = #12:00:00 AM#
        For intCont = 0 To dtDados.Rows.Count - 1 'ordenado por empregado,inicio
            If dataInicio <> #12:00:00 AM# Then
                ' The current row is a repeat when it has the same employee and two further tests
                ' pass. The SomaHoras value between its start and the kept start must be under
                ' IntervaloPontosRepetidos. The same value between the kept end and the kept start
                ' must also be under the interval. The current row is then deleted.
                If lngNEmpregado = dtDados.Rows(intCont).Item("NumeroEmpregado") _
                       And FuncoesWeb.SomaHoras(dtDados.Rows(intCont).Item("DataHoraInicio"), dataInicio, -1) < IntervaloPontosRepetidos _
                             And FuncoesWeb.SomaHoras(dataFim, dataInicio, -1) < IntervaloPontosRepetidos Then
                    'se início do ponto actual for inferior á fim anterior somado com o intervalo admitido para repetir o ponto 
                    'ou se inicio do ponto actual for inferior ao inicio anterior
                    strSql = "Delete from PontoObras WHERE PontoObras.Exportado=0 AND " & _
                  "PontoObras.Emissor = " & dtDados.Rows(intCont).Item("Emissor") & " AND " & _
                  "PontoObras.OrdemTrabalho = " & dtDados.Rows(intCont).Item("OrdemTrabalho") & " AND " & _
                  "PontoObras.Oficina = '" & Replace(dtDados.Rows(intCont).Item("Oficina") & "", "'", "''") & "'" & " AND " & _
                  "PontoObras.Fase = " & dtDados.Rows(intCont).Item("Fase") & " AND " & _
                  "PontoObras.NumeroEmpregado = " & dtDados.Rows(intCont).Item("NumeroEmpregado") & " And " & _
                  "PontoObras.DataHoraInicio = '" & Format(dtDados.Rows(intCont).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"
                    LigacaoFastOLEDB.FastExecNonQuery(strSql)

                    PontoRepetido = True

                Else
                    ' When the current row has the same employee and the same end as the kept row,
                    ' the kept row is trimmed. Its end becomes the current start, and its original
                    ' end is set to the current DataHoraIniOriginal, or to the current start when
                    ' that field is null. The current row is not deleted and becomes the new kept
                    ' row.
                    If lngNEmpregado = dtDados.Rows(intCont).Item("NumeroEmpregado") And datafim = dtDados.Rows(intCont).Item("DataHoraFim") Then
                        'este é um ponto noturno vendo se é ainda possivel fazer update do fim
                        If Not IsDBNull(dtDados.Rows(intCont).Item("DataHoraIniOriginal")) Then
                            dataFimAnt = dtDados.Rows(intCont).Item("DataHoraIniOriginal")
                        Else
                            dataFimAnt = dtDados.Rows(intCont).Item("DataHoraInicio")
                        End If

                        strSql = "Update PontoObras SET PontoObras.DataHoraFim = '" & Format(dtDados.Rows(intCont).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'" & _
                            ", PontoObras.DataHoraFimOriginal = '" & Format(dataFimAnt, "yyyy-MM-dd HH:mm:ss") & "'" & _
                             " WHERE PontoObras.Emissor = " & TipoEmissor & _
                  " AND PontoObras.OrdemTrabalho = " & OrdemTrabalho & " AND PontoObras.Oficina = '" & Replace(Oficina, "'", "''") & "'" & " AND PontoObras.Fase = " & Fase & _
                  " AND PontoObras.NumeroEmpregado = " & Str(lngNEmpregado) & " AND PontoObras.DataHoraInicio = '" & Format(dataInicio, "yyyy-MM-dd HH:mm:ss") & "'"
                        LigacaoFastOLEDB.FastExecNonQuery(strSql)
                    Else
                        ' The current row is deleted when it belongs to the same employee and
                        ' either of two conditions holds. Its start may equal its own end. Or it
                        ' may match the kept Emissor, OrdemTrabalho and Oficina while its own
                        ' length by SomaHoras is under the interval. Fase is not compared in this
                        ' test.
                        If lngNEmpregado = dtDados.Rows(intCont).Item("NumeroEmpregado") _
                              And (dtDados.Rows(intCont).Item("DataHoraInicio") = dtDados.Rows(intCont).Item("DataHoraFim") _
                                Or (TipoEmissor = dtDados.Rows(intCont).Item("Emissor") And OrdemTrabalho = dtDados.Rows(intCont).Item("OrdemTrabalho") _
                                        And Oficina = dtDados.Rows(intCont).Item("Oficina") & "" _
                                        And FuncoesWeb.SomaHoras(dtDados.Rows(intCont).Item("DataHoraFim"), dtDados.Rows(intCont).Item("DataHoraInicio"), -1) < IntervaloPontosRepetidos)) Then

                            strSql = "Delete from PontoObras WHERE PontoObras.Exportado=0 AND " & _
                              "PontoObras.Emissor = " & dtDados.Rows(intCont).Item("Emissor") & " AND " & _
                              "PontoObras.OrdemTrabalho = " & dtDados.Rows(intCont).Item("OrdemTrabalho") & " AND " & _
                              "PontoObras.Oficina = '" & Replace(dtDados.Rows(intCont).Item("Oficina") & "", "'", "''") & "'" & " AND " & _
                              "PontoObras.Fase = " & dtDados.Rows(intCont).Item("Fase") & " AND " & _
                              "PontoObras.NumeroEmpregado = " & dtDados.Rows(intCont).Item("NumeroEmpregado") & " And " & _
                              "PontoObras.DataHoraInicio = '" & Format(dtDados.Rows(intCont).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                            LigacaoFastOLEDB.FastExecNonQuery(strSql)
                            PontoRepetido = True
                        Else

                            'eliminar este ponto
                            If lngNEmpregado = dtDados.Rows(intCont).Item("NumeroEmpregado") And dtDados.Rows(intCont).Item("DataHoraInicio") = dataInicio Then

                                ' A row that starts exactly when the kept row starts is handled in
                                ' two ways. If it ends later, the DELETE uses the current row's
                                ' keys. Otherwise it uses the kept row's keys. In both cases the
                                ' kept values stay as they are for the next comparison.
                                If dtDados.Rows(intCont).Item("DataHoraFim") > datafim Then

                                    strSql = "Delete from PontoObras WHERE PontoObras.Exportado=0 AND " & _
                                "PontoObras.Emissor = " & dtDados.Rows(intCont).Item("Emissor") & " AND " & _
                                "PontoObras.OrdemTrabalho = " & dtDados.Rows(intCont).Item("OrdemTrabalho") & " AND " & _
                                "PontoObras.Oficina = '" & Replace(dtDados.Rows(intCont).Item("Oficina") & "", "'", "''") & "'" & " AND " & _
                                "PontoObras.Fase = " & Str(dtDados.Rows(intCont).Item("Fase")) & " AND " & _
                                "PontoObras.NumeroEmpregado = " & dtDados.Rows(intCont).Item("NumeroEmpregado") & " And " & _
                                "PontoObras.DataHoraInicio = '" & Format(dataInicio, "yyyy-MM-dd HH:mm:ss") & "'"

                                    LigacaoFastOLEDB.FastExecNonQuery(strSql)

                                Else
                                    'delete e então ficará attendance/contin. em presença ou ficará como está
                                    'Delete único ou delete da 1ª parte dum contin.
                                    strSql = "Delete from PontoObras WHERE PontoObras.Exportado=0 AND " & _
                                    "PontoObras.Emissor = " & Str(TipoEmissor) & " AND " & "PontoObras.OrdemTrabalho = " & OrdemTrabalho & " AND " & "PontoObras.Oficina = '" & Replace(Oficina, "'", "''") & _
                      "' AND " & "PontoObras.Fase = " & Fase & " AND " & "PontoObras.NumeroEmpregado = " & lngNEmpregado & " And " & _
                      "PontoObras.DataHoraInicio = '" & Format(dataInicio, "yyyy-MM-dd HH:mm:ss") & "'"

                                    LigacaoFastOLEDB.FastExecNonQuery(strSql)

                                End If
                                PontoRepetido = True

                            End If

                        End If

                    End If
                End If
            End If
            ' Only rows not flagged as repeats replace the kept values, including rows left after
            ' the trim branch. When Fase is null, the previous Fase is carried over.
            If Not PontoRepetido Then

                lngNEmpregado = dtDados.Rows(intCont).Item("NumeroEmpregado")
                TipoEmissor = dtDados.Rows(intCont).Item("Emissor")
                OrdemTrabalho = dtDados.Rows(intCont).Item("OrdemTrabalho")
                Oficina = dtDados.Rows(intCont).Item("Oficina") & ""
                If Not IsDBNull(dtDados.Rows(intCont).Item("Fase")) Then
                    Fase = dtDados.Rows(intCont).Item("Fase")
                End If
                dataInicio = dtDados.Rows(intCont).Item("DataHoraInicio")
                datafim = dtDados.Rows(intCont).Item("DataHoraFim")

            End If

            ' The flag is cleared so each row is judged on its own.
            PontoRepetido = False

        Next

        ' Empties the table read at the start once the pass is finished.
        dtDados.Clear()

        Return True

TrataErro:

        ' Same reporting as in inserirExtrasObras. The function returns with the False set at the
        ' start.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EliminarPontosRepetidosObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

End Module
