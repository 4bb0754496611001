' Closes open work-time records in PontoObras for an employee range, or for the employees listed
' in sisEventos, over a date window. It first clears any end time more than one calendar day after
' its start. It then reads the rows ordered by employee and start, and walks them with a single
' index that looks back at row i-1 and ahead at row i+1. For each row it sets end times through
' alteraRegistoObra, Encerrar, InserirNovoRegistoObra, UltimaHoraPonto and ProxSaidaPonto. Locals
' such as DataHoraInicio, Fase and the schedule settings carry values from one row to the next, so
' the order of steps inside the loop matters. The function returns True only when the loop
' finishes without a runtime error.
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module ProcessamentoObras
    'arredondamento parcial [Obras]

    Public Function EncerrarObras(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date, ByVal blnRepetir As Boolean, ByVal blnRecolha As Boolean) As Boolean

        ' Any runtime error jumps to the handler and the result stays False, but UPDATE and DELETE
        ' statements that already ran are not undone.
        On Error GoTo Erro_EncerrarObras
        EncerrarObras = False
        ' The empty table is replaced by the one FastExecReader returns further down.
        Dim rs As New DataTable

        Dim arredondarPonto As Boolean
        Dim Fase As Integer
        Dim Emissor As Integer
        Dim OrdemTrabalho As Long
        Dim Data As Date, DataNova As Date
        Dim DataHoraInicio As DateTime, DataHoraFim As Date
        Dim DataHoraInicioNova As Date, DataHoraFimNova As Date
        Dim CodigoExtra As Integer
        Dim NovoRegisto As Boolean

        Dim exportarInicioFimdia As Boolean
        Dim HoraInicioFimdia As Date
        Dim Oficina As String

        Dim sSql As String
        Dim bDadosValidos As Boolean

        Dim NumeroCandidato As String

        Dim lngNumeroEmpregado As Long
        Dim strCondicao As String

        Dim blnProcess As Boolean

        Dim teste As Date
        Dim limiteDia As Boolean
        Dim lResult As Long

        Dim i As Long, j As Long

        'valor a mostrar numa mensagem no final
        EncerrarObras = False

        'passa a data para uma variavel local
        Data = DataIni
        'Apanha o 1º numero de empregado
        lngNumeroEmpregado = lngNumeroEmpregadoIni
        'Processamento de todos
        blnProcess = (lngNumeroEmpregado = 0) Or (lngNumeroEmpregadoIni <> lngNumeroEmpregadoFim)
        'Apanha só o seu historico
        If blnRecolha Then
            ' With blnRecolha the employee bounds are ignored, and the filter uses only employees
            ' named in sisEventos rows with TipoEvento 16.
            strCondicao = "PontoObras.NumeroEmpregado in(Select EmpregadoIni From sisEventos Where TipoEvento=16)"
        Else
            ' The bounds are inclusive, so 100 and 105 select six employee numbers, and equal
            ' bounds select a single employee.
            strCondicao = "PontoObras.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And PontoObras.NumeroEmpregado <= " & lngNumeroEmpregadoFim
        End If
        sSql = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra, PontoObras.DataHoraFim, " &
                "PontoObras.NumeroHoras, PontoObras.Exportado, PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras, " &
                "(Select Obras.TipoObra From Obras Where Obras.Emissor=PontoObras.Emissor And Obras.OrdemTrabalho=PontoObras.OrdemTrabalho " &
                " And Obras.Oficina=PontoObras.Oficina) As TipoObra FROM PontoObras WHERE " & strCondicao & " And PontoObras.Data >= '" & Format(DataIni, "yyyy-MM-dd") & "' And PontoObras.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "' ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra;"

        ' This statement has no employee filter, so it applies to every employee in the window.
        ' DateDiff counts day boundaries: a start on the 1st at 22:00 with an end on the 3rd at
        ' 01:00 gives 2 and is cleared, while an end on the 2nd at 06:00 gives 1 and is kept.
        sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null  WHERE DateDiff(""DAY"", DataHoraInicio, DataHoraFim)>1 And PontoObras.Data >= '" & Format(DataIni, "yyyy-MM-dd") & "' And PontoObras.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "'"

        lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)


        ' The date bounds are inclusive, compared as yyyy-MM-dd text. TipoObra comes from the
        ' Obras row with the same Emissor, OrdemTrabalho and Oficina. Ordering by employee and
        ' then start is what lets the loop treat rows i-1, i and i+1 as consecutive records of one
        ' worker.
        sSql = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra, PontoObras.DataHoraFim, " &
                "PontoObras.NumeroHoras, PontoObras.Exportado, PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras, " &
                "(Select Obras.TipoObra From Obras Where Obras.Emissor=PontoObras.Emissor And Obras.OrdemTrabalho=PontoObras.OrdemTrabalho " &
                " And Obras.Oficina=PontoObras.Oficina) As TipoObra FROM PontoObras WHERE " & strCondicao & " And PontoObras.Data >= '" & Format(DataIni, "yyyy-MM-dd") & "' And PontoObras.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "' ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra;"

        rs = LigacaoFastOLEDB.FastExecReader(sSql)


        ' j grows only when blnProcess is True. In a single-employee run it stays 0, so the
        ' schedule test below re-reads the settings on every row.
        j = 0 ' conta registos
        i = 0

        ' Rows.Count is used as a Boolean here, so any nonzero count counts as True.
        If rs.Rows.Count Then
            ' The loop body moves i itself, by two when a duplicate row is deleted. The loop also
            ' ends after the tail handling pushes i past the last row.
            Do While i <= rs.Rows.Count - 1
                'dadosValidos é utilizado  para saber se o registo é apto a ser fechado.

                bDadosValidos = True

                lngNumeroEmpregado = rs.Rows(i).Item("NumeroEmpregado")
                Emissor = rs.Rows(i).Item("Emissor")
                OrdemTrabalho = rs.Rows(i).Item("OrdemTrabalho")
                ' Appending "" turns a DBNull Oficina into an empty string. When Fase is null, the
                ' Fase value from the previous row is kept.
                Oficina = rs.Rows(i).Item("Oficina") & ""
                If Not IsDBNull(rs.Rows(i).Item("Fase")) Then
                    Fase = rs.Rows(i).Item("Fase")
                End If


                Data = rs.Rows(i).Item("Data")

                'apanhar a hora de inicio/fimdia

                If j = 0 OrElse lngNumeroEmpregado <> rs.Rows(i - 1).Item("NumeroEmpregado") Then
                    HoraInicioFimdia = LerHorarioEmpregadoData(lngNumeroEmpregado, Data, "HoraInicioFimDia", #12:00:00 AM#)
                    exportarInicioFimdia = LerHorarioEmpregadoData(lngNumeroEmpregado, Data, "ExportarInicioFimDiaPonto", 0)
                End If

                ' This runs before DataHoraInicio and DataHoraFim are reloaded, so it tests the
                ' previous row's start and end against row i's null end. Row i-1 is passed to
                ' alteraRegistoObra together with that previous start.
                If IsDBNull(rs.Rows(i).Item("DataHoraFim")) And Format(DataHoraFim, "yyyy-MM-dd") = Format(DataHoraInicio, "yyyy-MM-dd") And DataHoraFim > DataHoraInicio And DataHoraFim <> #12:00:00 AM# Then
                    If lngNumeroEmpregado = rs.Rows(i - 1).Item("NumeroEmpregado") Then
                        limiteDia = alteraRegistoObra(rs, i - 1, #12:00:00 AM#, DataHoraInicio, 0, False)
                    End If
                    blnRepetir = True

                End If

                ' DataHoraInicio takes this row's start.
                DataHoraInicio = rs.Rows(i).Item("DataHoraInicio")

                ' A null end is represented by #12:00:00 AM#, which is Date.MinValue, so the later
                ' "> #12:00:00 AM#" tests mean "an end is set".
                If IsDBNull(rs.Rows(i).Item("DataHoraFim")) Then
                    DataHoraFim = #12:00:00 AM#
                Else
                    DataHoraFim = rs.Rows(i).Item("DataHoraFim")
                End If

                If DataHoraFim <> #12:00:00 AM# Then

                    ' This repeats the one-day span check for this row. It updates the database
                    ' and the local end, but the DataHoraFim cell in rs keeps the value read by
                    ' the query.
                    If DateDiff(DateInterval.Day, DataHoraInicio, DataHoraFim) > 1 Then

                        ' NumeroHoras is written as 00:00 on the OLE base date 1899-12-30, meaning
                        ' zero hours. The match uses employee and start only, so every record of
                        ' that employee with this start is reopened.
                        sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null, PontoObras.NumeroHoras='1899-12-30 " & Format(#12:00:00 AM#, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"
                        lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)
                        DataHoraFim = #12:00:00 AM#

                    End If
                End If

                ' CodigoExtra is kept after the loop step and is used in the tail handling to
                ' choose between inserting and altering.
                CodigoExtra = rs.Rows(i).Item("CodigoExtra")

                ' With partial rounding, a zero-length record is reopened and then handed to
                ' Encerrar. If Encerrar fails, the row is marked invalid and the closing block
                ' below is skipped.
                If blnArredondamentoParcialObras And (DataHoraInicio = DataHoraFim) Then

                    sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null, PontoObras.NumeroHoras='1899-12-30 " & Format(#12:00:00 AM#, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"
                    lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)


                    If Not Encerrar(rs, i, rs.Rows(i).Item("NumeroEmpregado"), rs.Rows(i).Item("DataHoraInicio")) Then
                        bDadosValidos = False
                    End If

                End If

                If bDadosValidos Then

                    'encerramento dia anterior
                    If IsDBNull(rs.Rows(i).Item("DataHoraFim")) Then
                        ' This handles the last row when the export flag is set. The end becomes
                        ' UltimaHoraPonto for the start date, applied only when that value is set,
                        ' later than the start, and the row is not exported.
                        If i + 1 > rs.Rows.Count - 1 And exportarInicioFimdia Then
                            'Last record
                            DataHoraFim = UltimaHoraPonto(lngNumeroEmpregado, CDate(Format(DataHoraInicio, "yyyy-MM-dd")))
                            If DataHoraFim > #12:00:00 AM# And DataHoraFim > rs.Rows(i).Item("DataHoraInicio") And Not rs.Rows(i).Item("Exportado") Then
                                limiteDia = alteraRegistoObra(rs, i, #12:00:00 AM#, DataHoraFim, 0, False)
                            End If
                        Else
                            If i + 1 < rs.Rows.Count Then
                                ' The stored end has a midnight time, the next row is the same
                                ' employee on the same day and starts later, and this start is
                                ' after the SomaHoras value for the day and HoraInicioFimdia.
                                ' Example: an open row at 08:00 followed by one at 10:30 gives an
                                ' end of 10:30.
                                If CDate(Format(DataHoraFim, "HH:mm:ss")) = #12:00:00 AM# And lngNumeroEmpregado = rs.Rows(i + 1).Item("NumeroEmpregado") And Format(DataHoraInicio, "yyyy-MM-dd") = Format(rs.Rows(i + 1).Item("DataHoraInicio"), "yyyy-MM-dd") And
                 rs.Rows(i + 1).Item("DataHoraInicio") > DataHoraInicio And DataHoraInicio > SomaHoras(CDate(Format(DataHoraInicio, "yyyy-MM-dd")), HoraInicioFimdia, 1) Then

                                    DataHoraFim = rs.Rows(i + 1).Item("DataHoraInicio")

                                    If exportarInicioFimdia Then
                                        ' When PontoEntrada reports the next start as an entry, a
                                        ' ProxSaidaPonto result strictly between the two starts
                                        ' replaces it. Example: a start at 08:00, a next start at
                                        ' 13:00 and an exit at 12:00 give an end of 12:00.
                                        If PontoEntrada(lngNumeroEmpregado, DataHoraFim) Then
                                            'arredondar à saida
                                            teste = ProxSaidaPonto(lngNumeroEmpregado, DataHoraInicio, DataHoraInicio)

                                            If teste < DataHoraFim And teste > DataHoraInicio Then
                                                DataHoraFim = teste
                                                arredondarPonto = True
                                            End If

                                        End If
                                    End If

                                    ' The end is applied only if it falls after the start.
                                    ' Otherwise the row stays open.
                                    If DataHoraFim > DataHoraInicio Then limiteDia = alteraRegistoObra(rs, i, #12:00:00 AM#, DataHoraFim, 0, False)

                                Else
                                    ' lngNumeroEmpregado was loaded from this same row, so this
                                    ' test holds for every row and the export flag alone decides
                                    ' the branch.
                                    If lngNumeroEmpregado = rs.Rows(i).Item("NumeroEmpregado") Or Data < DateTime.Now Then
                                        If exportarInicioFimdia Then
                                            DataHoraFim = UltimaHoraPonto(lngNumeroEmpregado, CDate(Format(DataHoraInicio, "yyyy-MM-dd")))
                                            If DataHoraFim > #12:00:00 AM# And DataHoraFim > rs.Rows(i).Item("DataHoraInicio") And Not rs.Rows(i).Item("Exportado") Then
                                                limiteDia = alteraRegistoObra(rs, i, #12:00:00 AM#, DataHoraFim, 0, False)
                                            End If
                                        End If

                                    Else
                                    End If
                                End If
                            Else
                                If exportarInicioFimdia Then
                                    If Hour(DataHoraInicio) < Hour(HoraInicioFimdia) And Format(Data, "yyyy-MM-dd") < Format(DataHoraInicio, "yyyy-MM-dd") Then
                                        DataHoraFim = ProxSaidaPonto(lngNumeroEmpregado, DateAdd(DateInterval.Day, -1, CDate(Format(DataHoraInicio, "yyyy-MM-dd"))), DataHoraInicio)
                                    Else
                                        If blnArredondamentoParcialObras Then
                                            DataHoraFim = ProxSaidaPonto(lngNumeroEmpregado, DataHoraInicio, DataHoraInicio)
                                        Else
                                            DataHoraFim = UltimaHoraPonto(lngNumeroEmpregado, CDate(Format(DataHoraInicio, "yyyy-MM-dd")))
                                        End If
                                    End If
                                    If DataHoraFim > #12:00:00 AM# And DataHoraFim >= rs.Rows(i).Item("DataHoraInicio") And Not rs.Rows(i).Item("Exportado") Then
                                        limiteDia = alteraRegistoObra(rs, i, #12:00:00 AM#, DataHoraFim, 0, False)
                                    End If
                                Else
                                End If

                            End If
                        End If

                    End If

                End If

                ' From here on, row i is the next record and row i-1 is the one just processed.
                i = i + 1

                If i < rs.Rows.Count Then
                    NumeroCandidato = rs.Rows(i).Item("NumeroEmpregado")
                    ' NovoRegisto marks a change of employee or a next start on a later calendar
                    ' day. The yyyy-MM-dd text sorts in date order.
                    NovoRegisto = rs.Rows(i).Item("NumeroEmpregado") <> lngNumeroEmpregado Or Format(DataHoraInicio, "yyyy-MM-dd") < Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd")
                    DataNova = rs.Rows(i).Item("Data")
                    DataHoraInicioNova = rs.Rows(i).Item("DataHoraInicio")
                    ' DataHoraFimNova reads the cell from the query result, not any end written by
                    ' alteraRegistoObra above.
                    If IsDBNull(rs.Rows(i - 1).Item("DataHoraFim")) Then
                        DataHoraFimNova = #12:00:00 AM#
                    Else
                        DataHoraFimNova = rs.Rows(i - 1).Item("DataHoraFim")
                    End If

                    ' This detects an overlap on the same Data: the next row starts before the
                    ' previous, unexported row ends. Example: 08:00–12:00 followed by a start at
                    ' 11:00. Row i is reopened and then closed by Encerrar using the previous
                    ' row's employee and start.
                    If Not NovoRegisto And DataHoraInicioNova > #12:00:00 AM# And DataHoraInicioNova < DataHoraFimNova And DataNova = rs.Rows(i - 1).Item("Data") And Not rs.Rows(i - 1).Item("Exportado") Then
                        sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null, PontoObras.NumeroHoras='1899-12-30 " & Format(#12:00:00 AM#, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                        lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)

                        If Not Encerrar(rs, i, rs.Rows(i - 1).Item("NumeroEmpregado"), rs.Rows(i - 1).Item("DataHoraInicio")) Then
                            bDadosValidos = False
                        End If


                    End If

                    ' The adjustments below run only when the employee's schedule enables the
                    ' export flag.
                    If bDadosValidos And exportarInicioFimdia Then


                        If IsDBNull(rs.Rows(i - 1).Item("DataHoraFim")) Then
                            DataHoraFimNova = #12:00:00 AM#
                        Else
                            DataHoraFimNova = rs.Rows(i - 1).Item("DataHoraFim")
                        End If

                        ' On an employee or day change, a previous row that ended on its start day
                        ' is extended to the ProxSaidaPonto exit after that end. Example:
                        ' 14:00–17:00 with an exit at 18:00 gives a new end of 18:00.
                        If NovoRegisto And DataHoraFimNova > #12:00:00 AM# And Format(rs.Rows(i - 1).Item("DataHoraInicio"), "yyyy-MM-dd") = Format(DataHoraFimNova, "yyyy-MM-dd") And Not rs.Rows(i - 1).Item("Exportado") Then

                            DataHoraFim = ProxSaidaPonto(lngNumeroEmpregado, DataHoraFimNova, DataHoraFimNova)
                            If DataHoraFim > #12:00:00 AM# And DataHoraFim > rs.Rows(i - 1).Item("DataHoraInicio") Then limiteDia = alteraRegistoObra(rs, i - 1, #12:00:00 AM#, DataHoraFim, 0, False)

                        ElseIf Not IsDBNull(rs.Rows(i - 1).Item("DataHoraFim")) And Not rs.Rows(i - 1).Item("Exportado") And rs.Rows(i - 1).Item("CodigoExtra") = 0 Then

                            If blnArredondamentoParcialObras Then
                                ' With partial rounding, if the previous row's end is an entry
                                ' punch, row i is reopened and then passed to Encerrar.
                                If PontoEntrada(lngNumeroEmpregado, rs.Rows(i - 1).Item("DataHoraFim")) Then

                                    sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null, PontoObras.NumeroHoras='1899-12-30 " & Format(#12:00:00 AM#, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                                    lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)

                                    If Not Encerrar(rs, i, rs.Rows(i - 1).Item("NumeroEmpregado"), rs.Rows(i).Item("DataHoraInicio")) Then
                                        bDadosValidos = False
                                    End If

                                End If
                            Else
                                If DataHoraInicio = DataHoraFim Then

                                End If
                            End If
                        Else

                        End If

                    ElseIf bDadosValidos Then
                    Else
                    End If
                    If i < rs.Rows.Count Then
                        ' This finds two consecutive starts: row i is open, belongs to the same
                        ' employee, job and phase as the previous row, and its TipoObra is not 7.
                        If IsDBNull(rs.Rows(i).Item("DataHoraFim")) And lngNumeroEmpregado = rs.Rows(i).Item("NumeroEmpregado") And Emissor = rs.Rows(i).Item("Emissor") And OrdemTrabalho = rs.Rows(i).Item("OrdemTrabalho") And Oficina = rs.Rows(i).Item("Oficina") & "" And Not IsDBNull(rs.Rows(i).Item("Fase")) AndAlso Fase = rs.Rows(i).Item("Fase") And rs.Rows(i).Item("DataHoraInicio") = DataHoraInicioNova And rs.Rows(i).Item("TipoObra") <> 7 Then

                            ' The earlier record is reopened first, by employee and start, before
                            ' the later one is removed.
                            sSql = "Update PontoObras Set PontoObras.DataHoraFim=Null, PontoObras.NumeroHoras='1899-12-30 " & Format(#12:00:00 AM#, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(i - 1).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i - 1).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                            lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)


                            'cancelar 2 incios consecutivos
                            ' Only row i is deleted: it is matched on its job, phase and extra code too,
                            ' so a next row with the same start on another job stays.
                            sSql = "Delete From PontoObras Where PontoObras.NumeroEmpregado=" & rs.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'" & _
                                " And PontoObras.Emissor=" & rs.Rows(i).Item("Emissor") & " And PontoObras.OrdemTrabalho=" & rs.Rows(i).Item("OrdemTrabalho") & " And PontoObras.Oficina" & IIf(IsDBNull(rs.Rows(i).Item("Oficina")), " Is Null", "='" & Replace(rs.Rows(i).Item("Oficina") & "", "'", "''") & "'") & _
                                " And PontoObras.Fase" & IIf(IsDBNull(rs.Rows(i).Item("Fase")), " Is Null", "=" & rs.Rows(i).Item("Fase")) & " And PontoObras.CodigoExtra=" & rs.Rows(i).Item("CodigoExtra")
                            ' The Oficina and Fase conditions switch to Is Null for null cells,
                            ' and quotes in Oficina are doubled.
                            lResult = LigacaoFastOLEDB.FastExecNonQuery(sSql)
                            ' This skips the deleted row so the loop does not process it.
                            i = i + 1

                        End If

                    End If

                Else
                    'tratamento no ultimo registo

                    If i = rs.Rows.Count And exportarInicioFimdia Then

                        If Not IsDBNull(rs.Rows(i - 1).Item("DataHoraFim")) Then
                            ' Only a previous row that ended on its start day is touched. The new
                            ' end comes from ProxSaidaPonto after the old end under partial
                            ' rounding, or else from UltimaHoraPonto for its Data.
                            If Format(rs.Rows(i - 1).Item("DataHoraInicio"), "yyyy-MM-dd") = Format(rs.Rows(i - 1).Item("DataHoraFim"), "yyyy-MM-dd") Then
                                If blnArredondamentoParcialObras Then
                                    DataHoraFim = ProxSaidaPonto(lngNumeroEmpregado, rs.Rows(i - 1).Item("DataHoraFim"), rs.Rows(i - 1).Item("DataHoraFim"))
                                Else
                                    DataHoraFim = UltimaHoraPonto(lngNumeroEmpregado, CDate(Format(rs.Rows(i - 1).Item("Data"), "yyyy-MM-dd")))
                                End If
                                If DataHoraFim > #12:00:00 AM# And DataHoraFim > rs.Rows(i - 1).Item("DataHoraInicio") Then

                                    ' With a nonzero CodigoExtra, the old record is kept and a new
                                    ' one from the old end to the new end is inserted with zeros.
                                    ' Example: 09:00–11:00 with code 3 and a last punch at 17:00
                                    ' adds 11:00–17:00.
                                    If CodigoExtra <> 0 Then
                                        If InserirNovoRegistoObra(Emissor, OrdemTrabalho, Oficina, Fase, lngNumeroEmpregado, Data, rs.Rows(i - 1).Item("DataHoraFim"), DataHoraFim, 0, 0, rs.Rows(i - 1).Item("DataHoraFim"), DataHoraFim) Then
                                            blnRepetir = True
                                        End If

                                    Else

                                        ' Without an extra code, the last row's end is moved only
                                        ' if the new end differs from the stored one.
                                        If rs.Rows(i - 1).Item("DataHoraFim") <> DataHoraFim Then limiteDia = alteraRegistoObra(rs, i - 1, #12:00:00 AM#, DataHoraFim, 0, False)

                                    End If

                                End If
                            End If
                        End If
                        ' This pushes i past the last row, which ends the loop.
                        i = i + 1
                    End If

                End If

                ' Counting only when blnProcess is True means a single-employee run never sets j
                ' above 0.
                If blnProcess Then j = j + 1

                'Loop até ao fim do ficheiro
            Loop
        End If

        ' This empties the in-memory rows only. The database changes made above remain.
        rs.Clear()

        ' The function reaches True only after every row has been walked without a runtime error.
        EncerrarObras = True

Sair_EncerrarObras:

        Exit Function

Erro_EncerrarObras:

        ' When Principal.MsgOk is 0, the error is appended with a timestamp to ErrosWS.txt in the
        ' application directory. Otherwise it is shown in a message box.
        If Principal.MsgOk = 0 Then

            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " EncerrarObras() " & Err.Description)

        Else
            MsgBox(Err.Description)


        End If

        ' The handler leaves through the common exit, so the function returns False.
        GoTo Sair_EncerrarObras

    End Function


End Module
