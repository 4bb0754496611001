' Turns the rows returned by a query into per-employee, per-day intervals and passes each finished
' day to inserirExtrasObras. The rows are schedule marks (Tipo "H") and punches (Tipo "P").
' Configuration values and the per-code extra limits in ArrExtras2 are loaded once per call. The
' rows are then walked in order, and a change of NumeroEmpregado or of the Data day flushes the
' previous group and resets its state. The three working arrays FaltasArr, arr_Efectivo and
' arr_Extras are filled through the Processamento helpers, which share index counters and module
' fields such as ArrExtras, NumPicagensDia, dtInicioHorario and dtfimHorario. Because a group
' break only compares each row with the previous one, the query should order rows by employee,
' date and time.
Partial Module ProcessamentoObras

    ''' <summary>
    ''' Returns True only when every row and both flush calls complete without a runtime error.
    ''' blnRepetir is passed by reference to every inserirExtrasObras call, so whatever that routine
    ''' sets reaches the caller.
    ''' </summary>
    Public Function ProcessaEmpregadoObras(ByVal strSql As String, ByVal blnTurnosValidosNosFeriados As Boolean, ByRef blnRepetir As Boolean) As Boolean

        Dim dtPicagemAnt As DateTime
        Dim lAux As DateTime

        Dim dtDiaEfectivo As DateTime

        Dim CodigoExtra As Integer

        Dim EncerradoEntrada As Boolean
        Dim blnSubsidioActivo As Boolean
        Dim intFuncao As Integer
        Dim tblcursorDv As New DataTable


        '*************************
        'Em HORAS
        '*************************
        Dim dtLimiteSuperiorTempoFalta As Date ' Lê-se da configuração geral
        Dim dtLimiteInferiorTempoExtra As Date ' Lê-se da configuração geral
        Dim UsaFunChamados As Integer

        Dim blnArredondamentoParcial As Boolean ' Lê-se da configuração geral
        Dim tol As DateTime ' Lê-se da configuração geral
        Dim tolExtra As DateTime

        Dim tblempobras As New DataTable

        Dim iAux As Integer
        Dim NumRegistos As Long
        Dim NumRegistosAux As Long
        Dim strMarcacao As String
        Dim strExtraObras As String

        Dim Lin As DateTime
        Dim DescP As DateTime

        Dim extraP As DateTime

        Dim empregado As Long
        Dim DataEfectiva As Date
        Dim HorId As Long
        Dim TotalHorasDia As DateTime

        Dim tipoHorIni As Integer
        Dim tipoHorAnt As Integer
        Dim tipoHorUltimoTurno As Integer

        Dim totNHorasDiaAux As Integer


        Dim proimpuAusencia As Boolean
        Dim EntSaida As Integer
        Dim tolerancia As DateTime
        Dim tempotolera As DateTime
        Dim Flexibilidade As DateTime

        Dim indAusencia As Boolean

        Dim blnHorario As Boolean

        Dim difer As DateTime
        Dim dtHorAnt As DateTime

        ' Each array holds up to 21 interval rows of 9 date columns, addressed by the module
        ' indices indiceFaltas, indiceEfectivo and indiceExtras. These are cleared per group by
        ' Processamento.IniArr.
        Dim FaltasArr(20, 8) As Date
        Dim arr_Efectivo(20, 8) As Date
        Dim arr_Extras(20, 8) As Date
        Dim arrfiltro(0, 1) As DateTime
        Dim blnTema As Boolean
        Dim dtAux As Date
        Dim strDescAnt As String = ""
        Dim blnSubsidio2ActivoAnt As Boolean
        Dim blnSaidutil As Boolean

        ' Any runtime error jumps to the handler, including an invalid cast from a DBNull column
        ' that is read without a check. The function then returns the False set just below.
        On Error GoTo ErrorHandler

        ' The default is False, so the error path returns False unless the end of the loop and the
        ' final flush were reached.
        ProcessaEmpregadoObras = False

        ' Every configuration value is read once from the row with Codigo=1. A missing value falls
        ' back to "00:00" (or False) before conversion.
        dtLimiteSuperiorTempoFalta = CDate(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasPara", "Codigo=1", "00:00"))
        dtHorAnt = CDate(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasDepoisDe", "Codigo=1", "00:00"))
        dtLimiteInferiorTempoExtra = CDate(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteSuperiorTempoFalta", "Codigo=1", "00:00"))
        blnArredondamentoParcial = CBool(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondamentoParcial", "Codigo=1", False))
        tol = CDate(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtraObras", "Codigo=1", "00:00"))

        'Leitura do Cursor para o Processamento
        tblempobras = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        ' An empty result leaves the loop below unexecuted, but the final inserirExtrasObras call
        ' after the loop still runs with empregado 0.
        If tblempobras.Rows.Count <> 0 Then
            NumRegistos = tblempobras.Rows.Count
            NumRegistosAux = 0
        End If


        If BaseSqlCronos <> "" Then
            strMarcacao = "'"
        Else
            strMarcacao = "#"
        End If

        'buscar extras ligadas a especialidade obras
        strExtraObras = ""


        ' Only codes with Escalao of 1 or more are loaded. ReDim with Rows.Count as the upper
        ' bound gives Count+1 slots. With 3 rows, slots 0 to 3 exist and slot 3 keeps its default
        ' values.
        tblcursorDv = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.SubTurno, EspecialidadesEscaloes.LimiteInferiorTempoExtra FROM EspecialidadesEscaloes Where EspecialidadesEscaloes.Escalao>=1")
        ReDim ArrExtras2(tblcursorDv.Rows.Count)

        iAux = 0
        While iAux < tblcursorDv.Rows.Count
            ' For a row whose SubTurno is -1, strExtraObras is set to that Escalao, prefixed with
            ' a comma when it already held a value.
            If Not IsDBNull(tblcursorDv.Rows(iAux).Item("SubTurno")) Then
                If tblcursorDv.Rows(iAux).Item("SubTurno") = -1 Then
                    strExtraObras = IIf(strExtraObras <> "", ",", "") & tblcursorDv.Rows(iAux).Item("Escalao")
                End If
            End If

            ArrExtras2(iAux).CodigoExtra = tblcursorDv.Rows(iAux).Item("Escalao")
            ' A null limit becomes midnight, which acts as a zero duration for that code.
            ArrExtras2(iAux).dtLimiteInferiorTempoExtra = (IIf(IsDBNull(tblcursorDv.Rows(iAux).Item("LimiteInferiorTempoExtra")), #12:00:00 AM#, tblcursorDv.Rows(iAux).Item("LimiteInferiorTempoExtra")))

            iAux = iAux + 1
        End While
        tblcursorDv.Clear()

        iAux = 0
        While iAux < tblempobras.Rows.Count

            ' The date is compared as yyyy-MM-dd, so rows for the same employee at different times
            ' of one day stay in one group. On the first row empregado is still 0, so the break
            ' fires without a flush.
            If empregado <> tblempobras.Rows(iAux).Item("NumeroEmpregado") Or DataEfectiva <> Format(tblempobras.Rows(iAux).Item("Data"), "yyyy-MM-dd") Then
                If empregado > 0 Then
                    ' This flushes the completed previous group. It passes 1 as the row argument
                    ' and False as the final flag, unlike the call after the loop.
                    inserirExtrasObras(tblempobras, 1, empregado, DataEfectiva, tipoHorUltimoTurno, HorId, blnTema, TotalHorasDia, FaltasArr, _
                                 dtLimiteSuperiorTempoFalta, dtHorAnt, dtLimiteInferiorTempoExtra, intFuncao, _
                                 arr_Efectivo, arr_Extras, CodigoExtra, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, _
                                 tol, blnSaidutil, dtDiaEfectivo, False, blnRepetir)
                End If

                'reposição das colunas para efectuar um novo processamento
                Call Processamento.IniArr(FaltasArr, indiceFaltas, True)
                ' The arrays and their indices must be cleared here, otherwise intervals of the
                ' previous day would be flushed again with the next group.
                Call Processamento.IniArr(arr_Efectivo, indiceEfectivo, True)
                Call Processamento.IniArr(arr_Extras, indiceExtras, True)

                empregado = tblempobras.Rows(iAux).Item("NumeroEmpregado")
                DataEfectiva = Format(tblempobras.Rows(iAux).Item("Data"), "yyyy-MM-dd")
                ' IniciarVariaveis resets the per-day flags, the previous-row state and
                ' TotalHorasDia by reference, so the state machine below starts each day closed.
                Call Processamento.IniciarVariaveis(proimpuAusencia, blnSaidutil, blnSubsidioActivo, blnSubsidio2ActivoAnt, indAusencia, tipoHorIni, UsaFunChamados, blnTema, dtPicagemAnt, indiceFaltas, indiceEfectivo, indiceExtras, tipoHorAnt, strDescAnt, EntSaida, TotalHorasDia, 0)
                CodigoExtra = 0
                totNHorasDiaAux = 0
                NumPicagensDia = 0
                dtInicioHorario = Nothing
                dtfimHorario = Nothing
                extraP = Nothing
                EncerradoEntrada = False
                ' ArrExtras(1) carries the extra and subsidy codes that are open during the day.
                ' Without this reset, a code left open at the end of one day would still count on
                ' the next.
                ArrExtras(1).CodigoSubsidio = 0
                ArrExtras(1).CodigoSubsidio2 = 0
                ArrExtras(1).ExtraActivo = 0
                ArrExtras(1).SubsidioActivo = 0
                ArrExtras(1).Descanso = 0
                ArrExtras(1).dtMaximoHoras = Nothing
                ' When the column is null, blnAnularTempoDuranteRefeicao keeps the value it had
                ' from an earlier group.
                If Not IsDBNull(tblempobras.Rows(iAux).Item("AnularTempDuranteRefeicao")) Then
                    blnAnularTempoDuranteRefeicao = tblempobras.Rows(iAux).Item("AnularTempDuranteRefeicao")
                End If


            End If

            ' The flag latches: once any row of the group has AnularTemposExtras set, it stays
            ' True until the next group break. It is used below to force zero tolerance on extras.
            If Not EncerradoEntrada Then
                EncerradoEntrada = tblempobras.Rows(iAux).Item("AnularTemposExtras")
            End If

            If Not IsDBNull(tblempobras.Rows(iAux).Item("Hora")) Then
                ' Lin is the current row's time. A null Hora gives Nothing, which is
                ' DateTime.MinValue.
                Lin = tblempobras.Rows(iAux).Item("Hora")
            Else
                Lin = Nothing
            End If

            ' dtAux is the row's MaximoHoras, or MinValue when null. It is used as the allowed
            ' rest length in the rest checks below.
            If Not IsDBNull(tblempobras.Rows(iAux).Item("MaximoHoras")) Then
                dtAux = tblempobras.Rows(iAux).Item("MaximoHoras")
            Else
                dtAux = Nothing
            End If


            'tratamento do tempo de descanso   e marcações
            If Not blnSaidutil _
                    And tblempobras.Rows(iAux).Item("Tipo") = "H" _
                    And strDescAnt = "H" _
                    And tblempobras.Rows(iAux).Item("TipoHoras") = -1 _
                    And tipoHorAnt = 1 _
                    And tblempobras.Rows(iAux).Item("EntSaida") = 0 _
                    And (LordaVex.FuncoesWeb.SomaHoras(Lin, lAux, -1) > dtAux) _
                Then

                ' This applies to a closing schedule row of code -1 that follows an "H" row whose
                ' code was 1. When the gap from lAux (the time two rows back) exceeds MaximoHoras,
                ' difer is the excess. For example, 14:00 minus 12:30 is 1:30, which is 0:30 over
                ' a 1:00 maximum.
                difer = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(Lin, lAux, -1), dtAux, -1)

                ' The excess is only added to column 3 of the current absence entry when that
                ' entry's column 5 is exactly 1:00 and its column 2 is later than midnight.
                If strDescAnt = "H" And FaltasArr(indiceFaltas, 5) = CDate("1:00:00") _
                    And FaltasArr(indiceFaltas, 2) > #12:00:00 AM# Then

                    FaltasArr(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(FaltasArr(indiceFaltas, 3), difer, 1)

                End If

            End If

            If tblempobras.Rows(iAux).Item("TipoHoras") > 0 _
                    And tblempobras.Rows(iAux).Item("EntSaida") = 1 _
                Then
                ' tipoHorIni remembers the positive code of the latest opening row, so later rows
                ' can tell whether a different code has started.
                tipoHorIni = tblempobras.Rows(iAux).Item("TipoHoras")

            End If

            ' A code is chosen for the day when the current code differs from the one opened while
            ' the previous row's code also differs. It is also chosen when the row repeats the
            ' previous time and direction, which is a duplicate punch.
            If (tipoHorAnt > 0 And tipoHorIni > 0) _
                        And ((tblempobras.Rows(iAux).Item("TipoHoras") <> tipoHorIni _
                            And tipoHorAnt <> tipoHorIni) _
                        Or (dtPicagemAnt = Lin _
                            And EntSaida = tblempobras.Rows(iAux).Item("EntSaida"))) Then


                If tblempobras.Rows(iAux).Item("TipoHoras") = 0 _
                    And blnSubsidio2ActivoAnt Then

                    ' A code-0 row that arrives while a subsidy interval was active keeps the
                    ' previous row's code instead of 0.
                    totNHorasDiaAux = tipoHorAnt

                Else

                    totNHorasDiaAux = tblempobras.Rows(iAux).Item("TipoHoras")

                End If
            End If


            If tblempobras.Rows(iAux).Item("EntSaida") = 0 _
                And Not indAusencia Then

                ' A closing row outside an absence ends whatever code was open.
                tipoHorIni = 0
                totNHorasDiaAux = 0

            End If

            If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                And tblempobras.Rows(iAux).Item("TipoHoras") >= 0 _
                And tblempobras.Rows(iAux).Item("EntSaida") = 1 Then
                ' dtInicioHorario is the time of the latest opening schedule row with a code of 0
                ' or more. It later decides whether a punch falls inside the schedule.
                dtInicioHorario = Lin

            End If

            If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                                    And tblempobras.Rows(iAux).Item("TipoHoras") = 0 _
                                    And tblempobras.Rows(iAux).Item("EntSaida") = 0 Then

                ' dtfimHorario is set only by a closing row with code 0, which is the end of the
                ' base schedule.
                dtfimHorario = Lin
            End If


            'controle de folgas sequenciais aproveitadas

            If indAusencia _
               And (blnSaidutil Or ArrExtras(1).Descanso) _
               And Lin > dtPicagemAnt _
                And ArrExtras(1).ExtraActivo > 0 _
                And (Not (tipoHorAnt = -1 And tblempobras.Rows(iAux).Item("TipoHoras") = -1) Or indAusencia) Then

                ' Inside an absence with an open punch or a rest flag, and while an extra code is
                ' active, the time since the previous row is a candidate extra interval.
                difer = LordaVex.FuncoesWeb.SomaHoras(Lin, dtPicagemAnt, -1)

                ' The interval is only stored when it is positive and one of the following holds:
                ' the row is a punch, no schedule start was seen, an even number of punches were
                ' counted (so none is open), the schedule end is known, or the schedule row
                ' carries a nonzero code.
                If difer > #12:00:00 AM# _
                    And (tblempobras.Rows(iAux).Item("Tipo") = "P" Or dtInicioHorario = #12:00:00 AM# _
                        Or (NumPicagensDia Mod 2 = 0) _
                        Or (tblempobras.Rows(iAux).Item("Tipo") = "H" And dtfimHorario > #12:00:00 AM#) _
                        Or (tblempobras.Rows(iAux).Item("Tipo") = "H" And tblempobras.Rows(iAux).Item("TipoHoras") <> 0)) _
                    Then

                    ' When EncerradoEntrada is set, this row uses zero tolerance; tol keeps the
                    ' configured value, which is read from the configuration only once.
                    If EncerradoEntrada Then
                        tolExtra = #12:00:00 AM#
                    Else
                        tolExtra = tol
                    End If
                    ' The interval from dtPicagemAnt to Lin is stored under the currently active
                    ' extra code, using the tolerance chosen above.
                    Processamento.InserirArrExtras(arr_Extras, intTotaldiaextras, dtPicagemAnt, Lin, difer, 0, tblempobras.Rows(iAux).Item("Funcao"), tblempobras.Rows(iAux).Item("Tipo"), indiceExtras, tolExtra, 2, ArrExtras(1).CodigoExtra, True, True, 0, ArrExtras2, "0", 0, TotalHorasDia)
                End If

                ' difer is cleared so the value does not leak into the rest check of a later row.
                difer = #12:00:00 AM#

                If tblempobras.Rows(iAux).Item("EntSaida") = 0 _
                    And tblempobras.Rows(iAux).Item("Tipo") <> "P" _
                    And tblempobras.Rows(iAux).Item("TipoHorario") <> 3 _
                Then
                    ' A closing schedule row that is not a punch and not TipoHorario 3 drops the
                    ' day's chosen code.
                    totNHorasDiaAux = 0
                End If

            End If

            If tblempobras.Rows(iAux).Item("TipoHoras") > 0 _
                And tblempobras.Rows(iAux).Item("EntSaida") = 1 Then

                ' The first positive code opened fills the extra slot. A code opened while an
                ' extra is still active goes to the subsidy slot. For example, code 5 opened and
                ' then code 7 opened gives CodigoExtra 5 and CodigoSubsidio 7.
                If ArrExtras(1).ExtraActivo = 1 Then

                    ArrExtras(1).CodigoSubsidio = tblempobras.Rows(iAux).Item("TipoHoras")
                    ArrExtras(1).SubsidioActivo = tblempobras.Rows(iAux).Item("EntSaida")
                    ArrExtras(1).Descanso = tblempobras.Rows(iAux).Item("Descanso")
                Else

                    ArrExtras(1).CodigoExtra = tblempobras.Rows(iAux).Item("TipoHoras")
                    ArrExtras(1).ExtraActivo = tblempobras.Rows(iAux).Item("EntSaida")
                    ArrExtras(1).Descanso = tblempobras.Rows(iAux).Item("Descanso")

                End If

            End If

            If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                    And tblempobras.Rows(iAux).Item("TipoHoras") >= 1 Then

                ' A schedule row with code 1 or more updates the active flag of whichever slot
                ' already holds that code. A closing row sets that flag to 0, and codes found in
                ' neither slot are ignored.
                If ArrExtras(1).CodigoExtra = tblempobras.Rows(iAux).Item("TipoHoras") Then
                    ArrExtras(1).ExtraActivo = tblempobras.Rows(iAux).Item("EntSaida")
                    ArrExtras(1).Descanso = tblempobras.Rows(iAux).Item("Descanso")

                Else

                    If ArrExtras(1).CodigoSubsidio = tblempobras.Rows(iAux).Item("TipoHoras") Then
                        ArrExtras(1).SubsidioActivo = tblempobras.Rows(iAux).Item("EntSaida")
                        ArrExtras(1).Descanso = tblempobras.Rows(iAux).Item("Descanso")

                    End If

                End If
            End If

            If (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                        And tblempobras.Rows(iAux).Item("TipoHoras") = 0 _
                        And tblempobras.Rows(iAux).Item("EntSaida") = 1) _
                        Or (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                            And tblempobras.Rows(iAux).Item("TipoHoras") = -1 _
                            And tblempobras.Rows(iAux).Item("EntSaida") = 0) _
                Then

                ' For TipoHorario 3 with a positive Flexibilidade, the limit is this row's time
                ' plus that tolerance.
                If tblempobras.Rows(iAux).Item("TipoHorario") = 3 _
                    And tblempobras.Rows(iAux).Item("Flexibilidade") > #12:00:00 AM# Then

                    tempotolera = tblempobras.Rows(iAux).Item("Flexibilidade")
                    Flexibilidade = LordaVex.FuncoesWeb.SomaHoras(Lin, tempotolera, 1)


                End If
                ' Absence starts counting at an opening code-0 row or a closing code -1 row,
                ' except for TipoHorario 4.
                proimpuAusencia = (tblempobras.Rows(iAux).Item("TipoHorario") <> 4)
            Else
                If (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                            And tblempobras.Rows(iAux).Item("TipoHoras") = 0 _
                            And tblempobras.Rows(iAux).Item("EntSaida") = 0) _
                            Or (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                                And tblempobras.Rows(iAux).Item("TipoHoras") = -1 _
                                And tblempobras.Rows(iAux).Item("EntSaida") = 1) _
                    Then

                    ' Counting stops at a closing code-0 row or an opening code -1 row.
                    proimpuAusencia = False

                End If
            End If

            If tblempobras.Rows(iAux).Item("Tipo") = "P" _
                    And tblempobras.Rows(iAux).Item("EntSaida") = 1 Then

                ' A punch-in opens an interval at extraP. NumPicagensDia counts both directions,
                ' so an even count means no punch is open.
                blnSaidutil = True
                extraP = Lin
                NumPicagensDia = NumPicagensDia + 1

            Else

                If tblempobras.Rows(iAux).Item("Tipo") = "P" _
                    And tblempobras.Rows(iAux).Item("EntSaida") = 0 _
                    And Not IsDBNull(tblempobras.Rows(iAux).Item("Hora")) Then


                    ' An exit at or after the schedule start clears blnTema. blnTema is passed to
                    ' the flush and also gates the rest-day absence below.
                    If dtInicioHorario > #12:00:00 AM# And Lin >= dtInicioHorario Then
                        blnTema = False
                    End If

                    blnSaidutil = False

                    ' The closed punch pair becomes an effective interval. For example, an entry
                    ' at 08:00 and an exit at 12:00 stores 4:00.
                    Processamento.InserirArrDiaEfectivo(arr_Efectivo, extraP, Lin, LordaVex.FuncoesWeb.SomaHoras(Lin, extraP, -1), 0, tblempobras.Rows(iAux).Item("Tipo"), indiceEfectivo, #12:00:00 AM#)

                    NumPicagensDia = NumPicagensDia + 1

                End If
            End If


            'controle de aproveitamento de tempo de almoço e detecção de marcações dentro do horario
            If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                    And tblempobras.Rows(iAux).Item("TipoHoras") >= 1 Then
                ' blnSubsidioActivo follows the direction of the latest schedule row with code 1
                ' or more.
                blnSubsidioActivo = (tblempobras.Rows(iAux).Item("EntSaida") = 1)
            End If

            If blnSubsidioActivo _
                And (tblempobras.Rows(iAux).Item("Tipo") = "P" _
                                                       And tblempobras.Rows(iAux).Item("EntSaida") = 1 _
                                                       Or blnSaidutil) _
                Then

                ' A punch-in, or a still-open punch, while that code is active starts an absence.
                ' DescP records its start.
                indAusencia = True
                DescP = Lin
                blnSubsidio2ActivoAnt = True
            Else
                'Para marcacoes dentro do horario
                If (blnSubsidioActivo _
                                        And (tblempobras.Rows(iAux).Item("Tipo") = "P" _
                                        And tblempobras.Rows(iAux).Item("EntSaida") = 0)) _
                                    Or (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                                        And tblempobras.Rows(iAux).Item("EntSaida") = 0) _
                    Then
                    ' A punch-out while the code is active, or any closing schedule row, ends the
                    ' absence. A closing schedule row also clears tipoHorIni.
                    indAusencia = False
                    blnSubsidio2ActivoAnt = False
                    If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                        And tblempobras.Rows(iAux).Item("EntSaida") = 0 Then

                        tipoHorIni = 0

                    End If

                End If

            End If


            'Controle de aproveitamento das folgas

            If (tblempobras.Rows(iAux).Item("Tipo") = "H" _
                    And tblempobras.Rows(iAux).Item("Descanso") = -1) Then

                ' For rest-day rows (Descanso -1), an opening row only marks the state. The work
                ' done on the closing row is below.
                blnHorario = (tblempobras.Rows(iAux).Item("EntSaida") = 1)

                If Not blnHorario And arrfiltro(0, 1) > dtAux Then
                    ' This branch runs when the stored filter end exceeds MaximoHoras. The absence
                    ' then runs from start plus MaximoHoras to end minus MaximoHoras.
                    Processamento.InserirArrFaltas(FaltasArr, Format(LordaVex.FuncoesWeb.SomaHoras(arrfiltro(0, 0), dtAux, 1), "yyyy-MM-dd HH:mm"), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(arrfiltro(0, 0), dtAux, 1), LordaVex.FuncoesWeb.SomaHoras(arrfiltro(0, 1), dtAux, -1), 1), LordaVex.FuncoesWeb.SomaHoras(arrfiltro(0, 1), dtAux, -1), intFuncao, tblempobras.Rows(iAux).Item("Funcao"), tblempobras.Rows(iAux).Item("Tipo"), indiceFaltas, tolerancia, 1, 0, True, True, 0, "0", 0, TotalHorasDia)
                Else
                    If Not blnHorario And Not blnSaidutil And Not blnTema Then
                        ' With no open punch and blnTema False, the absence is the time since the
                        ' previous row minus MinimoHoras.
                        Processamento.InserirArrFaltas(FaltasArr, dtPicagemAnt, Lin, LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(Lin, dtPicagemAnt, -1), tblempobras.Rows(iAux).Item("MinimoHoras"), -1), intFuncao, tblempobras.Rows(iAux).Item("Funcao"), tblempobras.Rows(iAux).Item("Tipo"), indiceFaltas, tolerancia, 1, 0, True, True, 0, "0", 0, TotalHorasDia)


                    Else
                        If blnHorario Then
                            ' An opening rest-day row clears the filter pair.
                            arrfiltro(0, 0) = Nothing
                            arrfiltro(0, 1) = Nothing
                        End If
                    End If

                End If

                If Not blnHorario Then
                    ' On the closing rest-day row, an effective entry of MinimoHoras is stored
                    ' against the group's date.
                    Processamento.InserirArrDiaEfectivo(arr_Efectivo, DataEfectiva, DataEfectiva, tblempobras.Rows(iAux).Item("MinimoHoras"), 0, tblempobras.Rows(iAux).Item("Tipo"), indiceEfectivo, #12:00:00 AM#)
                End If

            End If


            If tblempobras.Rows(iAux).Item("TipoHoras") = 0 AndAlso Not IsDBNull(tblempobras.Rows(iAux).Item("MinimoHoras")) Then
                ' The day total is taken from code-0 rows, and the last such non-null MinimoHoras
                ' wins.
                TotalHorasDia = tblempobras.Rows(iAux).Item("MinimoHoras")
            End If

            ' Tolerance is only replaced by a positive value from a schedule row. It is not reset
            ' at group breaks, so it carries into later groups until replaced.
            If Not IsDBNull(tblempobras.Rows(iAux).Item("Tolerancia")) Then
                If tblempobras.Rows(iAux).Item("Tipo") = "H" _
                    And tblempobras.Rows(iAux).Item("Tolerancia") > #12:00:00 AM# Then

                    tolerancia = tblempobras.Rows(iAux).Item("Tolerancia")

                End If
            End If


            ' lAux takes the previous row's time before dtPicagemAnt moves to this row. When the
            ' next row is read, lAux is therefore two rows back.
            lAux = dtPicagemAnt

            If Not IsDBNull(tblempobras.Rows(iAux).Item("Hora")) Then
                ' A null Hora leaves dtPicagemAnt at the last known time, so gaps are measured
                ' from the last row that had a time.
                dtPicagemAnt = tblempobras.Rows(iAux).Item("Hora")
            End If

            ' The previous-row code, type and direction drive the duplicate and rest checks on the
            ' next iteration.
            tipoHorAnt = tblempobras.Rows(iAux).Item("TipoHoras")
            strDescAnt = tblempobras.Rows(iAux).Item("Tipo")
            EntSaida = tblempobras.Rows(iAux).Item("EntSaida")

            ' Zero values are skipped, so the flush receives the last nonzero schedule type and
            ' schedule id of the group.
            If tblempobras.Rows(iAux).Item("TipoHorario") <> 0 Then
                tipoHorUltimoTurno = tblempobras.Rows(iAux).Item("TipoHorario")
            End If

            If tblempobras.Rows(iAux).Item("Horario") <> 0 Then
                HorId = tblempobras.Rows(iAux).Item("Horario")
            End If
            ' A null CodigoExtra keeps the current value, while an explicit 0 clears it.
            If Not IsDBNull(tblempobras.Rows(iAux).Item("CodigoExtra")) Then
                If tblempobras.Rows(iAux).Item("CodigoExtra") <> 0 Then
                    CodigoExtra = tblempobras.Rows(iAux).Item("CodigoExtra")
                Else
                    CodigoExtra = 0
                End If
            End If
            ' intFuncao takes the first non-null Funcao seen in the whole call. It is never reset
            ' at group breaks.
            If Not IsDBNull(tblempobras.Rows(iAux).Item("Funcao")) And intFuncao = 0 Then
                intFuncao = tblempobras.Rows(iAux).Item("Funcao")
            End If

            iAux = iAux + 1
            ' NumRegistosAux counts processed rows next to NumRegistos.
            NumRegistosAux = NumRegistosAux + 1

        End While

        ' The final flush passes the last index and True, so inserirExtrasObras can tell that this
        ' is the last group.
        inserirExtrasObras(tblempobras, iAux, empregado, DataEfectiva, tipoHorUltimoTurno, HorId, blnTema, TotalHorasDia, FaltasArr, _
                             dtLimiteSuperiorTempoFalta, dtHorAnt, dtLimiteInferiorTempoExtra, intFuncao, _
                             arr_Efectivo, arr_Extras, CodigoExtra, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, _
                             tol, blnSaidutil, dtDiaEfectivo, True, blnRepetir)

        ' This is reached only when the whole loop and the final flush ran without an error.
        ProcessaEmpregadoObras = True

        Return ProcessaEmpregadoObras
ErrorHandler:
        ' With MsgOk 0, the error is appended as a timestamped line to ErrosWS.txt in
        ' DirectoriaAplicacao. Otherwise it is shown in a message box.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessaEmpregadoObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        ' The handler returns the False set at the start, since no error can occur after the True
        ' assignment.
        Return ProcessaEmpregadoObras


    End Function


End Module
