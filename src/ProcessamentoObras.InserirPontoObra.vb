' Reconciles one processed time entry (an employee's start and end, plus its hour count) with the
' work-order rows already stored in PontoObras. It changes extra-hour codes and splits or shortens
' rows where the processed interval overlaps them. The function reads the candidate rows once into
' a DataTable and then walks them in one of two ways. For schedule type 3, or a type 4 entry
' starting in the midnight hour, it walks backwards and spends a budget of remaining hours. For
' every other case it walks forwards and checks each row. Row changes go through
' alteraRegistoObra, new pieces through InserirNovoRegistoObra, plus one direct SQL update, and a
' runtime error is logged or shown and makes the function return False.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports System.Data.Odbc
Imports System.Linq

Partial Module ProcessamentoObras

    'MODULO DE PROCESSAMENTO DE OBRAS


    'Indica Tempos Limite de Arredondamentos....

    'indica se existiu arredondamento de processamento de obras....

    'Indica se existiu arredondamentos de pontos que abrangem o dia de trabalho todo
    '(aqueles que começam num dia e acabam noutro)


    '**************************************************************************************************
    '                               PROCESSAMENTO DE OBRAS:
    '--------------------------------------------------------------------------------------------------
    'FUNCTION : InserirPontoObra()
    'Parameters: IntNumeroEmpregado, DataProcessamento, dtDataInicio, dtDAtaFim, varHoras, varTipoHora, intCodigoExtra, ArredondarPara, ArredondarDepoisDe, LimiteInferiorTempoExtra, TipoHorario, IniouFimHorario
    '**************************************************************************************************
Private Function InserirPontoObra(ByVal IntNumeroEmpregado As Long, _
                                   ByVal DataProcessamento As Date, _
                                   ByVal dtDataInicio As Date, _
                                   ByVal dtDataFim As Date, _
                                   ByVal varHoras As Date, _
                                   ByVal varTipoHora As Integer, _
                                   ByVal intCodigoExtra As Integer, _
                                   ByVal ArredondarPara As Date, _
                                   ByVal ArredondarDepoisDe As Date, _
                                   ByVal LimiteInferiorTempoExtra As Date, _
                                   ByVal TipoHorario As Integer, _
                                   ByVal IniouFimHorario As Boolean, _
                                   ByRef blnRepetir As Boolean, _
                                   ByVal CodigoPrimeiraExtraNoturna As Integer _
                                ) As Boolean


        Dim rsData As New DataTable

        ' Extra code given to the piece split off in the backward walk, chosen from the row's own
        ' code and the two codes passed in.
        Dim intCodigoExtraAux As Integer

        ' dtHoraFim holds the processed hour count as a time of day; dtHoraFimOF is the budget
        ' still to be spent in the backward walk; dtDataMovimento copies the row's Data column for
        ' new pieces.
        Dim dtHoraFim As Date, dtHoraFimOF As Date, dtDataMovimento As Date
        ' varDateSoma is the recalculated hour count of a row whose start is moved, and
        ' varDateSoma2 is its text form for the SQL update.
        Dim varDateSoma As Date, varDateSoma2 As String
        Dim varFiltro As String
        Dim varNumeroHoras As Date

        ' Bounds of a period left unregistered inside the processed interval. They are passed to
        ' PeriodoInterrompido_Old and used as insert bounds once it returns True.
        Dim dtPeriodoMeio As Date, dtPeriodoMeio2 As Date

        ' Set in the forward walk when a row was shortened or moved, so the processed interval
        ' gets inserted as its own record afterwards; cleared again for every row.
        Dim blnAlgumRegistoDanificado As Boolean

        ' Original end of a row, kept before the row is shortened so its tail can be inserted
        ' again.
        Dim dtFimOF As Date

        On Error GoTo TrataErro



        ' Set before any work so that every jump to TrataErro returns False; only the normal end
        ' sets True.
        InserirPontoObra = False
        'Necessario estar aqui directamente Nos casos do Fim de horario, onde fazemos um update ao fim!
        varNumeroHoras = Format(varHoras, "HH:mm")
        'Se for igual a zero nao faz nada....!


        dtHoraFim = varNumeroHoras


        ' varNumeroHoras keeps only the hours and minutes of varHoras, so seconds and the date
        ' part are dropped. A count of 00:00 skips all work and still returns True.
        If varNumeroHoras > #12:00:00 AM# Then

            'Com valor diferente de zero... 

            Dim intI As Integer
            Dim varEmissor As Integer, varOrdemTrabalho As Long, strOficinaOF As String, varFaseOF As Integer

            ' Rows of this employee starting in the same minute as the processed start, excluding
            ' any that start exactly at the processed end. Only normal rows (code zero or
            ' negative) or the normal night code qualify. Str puts a leading space before a
            ' positive number, which the SQL ignores.
            varFiltro = "SELECT * FROM PontoObras WHERE NumeroEmpregado = " & Str(IntNumeroEmpregado) & " And PontoObras.DataHoraInicio = '" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "' And PontoObras.DataHoraInicio <> '" & Format(dtDataFim, "yyyy-MM-dd HH:mm") & "' And (CodigoExtra <= 0 OR CodigoExtra = " & CodNormalNoturno & ") Order By PontoObras.DataHoraInicio"
            rsData = FastExecReader(varFiltro)

            'SE não encontrar nada, tentar com data..
            If rsData.Rows.Count = 0 Then

                rsData.Clear()

                ' Fallback when nothing starts at that minute: every qualifying row of the
                ' employee for the processing day, in start order.
                varFiltro = "SELECT * FROM PontoObras WHERE NumeroEmpregado = " & IntNumeroEmpregado & " And PontoObras.Data = '" & Format(DataProcessamento, "yyyy-MM-dd") & "' And (CodigoExtra <= 0 OR CodigoExtra = " & CodNormalNoturno & ") Order By PontoObras.DataHoraInicio"

                rsData = FastExecReader(varFiltro)
            End If


            ' Example: a type 4 entry starting at 00:30 has Hour 0 and takes the backward walk;
            ' one starting at 08:00 goes forward. With no rows the forward loop simply runs zero
            ' times.
            If ((TipoHorario = 3) Or (TipoHorario = 4 And Hour(dtDataInicio) = 0)) And (rsData.Rows.Count <> 0) Then

                'Vou correr todas as obras no periodo de trabalho..

                intI = rsData.Rows.Count - 1
                ' The budget starts as the full processed hour count; each matched row either uses
                ' part of it or clears it.
                dtHoraFimOF = dtHoraFim
                ' The walk ends when two minutes or less remain, or rows run out. Setting the
                ' budget to Nothing gives the zero Date, equal to #12:00:00 AM#, so that ends the
                ' walk at once.
                Do While dtHoraFimOF > #12:02:00 AM# And intI >= 0
                    ' Rows with no end yet are passed over, here and in the forward walk.
                    If Not IsDBNull(rsData.Rows(intI)("DataHoraFim")) Then

                        ' Exact match of start and end: only the extra code of the row changes,
                        ' and the walk stops.
                        If dtDataInicio = rsData.Rows(intI)("DataHoraInicio") And dtDataFim = rsData.Rows(intI)("DataHoraFim") Then

                            'Se as horas do Alimentador forem iguais as do processado DELETAR
                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, #12:00:00 AM#, intCodigoExtra, False)
                            dtHoraFimOF = Nothing

                        ElseIf Format(dtDataInicio, "yyyy-MM-dd HH:mm") = Format(rsData.Rows(intI)("DataHoraInicio"), "yyyy-MM-dd HH:mm") And _
                            dtDataFim < rsData.Rows(intI)("DataHoraFim") And _
                            SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1) > dtHoraFimOF Then


                            'Entrou na obra para mudar?
                            varEmissor = rsData.Rows(intI)("Emissor")
                            ' The order, workshop, phase and movement date are copied before the
                            ' row is changed, so the new piece belongs to the same work order.
                            varOrdemTrabalho = rsData.Rows(intI)("OrdemTrabalho")
                            strOficinaOF = rsData.Rows(intI)("Oficina") & ""
                            varFaseOF = rsData.Rows(intI)("Fase")

                            dtDataMovimento = rsData.Rows(intI)("Data")

                            'Vamos fzr Cisão basicamente......
                            dtDataInicio = dtDataFim

                            ' Split example: processed 22:00–23:00 against a row 22:00–02:00. The
                            ' row gets 23:00 as its new end with the extra code, and a new row
                            ' 23:00–02:00 with code 0 is inserted.
                            dtDataFim = rsData.Rows(intI)("DataHoraFim")

                            'primeiro o Update ao DataSet rs..
                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, dtDataInicio, intCodigoExtra, False)

                            'Precisa Acertar os alimentadores?
                            Call InserirNovoRegistoObra(varEmissor, _
                            varOrdemTrabalho, strOficinaOF, varFaseOF, _
                            IntNumeroEmpregado, dtDataMovimento, _
                            dtDataInicio, dtDataFim, 0, 0, dtDataInicio, dtDataFim)

                            ' After a split the walk stops.
                            dtHoraFimOF = Nothing
                        ElseIf SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1) > Format(DateAdd(DateInterval.Hour, 2, dtHoraFimOF), "HH:mm") Then

                            'Entrou na obra para mudar?
                            varEmissor = rsData.Rows(intI)("Emissor")
                            varOrdemTrabalho = rsData.Rows(intI)("OrdemTrabalho")
                            strOficinaOF = rsData.Rows(intI)("Oficina") & ""
                            varFaseOF = rsData.Rows(intI)("Fase")
                            dtDataMovimento = rsData.Rows(intI)("Data")

                            ' New start is the row's end moved back by the remaining budget,
                            ' through SomaHoras with -1.
                            dtDataInicio = SomaHoras(rsData.Rows(intI)("DataHoraFim"), dtHoraFimOF, -1)
                            ' Only for budgets above about an hour, the extras from the new start
                            ' to the row end are recalculated with the extra rounding settings. If
                            ' the rounded value plus two hours is still below the budget, the
                            ' start moves back again by their difference.
                            If dtHoraFimOF > #01:02:00 AM# Then
                                'Preciso arredondar extras antages também 
                                Dim arredondado As Date
                                arredondado = CalcHorasObras(IntNumeroEmpregado, _
                                dtDataInicio, _
                                rsData.Rows(intI)("DataHoraFim"), _
                                rsData.Rows(intI)("CodigoExtra"), _
                                dtArredondarExtrasPara, _
                                dtArredondarExtrasDepoisDe, _
                                      Nothing, Nothing, Nothing, blnArredondarEntradaSaidaDia)
                                If DateAdd(DateInterval.Hour, 2, arredondado) < dtHoraFimOF Then
                                    'se o tempo ja estiver arredondado e as horas do alimentador forem superiores as do processado
                                    'Então ESTÁ tudo aproveitado
                                    dtDataInicio = SomaHoras(dtDataInicio, SomaHoras(dtHoraFimOF, arredondado, -1), -1)
                                End If
                            End If

                            'CodigodaPrimeiraExtraNoturna
                            If rsData.Rows(intI)("CodigoExtra") = CodNormalNoturno And CodigoPrimeiraExtraNoturna > 0 Then
                                ' Code choice example: a normal night row with
                                ' CodigoPrimeiraExtraNoturna 7 gets 7. A row with code 0 takes
                                ' intCodigoExtra, and any other row keeps its own code.
                                intCodigoExtraAux = CodigoPrimeiraExtraNoturna
                            Else
                                If rsData.Rows(intI)("CodigoExtra") = 0 Then
                                    intCodigoExtraAux = intCodigoExtra
                                Else
                                    intCodigoExtraAux = rsData.Rows(intI)("CodigoExtra")
                                End If
                            End If
                            'este update para mudar o alimentado..
                            If dtDataInicio = rsData.Rows(intI)("DataHoraInicio") Then
                                'Se as horas iniciais do Alimentador for iguais as do processado UPDATE ao codigo da extra
                                Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, #12:00:00 AM#, intCodigoExtraAux, False)
                            Else

                                ' If the new start equals the row's start, only the code changes
                                ' and the walk goes on with the same budget. Otherwise the row is
                                ' cut at the new start with code 0, and the tail is inserted again
                                ' with the chosen code.
                                dtDataFim = rsData.Rows(intI)("DataHoraFim")

                                'primeiro o Update ao DataSet rs..
                                Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, dtDataInicio, 0, False)

                                'mandei para tras para dar logo o update....
                                'extendi para o dia anterior...
                                Call InserirNovoRegistoObra(varEmissor, _
                                varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                IntNumeroEmpregado, dtDataMovimento, _
                                dtDataInicio, dtDataFim, intCodigoExtraAux, 0, _
                                dtDataInicio, dtDataFim)

                                ' Once the tail is inserted, the budget is cleared and the walk
                                ' stops.
                                dtHoraFimOF = Nothing

                            End If

                        ElseIf SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1) <= Format(DateAdd(DateInterval.Hour, 2, dtHoraFimOF), "HH:mm") _
                            And rsData.Rows(intI)("CodigoExtra") = 0 Then

                            'quando o inicio do alimentador processado for diferente... NAO ENTRA AQUI SE NAO HOUVER EXTRA
                            'Agora a obra vai durar de uma vez so porque tem extras envolvidas....


                            If (dtDataInicio = dtDataFim) _
                                Or (Format(rsData.Rows(intI)("DataHoraInicio"), "HH:mm") >= Format(dtDataInicio, "HH:mm") _
                                And Format(rsData.Rows(intI)("DataHoraFim"), "HH:mm") <= Format(dtDataFim, "HH:mm")) Then

                                ' The row lies inside the processed interval, or the processed
                                ' start equals its end. HH:mm text is zero-padded 24-hour time, so
                                ' comparing it as text follows clock order within a day, though it
                                ' ignores the date. The row gets the code and its duration is
                                ' taken from the budget.
                                Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, #12:00:00 AM#, intCodigoExtra, False)
                                ' The budget shrinks by this row's length, so the next earlier row
                                ' sees only what remains.
                                dtHoraFimOF = SomaHoras(dtHoraFimOF, SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1), -1)
                            End If

                            'Esta é a Obra que no Turno dá para abarcar o alimentador processado (NO NOSSO CASO NÃO) entra aqui 
                        ElseIf SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1) <= Format(dtHoraFimOF, "HH:mm") _
                        And rsData.Rows(intI)("CodigoExtra") = CodNormalNoturno Then

                            ' A normal night row that fits the budget is left unchanged, but its
                            ' duration is still spent.
                            dtHoraFimOF = SomaHoras(dtHoraFimOF, SomaHoras(rsData.Rows(intI)("DataHoraFim"), rsData.Rows(intI)("DataHoraInicio"), -1), -1)

                        End If      'DO tipo de ultimo Update



                    End If      'do Is DBNull..

                    ' Moves to the previous row, since the backward walk starts at the latest
                    ' start.
                    intI = intI - 1
                Loop

            Else 'Turnos intermédios.......

                'Nestes sim....
                '----------------------------------------------------------------------------

                'SOLUÇÃO 2

                intI = 0

                ' Forward walk: every row is examined, and no branch ends the loop early.
                Do While intI < rsData.Rows.Count

                    ' DataTable column lookup falls back to a case-insensitive match, so
                    ' "DataHOraFim" and "DataHorafim" read the DataHoraFim column.
                    If Not IsDBNull(rsData.Rows(intI)("DataHOraFim")) Then


                        ' Starts count as equal within two minutes: a row starting at 08:01
                        ' against a processed 08:00 gives 1 and matches.
                        If Math.Abs(DateDiff(DateInterval.Minute, CDate(rsData.Rows(intI)("DataHoraInicio")), dtDataInicio)) <= 2 And rsData.Rows(intI)("DataHoraFim") = dtDataFim Then

                            'Se as horas do Alimentador forem iguais
                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, #12:00:00 AM#, intCodigoExtra, False)

                        ElseIf Math.Abs(DateDiff(DateInterval.Minute, CDate(rsData.Rows(intI)("DataHoraInicio")), dtDataInicio)) <= 2 And rsData.Rows(intI)("DataHOraFim") > dtDataFim And dtHoraFim > LimiteInferiorTempoExtra Then

                            ' The processed interval covers the start of a longer row. The row
                            ' will start at the processed end, with its hours recalculated from
                            ' there with the extra rounding settings.
                            varDateSoma = CalcHorasObras(rsData.Rows(intI)("NumeroEmpregado"), dtDataFim, rsData.Rows(intI)("DataHorafim"), _
                            rsData.Rows(intI)("CodigoExtra"), dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, _
                                              Nothing, Nothing, Nothing, blnArredondarEntradaSaidaDia)

                            'este update para mudar o alimentado..

                            varFiltro = "Update PontoObras Set DataHoraInicio='" & Format(dtDataFim, "yyyy-MM-dd HH:mm") & "'"
                            ' The old start is kept in DataHoraIniOriginal before it is
                            ' overwritten.
                            varFiltro = varFiltro & ", DataHoraIniOriginal='" & Format(rsData.Rows(intI)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"
                            ' NumeroHoras is stored as a time on 1899-12-30, the zero day of OLE
                            ' Automation dates; 3:45 becomes '1899-12-30 03:45'.
                            varDateSoma2 = "1899-12-30 " & Format(varDateSoma, "HH:mm")
                            varFiltro = varFiltro & ", NumeroHoras='" & varDateSoma2 & "'"
                            ' The WHERE clause finds the row by its old start, which is still
                            ' unchanged in the table.
                            varFiltro = varFiltro & " Where NumeroEmpregado=" & rsData.Rows(intI)("NumeroEmpregado") & " And DataHoraInicio='" & Format(rsData.Rows(intI)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"

                            ' A missing result joined with "" gives "", so the update runs only
                            ' when no row of this employee already starts at the new start. This
                            ' keeps two rows from sharing the same employee and start.
                            If FastExecScalar("Select PontoObras.NumeroEmpregado From PontoObras Where NumeroEmpregado=" & rsData.Rows(intI)("NumeroEmpregado") & " And DataHoraInicio='" & Format(dtDataFim, "yyyy-MM-dd HH:mm") & "'") & "" = "" Then

                                FastExecNonQuery(varFiltro)

                            End If

                            ' Marked even if the update was skipped, so the processed interval is
                            ' still inserted below.
                            blnAlgumRegistoDanificado = True

                        ElseIf rsData.Rows(intI)("DataHoraFim") = dtDataFim And rsData.Rows(intI)("CodigoExtra") = -1 Then

                            'Apanhado pelo update que procura a Primeira extra
                            Call alteraRegistoObra(rsData, intI, dtDataInicio, #12:00:00 AM#, intCodigoExtra, False)

                        ElseIf rsData.Rows(intI)("DataHoraFim") = dtDataFim And rsData.Rows(intI)("DataHoraInicio") < dtDataInicio And dtHoraFim > LimiteInferiorTempoExtra Then

                            ' The row ends with the processed interval but starts earlier: it is
                            ' cut at the processed start with code 0.
                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, dtDataInicio, 0, False)
                            blnAlgumRegistoDanificado = True

                        ElseIf dtDataInicio > rsData.Rows(intI)("DataHoraInicio") And dtDataFim < rsData.Rows(intI)("DataHorafim") And dtHoraFim > LimiteInferiorTempoExtra Then

                            ' The processed interval lies strictly inside the row and the hours
                            ' exceed the limit. The row keeps its head, the tail after the
                            ' processed end is inserted again, and the gap is filled below.
                            varEmissor = rsData.Rows(intI)("Emissor")
                            varOrdemTrabalho = rsData.Rows(intI)("OrdemTrabalho")
                            strOficinaOF = rsData.Rows(intI)("Oficina") & ""
                            varFaseOF = rsData.Rows(intI)("Fase")
                            dtDataMovimento = rsData.Rows(intI)("Data")

                            ' Original end saved before the row is cut, for the tail insert.
                            dtFimOF = rsData.Rows(intI)("DataHorafim")
                            blnAlgumRegistoDanificado = True

                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, dtDataInicio, 0, False)

                            If InserirNovoRegistoObra(varEmissor, _
                                varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                IntNumeroEmpregado, dtDataMovimento, _
                                dtDataFim, dtFimOF, 0, 0, _
                                dtDataFim, dtFimOF) = True Then
                                ' An insert that reports True asks the caller to repeat the
                                ' processing.
                                blnRepetir = True
                            End If


                        ElseIf dtDataInicio >= rsData.Rows(intI)("DataHoraInicio") And _
                        dtDataFim < rsData.Rows(intI)("DataHorafim") And intCodigoExtra > 0 Then

                            'Entra aqui quando as Obras repetidas Não foram Registadas como normais ou com "-1" de codigo de extra.
                            varEmissor = rsData.Rows(intI)("Emissor")
                            ' Interval inside the row but the branch above did not apply (equal
                            ' start, or hours at or under the limit), with a positive code. The
                            ' row ends at the processed end carrying that code, and the rest is
                            ' inserted with code 0; no gap insert follows.
                            varOrdemTrabalho = rsData.Rows(intI)("OrdemTrabalho")
                            strOficinaOF = rsData.Rows(intI)("Oficina") & ""
                            varFaseOF = rsData.Rows(intI)("Fase")
                            dtDataMovimento = rsData.Rows(intI)("Data")

                            dtFimOF = rsData.Rows(intI)("DataHorafim")

                            Call alteraRegistoObra(rsData, intI, #12:00:00 AM#, dtDataFim, intCodigoExtra, False)

                            Call InserirNovoRegistoObra(varEmissor, _
                                     varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                     IntNumeroEmpregado, dtDataMovimento, _
                                     dtDataFim, dtFimOF, 0, 0, _
                                     dtDataFim, dtFimOF)

                        End If      'do tipo de ultimo Update


                        'sem intervalo nenhuma obra fica completamente escondida....
                        If blnAlgumRegistoDanificado Then

                            'Mudei para Inserir intervalo autonomo aqui !!!!
                            If dtHoraFim > LimiteInferiorTempoExtra Then

                                ' The fields for the gap insert come from the row just changed.
                                varEmissor = rsData.Rows(intI)("Emissor")
                                varOrdemTrabalho = rsData.Rows(intI)("OrdemTrabalho")
                                strOficinaOF = rsData.Rows(intI)("Oficina") & ""
                                varFaseOF = rsData.Rows(intI)("Fase")
                                dtDataMovimento = rsData.Rows(intI)("Data")

                                'Verificar se tenho periodo deixado por registar durante a noite?????
                                If blnArredondamentoParcialObras Then

                                    ' When partial rounding is on and PeriodoInterrompido_Old
                                    ' returns True, two pieces are inserted around the middle
                                    ' period instead of one. The flag is then cleared, which skips
                                    ' the whole-interval insert below.
                                    If PeriodoInterrompido_Old(IntNumeroEmpregado, dtDataInicio, dtDataFim, dtPeriodoMeio, dtPeriodoMeio2) = True Then
                                        Call InserirNovoRegistoObra(varEmissor, _
                                                                      varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                                                      IntNumeroEmpregado, dtDataMovimento, _
                                                                      dtDataInicio, dtPeriodoMeio, intCodigoExtra, 0, _
                                                                      dtDataInicio, dtPeriodoMeio)

                                        'O inicio das horas deste registo é o início do período que está por registar.
                                        'Alterei essa data para dtPeriodoMeio porque não estava a sair o novo registo.
                                        'Se se verificar que não houve influência em nada, esta alteração é para manter.

                                        If InserirNovoRegistoObra(varEmissor, _
                                                       varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                                       IntNumeroEmpregado, dtDataMovimento, _
                                                        dtPeriodoMeio2, dtDataFim, intCodigoExtra, 0, _
                                                       dtPeriodoMeio2, dtDataFim) = True Then

                                            ' Only the result of the second piece sets blnRepetir.
                                            blnRepetir = True
                                        End If

                                        ' Clearing here keeps the next block from inserting the
                                        ' whole interval over the two pieces.
                                        blnAlgumRegistoDanificado = False

                                    End If

                                End If

                                'só se não teve Arredondamento Parcial...
                                'Se Intervalo estiver Dentro 
                                If blnAlgumRegistoDanificado And dtDataFim <= UltimaHoraPonto(IntNumeroEmpregado, dtDataInicio) Then


                                    ' Otherwise the whole processed interval is inserted with the
                                    ' extra code, but only if its end does not pass
                                    ' UltimaHoraPonto for this employee and start.
                                    If InserirNovoRegistoObra(varEmissor, _
                                          varOrdemTrabalho, strOficinaOF, varFaseOF, _
                                          IntNumeroEmpregado, dtDataMovimento, _
                                          dtDataInicio, dtDataFim, intCodigoExtra, 0, _
                                          dtDataInicio, dtDataFim) = True Then

                                        blnRepetir = True
                                    End If

                                End If
                            End If

                            ' Reset for every row that set it, so each row decides on its own.
                            blnAlgumRegistoDanificado = False

                        End If

                    End If      'do IsDBNull

                    intI = intI + 1
                Loop

            End If

            ' The table is cleared after use.
            rsData.Clear()

        End If


        ' Reached on every path without a runtime error, whether or not any row matched.
        InserirPontoObra = True

        Exit Function

' Error handler: the return value stays False as set at the start.
TrataErro:
    
        ' With MsgOk zero, the error text is appended with a timestamp to ErrosWS.txt in
        ' DirectoriaAplicacao; any other value shows it in a message box.
        If MsgOk = 0 Then

            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirPontoObra() " & Err.Description)

        Else

            MsgBox(Err.Description)

        End If


        Exit Function
    End Function


End Module
