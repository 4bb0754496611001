' Reclassifies an employee's works time records ("PontoObras") for one day into overtime tiers,
' and lets tier records be handed over to cover an absence. escaloesObras reads the tiers ordered
' by group and hour threshold, then walks each tier's closed records for the day. It carries hours
' between tiers and records in local accumulators, and splits or recodes records once a tier's
' band of hours is used up. AnularExtrasObras takes tier records in compensation order and marks
' them with code -2, or splits them, until the given balance is used. Both functions keep their
' work in DataTables from LigacaoFastOLEDB and write changes through the helper routines.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module ProcessamentoObras

#Region "Variaveis"

#End Region

#Region "Escaloes"
    ''' <summary>
    ''' Returns True once every tier has been walked. On a runtime error it returns the default
    ''' False after logging or showing the error. HorasDia and dtsaldo are ByVal, so values assigned
    ''' to them inside never reach the caller.
    ''' </summary>
    Public Function escaloesObras(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal TipoHorarioAnt As Integer, ByVal HorarioAnt As Long,
                                 ByVal totaldiaEfectivo As Object, ByVal HorasDia As Date, ByVal verSaldo As Boolean, ByVal dtsaldo As Date, ByVal blnArredondarEntradaSaidaDia As Boolean) As Boolean
        '*** FUNCAO: escaloes
        '*** Processa os escaloes de horas extra de acordo com as regras impostas para cada um deles 
        '*** no registo da tabela EspecialidadesEscaloes

        Dim strSql As String = ""
        Dim rsRegistos2 As New DataTable
        Dim dataExtra As Date
        Dim dataPonto As Date
        Dim DataFim As Date
        Dim i As Integer
        Dim DiaExtra As Date
        Dim Mais24h As Boolean
        ' Code of the tier that follows the current one. Records that overflow the current band
        ' are moved to it. On the last tier it is not reassigned, so it keeps the code read on the
        ' previous pass.
        Dim escalaoMAIS1 As Integer
        Dim SaldoHorasAnt As Date
        Dim Diff As Integer
        Dim EmissorObras As Integer
        Dim oficina As String
        Dim FaseObras As Integer
        Dim OrdemTrabObras As Long
        Dim EvitaExtra As Boolean
        ' Running total of numHoras over the records already processed in the current tier. It is
        ' reset to zero at the start of each tier and after a split.
        Dim dtHoraInicialRef As Date
        Dim PontoAnt As Integer
        Dim Grupo As Integer
        Dim strSql3 As String = ""
        Dim rsRegistos3 As New DataTable
        Dim EscalaoEvitaExtra As Integer
        ' Threshold of the previous tier in the same group, or zero for the first tier of a group.
        ' The band for tier i is its threshold minus this value.
        Dim TotHEscalao As Date
        Dim numHoras As Date
        Dim indice As Integer
        Dim dtHoraTemp As Date
        ' TRATAMENTO DE ERROS
        On Error GoTo TrataErrosLocal

        If CodNormalNoturno <> 0 Then
            strSql3 = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasNormais FROM EspecialidadesEscaloes " &
                        "WHERE Not EspecialidadesEscaloes.NumeroHorasEscalao Is Null And EspecialidadesEscaloes.NumeroHorasEscalao > '1899-12-30 12:00:00 AM' " &
                        "ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        Else
            strSql3 = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Grupo, 0 As NumeroHorasNormais FROM EspecialidadesEscaloes " &
                      "WHERE Not EspecialidadesEscaloes.NumeroHorasEscalao Is Null And EspecialidadesEscaloes.NumeroHorasEscalao > '1899-12-30 12:00:00 AM' " &
                      "ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        End If
        ' The ordering by Grupo then NumeroHorasEscalao matters. The TotHEscalao carry-over at the
        ' end of the loop assumes tiers of a group come in ascending threshold order.
        rsRegistos3 = LigacaoFastOLEDB.FastExecReader(strSql3)

        i = 0


        While i < rsRegistos3.Rows.Count
            ' Diff holds the group of the next tier, or 0 on the last one. Later tests compare it
            ' with the current row's Grupo to know whether an overflow can move into a tier of the
            ' same group.
            If i + 1 < rsRegistos3.Rows.Count Then
                escalaoMAIS1 = rsRegistos3.Rows(i + 1)("Escalao")
                Diff = rsRegistos3.Rows(i + 1)("Grupo")
            Else
                Diff = 0
            End If
            ' EvitaExtra is set when the previous tier's final SaldoHorasAnt equals this tier's
            ' threshold. Mais24h is set when this threshold exceeds the previous one in the group
            ' and the next tier belongs to the same group.
            EvitaExtra = (rsRegistos3.Rows(i)("NumeroHorasEscalao") = 0 Or SaldoHorasAnt = rsRegistos3.Rows(i)("NumeroHorasEscalao"))
            If Not IsDBNull(rsRegistos3.Rows(i)("Grupo")) Then
                Grupo = rsRegistos3.Rows(i)("Grupo")
            End If
            'MAIS 24H
            Mais24h = (rsRegistos3.Rows(i)("NumeroHorasEscalao") > TotHEscalao And Diff = rsRegistos3.Rows(i)("Grupo"))

            dtHoraInicialRef = #12:00:00 AM#
            PontoAnt = 0

            'BUSCO PONTOS ACTIVOS
            strSql = "SELECT PontoObras.Emissor,PontoObras.OrdemTrabalho,PontoObras.Oficina, PontoObras.NumeroEmpregado, PontoObras.Fase, " &
                 "PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, " &
                "PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras " &
                     "FROM PontoObras  WHERE PontoObras.NumeroEmpregado = " & lngNumeroEmpregado & " AND PontoObras.CodigoExtra = " & Str(rsRegistos3.Rows(i)("Escalao")) &
                     " AND PontoObras.Data = '" & Format(Data, "yyyy-MM-dd") & "' AND Not PontoObras.DataHoraFim Is Null ORDER BY PontoObras.DataHoraInicio"
            ' Only records of this tier, for this day and with an end time are read, in start-time
            ' order. The band is therefore filled from the earliest record.
            rsRegistos2 = LigacaoFastOLEDB.FastExecReader(strSql)
            indice = 0
            While indice < rsRegistos2.Rows.Count
                EmissorObras = rsRegistos2.Rows(indice)("Emissor")
                OrdemTrabObras = rsRegistos2.Rows(indice)("OrdemTrabalho")
                oficina = rsRegistos2.Rows(indice)("Oficina") & ""
                FaseObras = rsRegistos2.Rows(indice)("Fase")
                EscalaoEvitaExtra = rsRegistos2.Rows(indice)("CodigoExtra")
                dataExtra = rsRegistos2.Rows(indice)("DataHoraInicio")
                DataFim = rsRegistos2.Rows(indice)("DataHoraFim")

                ' The start and end are offered to the rounding helpers only where a punch exists
                ' at that exact time. numHoras is computed from the possibly rounded times.
                If blnArredondarEntradaSaidaDia Then
                    If TemPontoDatahora(lngNumeroEmpregado, dataExtra, 0) Then ArredondaHoraEntrada(dataExtra, #12:00:00 AM#, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
                    If TemPontoDatahora(lngNumeroEmpregado, DataFim, 0) Then ArredondaHoraSaida(DataFim, #12:00:00 AM#, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
                End If

                ' SomaHoras with -1 is used throughout as a difference: end minus start gives the
                ' record's duration.
                numHoras = FuncoesWeb.SomaHoras(DataFim, dataExtra, -1)

                ' Zero-padded "HH:mm" strings sort lexically in time order. So this caps numHoras
                ' at the stored NumeroHoras, whichever is shorter.
                If Format(rsRegistos2.Rows(indice)("NumeroHoras"), "HH:mm") < Format(numHoras, "HH:mm") Then
                    numHoras = rsRegistos2.Rows(indice)("NumeroHoras")
                End If
                ' The default is the tier threshold itself. Only the branch below replaces it with
                ' a balance from saldos.
                SaldoHorasAnt = rsRegistos3.Rows(i)("NumeroHorasEscalao")


                dtHoraTemp = #12:00:00 AM#
                ' This branch applies when the tier has no hour threshold but has normal hours.
                ' The day's normal hours and balance are recomputed for this record's interval.
                If SaldoHorasAnt = #12:00:00 AM# And rsRegistos3.Rows(i)("NumeroHorasNormais") > #12:00:00 AM# Then
                    dataPonto = Data
                    IniArr(totaldiaEfectivo, indiceEfectivo, True)

                    HorasDia = somaHorasNormaisObras(lngNumeroEmpregado, dataPonto, totaldiaEfectivo, dtHoraTemp, False, rsRegistos2.Rows(indice)("DataHoraInicio"), rsRegistos2.Rows(indice)("DataHoraFim"))
                    '*** Efectua o calculo e grava o registo de saldos
                    dtsaldo = saldos(lngNumeroEmpregado, TipoHorarioAnt, HorarioAnt, Format(dataPonto, "yyyy-MM-dd"), HorasDia, totaldiaEfectivo, False, #12:00:00 AM#, 0, 0, 1, #12:00:00 AM#)
                    ' SomaHoras with +1 and then -1 adds NumeroHorasNormais to dtsaldo and
                    ' subtracts it again.
                    SaldoHorasAnt = FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(rsRegistos3.Rows(i)("NumeroHorasNormais"), dtsaldo, 1), rsRegistos3.Rows(i)("NumeroHorasNormais"), -1)

                    ' A negative balance once the day's hours reach the normal hours, or a
                    ' positive balance within 2 minutes of the record's duration, moves the whole
                    ' record to the next tier unchanged.
                    If SaldoHorasAnt < #12:00:00 AM# And (dtHoraTemp = #12:00:00 AM# Or dtHoraTemp <> FuncoesWeb.SomaHoras(rsRegistos2.Rows(indice)("DataHoraFim"), rsRegistos2.Rows(indice)("DataHoraInicio"), -1)) And Format(HorasDia, "HH:mm") >= Format(rsRegistos3.Rows(i)("NumeroHorasNormais"), "HH:mm") Then
                        alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                    ElseIf SaldoHorasAnt > #12:00:00 AM# And (Format(SaldoHorasAnt, "HH:mm") = Format(numHoras, "HH:mm") Or DateDiff(DateInterval.Minute, numHoras, SaldoHorasAnt) <= 2) Then
                        alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                    End If
                End If
                ' A split is needed on the first record of a tier when the band (threshold minus
                ' TotHEscalao) is shorter than the record. Example: thresholds 02:00 then 04:00 in
                ' one group give a band of 2:00 for the second tier. A record from 18:00 to 21:30
                ' (3:30) then splits at 20:00.
                If (PontoAnt = 0 Or dtHoraInicialRef = #12:00:00 AM#) And Format(SaldoHorasAnt, "HH:mm") > Format(TotHEscalao, "HH:mm") And SaldoHorasAnt > #12:00:00 AM# And FuncoesWeb.SomaHoras(SaldoHorasAnt, TotHEscalao, -1) < numHoras _
                        And rsRegistos3.Rows(i)("Grupo") = Diff And escalaoMAIS1 > 0 Then
                    dataExtra = rsRegistos2.Rows(indice)("DataHoraInicio")

                    If blnArredondarEntradaSaidaDia Then
                        If PrimeiraHoraPonto(lngNumeroEmpregado, dataExtra) Then ArredondaHoraEntrada(dataExtra, #12:00:00 AM#, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
                    End If

                    ' The split point is the start plus the band width.
                    dataExtra = FuncoesWeb.SomaHoras(dataExtra, FuncoesWeb.SomaHoras(SaldoHorasAnt, TotHEscalao, -1), 1)
                    DataFim = rsRegistos2.Rows(indice)("DataHoraFim")

                    ' The record is shortened to end at the split point, and the remainder is
                    ' inserted with the next tier's code. If the split point is not before the
                    ' end, nothing changes.
                    If DataFim > dataExtra Then
                        DiaExtra = rsRegistos2.Rows(indice)("Data")
                        'ALTERAR
                        alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, dataExtra, 0, False)
                        'INSERIR NOVO RECORDSET
                        InserirNovoRegistoObra(EmissorObras, OrdemTrabObras, oficina, FaseObras, lngNumeroEmpregado, DiaExtra, dataExtra, DataFim, escalaoMAIS1, 0, dataExtra, DataFim)
                    Else

                    End If

                Else
                    ' When the next tier is the normal-night code, the record is left as it is.
                    If escalaoMAIS1 = CodNormalNoturno Then
                        escalaoMAIS1 = escalaoMAIS1
                    Else
                        ' A record already coded normal-night moves to the next tier only when
                        ' both the balance and the previous threshold are positive.
                        If rsRegistos2.Rows(indice)("CodigoExtra") = CodNormalNoturno Then
                            If dtsaldo > #12:00:00 AM# And TotHEscalao > #12:00:00 AM# Then
                                alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                            End If
                        Else
                            '11h + DIVIDIR EM 2 (Ou Mais), Sendo a 1? de 10h e o resto Ficticio
                            If Grupo = rsRegistos3.Rows(i)("Grupo") And FuncoesWeb.SomaHoras(SaldoHorasAnt, TotHEscalao, -1) < numHoras _
                                    And rsRegistos2.Rows(indice)("CodigoExtra") <> escalaoMAIS1 And numHoras <> #12:00:00 AM# Then
                                'M1
                                If dtHoraInicialRef > #12:00:00 AM# And Format(dtHoraInicialRef, "HH:mm") < Format(SaldoHorasAnt, "HH:mm") And Mais24h = True Then
                                    ' The split point is the start plus what remains of the band
                                    ' after hours already counted. Example: a band of 2:00 with
                                    ' 1:30 already counted splits 30 minutes after the start.
                                    dataExtra = CDate(Format(FuncoesWeb.SomaHoras(rsRegistos2.Rows(indice)("DataHoraInicio"), FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(SaldoHorasAnt, TotHEscalao, -1), dtHoraInicialRef, -1), 1), ""))

                                    DataFim = rsRegistos2.Rows(indice)("DataHoraFim")
                                    DiaExtra = rsRegistos2.Rows(indice)("Data")
                                    'N Pode dividir se for uma Hora de Diferenca E No fim do ponto Seguinte: IniPonto - IniEsc - UmaHora <= 2
                                    If DateDiff(DateInterval.Minute, rsRegistos2.Rows(indice)("DataHoraInicio"), dataExtra) > 2 Then
                                        ' The split happens only if the point lies inside the
                                        ' record. dtHoraInicialRef is then reset because the band
                                        ' is full.
                                        If dataExtra < DataFim Then
                                            alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, dataExtra, 0, False)
                                            InserirNovoRegistoObra(EmissorObras, OrdemTrabObras, oficina, FaseObras, lngNumeroEmpregado, DiaExtra, dataExtra, DataFim, escalaoMAIS1, 0, dataExtra, DataFim)
                                            dtHoraInicialRef = #12:00:00 AM#
                                        End If
                                    Else
                                        ' When the split point falls within 2 minutes of the
                                        ' start, the whole record is recoded instead of split.
                                        If rsRegistos2.Rows(indice)("CodigoExtra") <> escalaoMAIS1 Then
                                            alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                                            dtHoraInicialRef = #12:00:00 AM#
                                        End If
                                    End If
                                Else
                                    ' With no earlier hours counted in the tier, or once they
                                    ' already reach the threshold, the record is recoded whole,
                                    ' and only when Mais24h holds.
                                    If rsRegistos2.Rows(indice)("CodigoExtra") <> escalaoMAIS1 Then
                                        If Mais24h = True Then
                                            alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                                        End If
                                    End If

                                End If
                            Else
                                'M2
                                If EvitaExtra = True And (dataExtra <> #12:00:00 AM#) And (Not Hour(dataExtra) = Hour(rsRegistos2.Rows(indice)("DataHoraInicio"))) _
                                And dtHoraTemp = #12:00:00 AM# And rsRegistos2.Rows(indice)("CodigoExtra") <> EscalaoEvitaExtra Then
                                    ' The recoding here also needs dataExtra's hour to differ from
                                    ' the stored start hour. dataExtra holds this record's start,
                                    ' possibly rounded, or a later split point.
                                    alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                                ElseIf EvitaExtra = False And PontoAnt > 0 And (Not Hour(dataExtra) = Hour(rsRegistos2.Rows(indice)("DataHoraInicio"))) _
                                And dtHoraTemp = #12:00:00 AM# And rsRegistos2.Rows(indice)("CodigoExtra") <> EscalaoEvitaExtra Then
                                    'M3
                                    alteraRegistoObra(rsRegistos2, indice, #12:00:00 AM#, #12:00:00 AM#, escalaoMAIS1, False)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Only positive durations are added to the running total for the tier. PontoAnt
                ' counts the records processed so far.
                If numHoras > #12:00:00 AM# AndAlso numHoras <> #12:00:00 AM# Then
                    dtHoraInicialRef = FuncoesWeb.SomaHoras(dtHoraInicialRef, numHoras, 1)
                End If
                PontoAnt = PontoAnt + 1
                indice = indice + 1
            End While

            'Limpa Array
            rsRegistos2.Clear()

            'Próximo escalão
            If i < rsRegistos3.Rows.Count Then
                ' TotHEscalao becomes this tier's threshold before i advances. It is reset to zero
                ' when the next tier starts a new group, so each group's bands start from zero.
                TotHEscalao = rsRegistos3.Rows(i)("NumeroHorasEscalao")
                'NÃO APAGAR - Funcao de alta complexidade necessaria para calculo de horas extraord que atravessam "DIAS"
                i = i + 1
                If i < rsRegistos3.Rows.Count Then
                    If Grupo <> rsRegistos3.Rows(i)("Grupo") Then
                        TotHEscalao = #12:00:00 AM#
                    End If
                End If
            End If
        End While
        'Limpa Array
        rsRegistos3.Clear()

        ' Returning here keeps the normal path out of the error handler below.
        Return True

        ' TRATAMENTO DE ERROS
TrataErrosLocal:
        ' mostra mensagem
        If Principal.MsgOk = 0 Then
            'NOK ==> gravar mensagem em ficheiro
            FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " escaloesObras() " & Err.Description)
        Else
            ' The error is written to ErrosWS.txt in the application directory when
            ' Principal.MsgOk is 0, otherwise it is shown in a message box. Either way the
            ' function then ends returning False.
            MsgBox(Err.Description)
        End If

    End Function

    ''' <summary>
    ''' dtsaldo is the balance to cover for DataFalta. It is reduced as records are taken and
    ''' cleared after a split. Returns True on completion, and False after an error.
    ''' </summary>
    Public Function AnularExtrasObras(ByVal lngNumeroEmpregado As Long, ByVal DataIni As Date, DataFim As Date, ByVal DataFalta As Date, ByVal dtsaldo As Date) As Boolean
        '*** FUNCAO: AnularExtras
        '*** Parametros: lngNumeroEmpregado: Numero do empregado
        '***             DataFalta: dia em questao
        '*** Descricao: marca nos pontos os escaloes que se destinam a ser usados para compensar falta

        Dim rsRegistos As New DataTable
        Dim strSql As String = ""
        Dim DataHoraIniEsc As Date
        Dim DataHoraFimEsc As Date
        Dim i As Integer
        Dim DataHoraNova As Date

        ' TRATAMENTO DE ERROS
        On Error GoTo TrataErrosLocal


        ' Only records with a tier code above 0 that is not the normal-night code are read. They
        ' are ordered by OrdemCompensacao, then shortest NumeroHoras, then start, so the first
        ' compensation order is drawn on first.
        strSql = "SELECT PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.NumeroEmpregado, PontoObras.Data, " &
                    "PontoObras.DataHoraInicio, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, EspecialidadesEscaloes.CodigoFaltaCompensada " &
                    "FROM PontoObras, EspecialidadesEscaloes Where PontoObras.CodigoExtra = EspecialidadesEscaloes.Escalao And PontoObras.CodigoExtra > 0 and PontoObras.CodigoExtra <> " & CodNormalNoturno &
                    " And PontoObras.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And PontoObras.Data >= '" & Format(DataIni, "yyyy-MM-dd") & "' And PontoObras.Data <= '" & Format(DataFim, "yyyy-MM-dd") &
                    "' ORDER BY EspecialidadesEscaloes.OrdemCompensacao, PontoObras.NumeroHoras, PontoObras.DataHoraInicio"

        rsRegistos = LigacaoFastOLEDB.FastExecReader(strSql)

        ' Rows without a CodigoFaltaCompensada or without an end time are skipped.
        For i = 0 To rsRegistos.Rows.Count - 1

            If IsDBNull(rsRegistos.Rows(i)("CodigoFaltaCompensada")) = False And IsDBNull(rsRegistos.Rows(i)("DataHoraFim")) = False Then
                ' Whole records are taken while their hours fit the balance minus a 2-minute
                ' margin. A record is marked -2 and its hours are booked on DataFalta under the
                ' compensation code.
                If rsRegistos.Rows(i)("NumeroHoras") <= DateAdd(DateInterval.Minute, -2, dtsaldo) Then
                    FuncoesWeb.AlteraCampoTabela("PontoObras", "CodigoExtra", -2, "PontoObras.NumeroEmpregado = " & Str(lngNumeroEmpregado) &
                    " AND PontoObras.DataHoraInicio = '" & Format(rsRegistos.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'")

                    InserirHorasEmpregado(lngNumeroEmpregado, DataFalta, rsRegistos.Rows(i)("DataHoraInicio"), rsRegistos.Rows(i)("DataHoraFim"), rsRegistos.Rows(i)("NumeroHoras"), 1, 0, rsRegistos.Rows(i)("CodigoFaltaCompensada"), 1,
                                          #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 1, 0)
                    dtsaldo = FuncoesWeb.SomaHoras(dtsaldo, rsRegistos.Rows(i)("NumeroHoras"), -1)
                Else
                    ' When the record is longer than the balance, only its last dtsaldo hours are
                    ' split off. Example: a balance of 01:30 against 18:00–21:00 gives a new
                    ' record 19:30–21:00 coded -2, and the original ends at 19:30. Hours within 2
                    ' minutes at or under the balance match neither branch and are left as they
                    ' are.
                    If Format(rsRegistos.Rows(i)("NumeroHoras"), "HH:mm") > Format(dtsaldo, "HH:mm") Then
                        DataHoraIniEsc = FuncoesWeb.SomaHoras(rsRegistos.Rows(i)("DataHoraFim"), dtsaldo, -1)
                        DataHoraFimEsc = rsRegistos.Rows(i)("DataHoraFim")

                        ' The insert comes first, and the original is shortened and recalculated
                        ' only if it succeeds.
                        If InserirNovoRegistoObra(rsRegistos.Rows(i)("Emissor"), rsRegistos.Rows(i)("OrdemTrabalho"), rsRegistos.Rows(i)("Oficina") & "", rsRegistos.Rows(i)("Fase"), lngNumeroEmpregado, rsRegistos.Rows(i)("Data"), DataHoraIniEsc, DataHoraFimEsc, -2, 0, DataHoraIniEsc, DataHoraFimEsc) Then

                            ' Rows are located by employee and start time to the minute, so every
                            ' record matching both is updated.
                            FuncoesWeb.AlteraCampoTabela("PontoObras", "DataHoraFim", DataHoraIniEsc, "PontoObras.NumeroEmpregado = " & Str(lngNumeroEmpregado) &
                            " AND PontoObras.DataHoraInicio = '" & Format(rsRegistos.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'")

                            ' NumeroHoras is recomputed for the shortened interval with the same
                            ' rounding settings and stored on the original row.
                            DataHoraNova = CalcHorasObras(lngNumeroEmpregado, rsRegistos.Rows(i)("DataHoraInicio"), DataHoraIniEsc, rsRegistos.Rows(i)("CodigoExtra"), dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, blnArredondarEntradaSaidaDia)

                            FuncoesWeb.AlteraCampoTabela("PontoObras", "NumeroHoras", DataHoraNova, "PontoObras.NumeroEmpregado = " & Str(lngNumeroEmpregado) &
                            " AND PontoObras.DataHoraInicio = '" & Format(rsRegistos.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'")

                            InserirHorasEmpregado(lngNumeroEmpregado, DataFalta, DataHoraIniEsc, DataHoraFimEsc, dtsaldo, 1, 0, rsRegistos.Rows(i)("CodigoFaltaCompensada"), 1,
                                                  #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", -1, 0)
                        End If
                        ' After a split the balance is set to the zero time.
                        dtsaldo = Nothing


                    End If

                End If

            End If
        Next

        rsRegistos.Clear()
        ' On the normal path the function returns before reaching the error handler.
        Return True

        ' TRATAMENTO DE ERROS
TrataErrosLocal:
        ' mostra mensagem
        If Principal.MsgOk = 0 Then
            'NOK ==> gravar mensagem em ficheiro
            FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " AnularExtrasObras() " & Err.Description)
        Else
            ' The handler logs to ErrosWS.txt or shows a message box in the same way as
            ' escaloesObras, and the function then returns False.
            MsgBox(Err.Description)
        End If

    End Function
#End Region
End Module
