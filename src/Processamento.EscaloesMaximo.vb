' Splits overtime hour records in HorasEmpregado when an employee's running total for an escalão
' passes that escalão's ceiling, and gives the excess an escalão code. Both routines read the
' ceilings from EspecialidadesEscaloes, sorted by group and then by ceiling. For each escalão they
' load the matching hour records, sorted by employee and start time, and add up each employee's
' hours. The first record that meets the threshold is shortened by an UPDATE, and a new TipoHora 2
' row is INSERTed for the remainder; that employee's later records for the escalão are then
' recoded. Each row's ceiling becomes the lower bound for the next row of the same group; the
' monthly routine covers the two given dates and the yearly routine covers 1 January of the end
' date's year through that date.
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento
    ''' <summary>
    ''' Works on the monthly ceilings. Employee and date bounds are inclusive, because the hour
    ''' query compares them with &gt;= and &lt;=.
    ''' </summary>
    Public Sub escaloesMaximoMes(EmpregadoIni As Long, _
    EmpregadoFim As Long, _
    dtDataIni As Date, _
    dtDataFim As Date)
        Dim DtTEscaloes As New DataTable
        Dim DtTHorasEscalao As New DataTable
        Dim DtTSQL As String
        Dim EscalaoAntes As Date
        Dim Grupo As Integer
        Dim i As Integer
        Dim j As Integer
        Dim z As Integer
        Dim NumeroEmpregado As Long
        Dim Continua As Boolean
        Dim SeparadorFieldSql As String
        Dim HorasRealizadas As Date
        Dim DataNormalNocturno As Date
        Dim EscalaoINT As Integer
        Dim Sql As String
        Dim DataInicio As Date
        Dim DataFim As Date
        Dim DtT As New DataTable
        ' Any runtime error jumps to the handler at the end. Errors 3022 and 3146 resume at the
        ' statement after the failing one, so the pass goes on past that statement.
        On Error GoTo escaloesMaximoMes_Error

        ' When BaseSqlCronos holds a name, date literals are quoted with apostrophes; otherwise
        ' they are wrapped in # as Access SQL expects. Every date in the statements below uses
        ' this separator.
        If BaseSqlCronos <> "" Then
            SeparadorFieldSql = "'"
        Else
            SeparadorFieldSql = "#"
        End If

        ' When CodNormalNoturno is nonzero, rows that have only NumeroHorasNormais are loaded as
        ' well; otherwise a constant 0 column keeps the same shape. Sorting by Grupo and then by
        ' ceiling is what lets the previous row's ceiling serve as the next row's lower bound.
        If CodNormalNoturno <> 0 Then
            Sql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoMes, " &
                "EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasNormais FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.MaximoEscalaoMes Is Null " &
                " OR Not EspecialidadesEscaloes.NumeroHorasNormais Is Null " &
                " ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Escalao"

        Else
            Sql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoMes, " &
                "EspecialidadesEscaloes.Grupo, 0 As NumeroHorasNormais FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.MaximoEscalaoMes Is Null " &
                " ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Escalao"

        End If
        'deve marcar trabalho nocturno nos que têm horas suplementares no mesmo dia
        'á hora normal de nocturno para não duplicar
        DtTEscaloes = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)

        Dim dataHoraEscalao As Date
        Dim DataNaoPode As Boolean
        Dim GrupoFixo As Integer

        j = 0
        Do While j < DtTEscaloes.Rows.Count
            If Not IsDBNull(DtTEscaloes.Rows(j)("MaximoEscalaoMes")) Then
                ' Turns a ceiling given in hours into a Date offset from #12/30/1899#. For
                ' example, 50 hours gives Int(50/24) = 2 days, and 50 Mod 24 adds 2 hours, so the
                ' result is two days and two hours after the base. When the column is null, the
                ' previous row's value is kept.
                dataHoraEscalao = DateAdd(DateInterval.Day, Int(DtTEscaloes.Rows(j)("MaximoEscalaoMes") / 24), #12/30/1899#)
                dataHoraEscalao = DateAdd(DateInterval.Hour, DtTEscaloes.Rows(j)("MaximoEscalaoMes") Mod 24, dataHoraEscalao)
            End If
            'se o TipoHora não for 3, está a ALTER um escalão de horas diurnas ou suplementares
            DtTSQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " &
                "HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora " &
                "FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) AND " &
                "HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni.ToString & " AND " &
                "HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim.ToString & " AND " &
                "HorasEmpregado.CodigoExtra = " & DtTEscaloes.Rows(j)("Escalao") &
                " AND HorasEmpregado.Data >= " & SeparadorFieldSql & Format(dtDataIni, "yyyy-MM-dd") & SeparadorFieldSql &
                " AND HorasEmpregado.Data <= " & SeparadorFieldSql & Format(dtDataFim, "yyyy-MM-dd") & SeparadorFieldSql &
                " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            ' Only records still coded with this escalão and without JustificacaoExtra are loaded.
            ' The per-employee reset below depends on the sort by employee and then by DataInicio.
            DtTHorasEscalao = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(DtTSQL)

            ' EscalaoINT and GrupoFixo always come from the first escalão row, not from row j. So
            ' the group test passes only for rows in the first row's group, and split or recoded
            ' records always get the first row's Escalao.
            If DtTEscaloes.Rows.Count >= 1 Then
                'actualiza a tabela Horas
                EscalaoINT = CInt(DtTEscaloes.Rows(0)("Escalao"))
                If Not IsDBNull(DtTEscaloes.Rows(0)("Grupo")) Then
                    GrupoFixo = DtTEscaloes.Rows(0)("Grupo")
                End If
            Else
                GrupoFixo = 0
            End If
            DataNaoPode = dataHoraEscalao = #12:00:00 AM# Or EscalaoANTES = dataHoraEscalao
            ' A null Grupo leaves the previous row's group in place.
            If Not IsDBNull(DtTEscaloes.Rows(j)("Grupo")) Then
                Grupo = DtTEscaloes.Rows(j)("Grupo")
            End If


            i = 0
            NumeroEmpregado = 0
            z = 0
            Do While z < DtTHorasEscalao.Rows.Count
                ' A new employee restarts the running total and clears Continua. Because
                ' NumeroEmpregado starts at 0, the first record resets unless its employee number
                ' is 0.
                If NumeroEmpregado <> DtTHorasEscalao.Rows(z)("NumeroEmpregado") Then
                    HorasRealizadas = #12:00:00 AM#
                    Continua = False
                End If
                ' EscalaoDEPOIS is computed with SomaHoras from the running total, the current
                ' ceiling and the previous ceiling (DataNormalNocturno). It is the amount moved to
                ' the new record and removed from the old one.
                EscalaoANTES = dataHoraEscalao
                HorasRealizadas = SomaHoras(HorasRealizadas, DtTHorasEscalao.Rows(z)("Horas"), 1)
                Dim EscalaoDEPOIS As Date = SomaHoras(HorasRealizadas, SomaHoras(EscalaoANTES, DataNormalNocturno, -1), -1)
                'Se é o mesmo grupo e ainda não excedeu o número de horasnormais e já excedeu o escalão ano, escreve na tabela de horas suplementares
                If Not Continua And EscalaoANTES > DataNormalNocturno And HorasRealizadas > DateTimeDif(DataNormalNocturno, EscalaoANTES) _
                    And GrupoFixo = Grupo And EscalaoINT > 0 Then
                    ' Continua allows only one split per employee per escalão. After the split,
                    ' the ElseIf branch handles that employee's remaining records.
                    Continua = True
                    ' Split point inside the record. The shortened original ends here and the new
                    ' record starts here.
                    DataInicio = DateTimeDif(EscalaoDEPOIS, DtTHorasEscalao.Rows(z)("DataFim"))
                    ' The following UPDATE finds the row by TipoHora, NumeroEmpregado and
                    ' DataInicio to the minute, and changes every row that matches all three.
                    DataFim = DtTHorasEscalao.Rows(z)("DataFim")
                    'actualiza o final da primeira parcela de horas suplementares com o sobrante
                    DtT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim=" & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd HH:mm") & SeparadorFieldSql _
                        & ", Horas=" & SeparadorFieldSql & "1899-12-30 " & Format(DateTimeDif(EscalaoDEPOIS, DtTHorasEscalao.Rows(z)("Horas")), "HH:mm") & SeparadorFieldSql _
                        & " Where HorasEmpregado.TipoHora=" & DtTHorasEscalao.Rows(z)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & DtTHorasEscalao.Rows(z)("NumeroEmpregado") _
                        & " AND HorasEmpregado.DataInicio = " & SeparadorFieldSql & Format(DtTHorasEscalao.Rows(z)("DataInicio"), "yyyy-MM-dd HH:mm") & SeparadorFieldSql)

                    ' If the split point falls after the original end, the new record ends at the
                    ' split point plus EscalaoDEPOIS instead. The INSERT that follows always
                    ' writes TipoHora 2, whatever the source record's type, and stamps Data with
                    ' the split point's date.
                    If DataInicio > DataFim Then
                        DataFim = SomaHoras(DataInicio, EscalaoDEPOIS, 1)
                    End If
                    'insere uma nova parcela de horas suplementares
                    DtT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Insert Into HorasEmpregado(TipoHora, NumeroEmpregado, Data, DataInicio, DataFim, Horas, CodigoExtra) Values(2, " & DtTHorasEscalao.Rows(z)("NumeroEmpregado") & ", " & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd") & SeparadorFieldSql & ", " & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql & "," & SeparadorFieldSql & Format(DataFim, "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql & ", " & SeparadorFieldSql & Format(EscalaoDEPOIS, "HH:mm") & SeparadorFieldSql & ", " & EscalaoINT & ")")
                ElseIf Continua And DtTHorasEscalao.Rows(z)("CodigoExtra") <> EscalaoINT Then
                    'se já excedeu o maximo vai alterar 
                    DtT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoExtra=" & EscalaoINT & " Where HorasEmpregado.TipoHora=" & DtTHorasEscalao.Rows(z)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado=" & DtTHorasEscalao.Rows(z)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & SeparadorFieldSql & Format(DtTHorasEscalao.Rows(z)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql)
                End If
                i += 1
                ' Stored after the record is processed, so the next iteration can tell that the
                ' employee changed.
                NumeroEmpregado = DtTHorasEscalao.Rows(z)("NumeroEmpregado")
                z += 1
            Loop
            DtTHorasEscalao.Clear()
            If j <= DtTEscaloes.Rows.Count - 1 Then
                ' The ceiling just processed becomes the lower bound for the next escalão row.
                DataNormalNocturno = dataHoraEscalao
                j += 1
                If j <= DtTEscaloes.Rows.Count - 1 Then
                    ' When the next row starts another group, the lower bound resets to #12:00:00
                    ' AM#. That is earlier than any ceiling built on the 1899 base, so
                    ' EscalaoANTES > DataNormalNocturno holds for the first row of each group.
                    If Grupo <> DtTEscaloes.Rows(j)("Grupo") Then
                        DataNormalNocturno = #12:00:00 AM#
                    End If
                End If
            End If
        Loop
        DtTEscaloes.Clear()
        Exit Sub

escaloesMaximoMes_Error:
        ' These two error numbers are skipped. For any other error, control reaches the reporting
        ' below and then leaves the routine through End Sub.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' With MsgOk at 0, the error is appended with a timestamp to ErrosWS.txt in the
        ' application directory; otherwise it is shown in a message box.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesMaximoMes() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Yearly version of escaloesMaximoMes. It covers the start of dtDataFim's year through
    ''' dtDataFim, runs UPDATE and INSERT through FastExecNonQuery, and also requires EscalaoDEPOIS
    ''' to be above #12:00:00 AM# before writing.
    ''' </summary>
    Public Sub escaloesMaximoAno(EmpregadoIni As Long, _
    EmpregadoFim As Long, _
    dtDataFim As Date)
        Dim DataLimiteAno As Date
        Dim DtTEscaloes As New DataTable
        Dim DtTHorasEscalao As New DataTable
        Dim DtTSQL As String
        Dim EscalaoAntes As Date
        Dim EscalaoDepois As Date
        Dim Grupo As Integer
        Dim i As Integer
        Dim j As Integer
        Dim z As Integer
        Dim NumeroEmpregado As Long
        Dim Continua As Boolean
        Dim SeparadorFieldSql As String
        Dim HorasRealizadas As Date
        Dim DataNormalNocturno As Date
        Dim HoraLimite As Date
        Dim EscalaoINT As Integer
        Dim cmdString As String
        Dim Sql As String
        Dim GrupoContador As Integer
        Dim DataInicio As Date
        Dim DataFim As Date
        Dim DtS As Long
        On Error GoTo escaloesMaximoAno_Error

        If BaseSqlCronos <> "" Then
            SeparadorFieldSql = "'"
        Else
            SeparadorFieldSql = "#"
        End If

        ' Lower date bound for the hour query: 1 January of dtDataFim's year.
        DataLimiteAno = DateSerial(DatePart(DateInterval.Year, dtDataFim), 1, 1)

        ' Only escalões with a group and a positive yearly ceiling are loaded, so Grupo is never
        ' null in the rows read below.
        Sql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoAno, " &
            "EspecialidadesEscaloes.Grupo, 0 As NumeroHorasNormais FROM EspecialidadesEscaloes WHERE not EspecialidadesEscaloes.Grupo Is NUll And EspecialidadesEscaloes.MaximoEscalaoAno > 0  ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoAno, EspecialidadesEscaloes.Escalao"

        DtTEscaloes = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
        Dim dataHoraEscalao As Date
        Dim DataNaoPode As Boolean
        Dim GrupoFixo As Integer

        j = 0
        Do While j < DtTEscaloes.Rows.Count


            ' Uses the same hour-to-date conversion as the monthly routine, applied to
            ' MaximoEscalaoAno.
            If Not IsDBNull(DtTEscaloes.Rows(0)("MaximoEscalaoAno")) Then
                dataHoraEscalao = DateAdd(DateInterval.Day, Int(DtTEscaloes.Rows(j)("MaximoEscalaoAno") / 24), #12/30/1899#)
                dataHoraEscalao = DateAdd(DateInterval.Hour, DtTEscaloes.Rows(j)("MaximoEscalaoAno") Mod 24, dataHoraEscalao)
            End If

            DtTSQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " &
                "HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora " &
                "FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) AND " &
                "HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni.ToString & " AND " &
                "HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim.ToString & " AND " &
                "HorasEmpregado.CodigoExtra = " & DtTEscaloes.Rows(j)("Escalao") &
                " AND HorasEmpregado.Data >= " & SeparadorFieldSql & Format(DataLimiteAno, "yyyy-MM-dd") & SeparadorFieldSql &
                " AND HorasEmpregado.Data <= " & SeparadorFieldSql & Format(dtDataFim, "yyyy-MM-dd") & SeparadorFieldSql &
                " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            ' Hour records are taken from the start of the year to dtDataFim, sorted by employee
            ' and then by start time, as the per-employee reset requires.
            DtTHorasEscalao = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(DtTSQL)

            If DtTEscaloes.Rows.Count >= 1 Then
                'actualiza a tabela Horas
                EscalaoINT = CInt(DtTEscaloes.Rows(0)("Escalao"))
                ' As in the monthly routine, EscalaoINT and GrupoFixo come from the first escalão
                ' row for every j.
                GrupoFixo = CInt(DtTEscaloes.Rows(0)("Grupo"))
            Else
                GrupoFixo = 0
            End If
            DataNaoPode = dataHoraEscalao = #12:00:00 AM# Or EscalaoANTES = dataHoraEscalao

            Grupo = DtTEscaloes.Rows(j)("Grupo")
            i = 0
            NumeroEmpregado = 0
            z = 0
            Do While z < DtTHorasEscalao.Rows.Count
                If NumeroEmpregado <> DtTHorasEscalao.Rows(z)("NumeroEmpregado") Then
                    HorasRealizadas = #12:00:00 AM#
                    Continua = False
                End If
                EscalaoANTES = dataHoraEscalao
                HorasRealizadas = SomaHoras(HorasRealizadas, DtTHorasEscalao.Rows(z)("Horas"), 1)
                ' HoraLimite is the threshold the running total has to pass. It is derived from
                ' the current ceiling and the previous ceiling of the same group.
                HoraLimite = SomaHoras(EscalaoANTES, DataNormalNocturno, -1)
                EscalaoDEPOIS = SomaHoras(HorasRealizadas, HoraLimite, -1)
                ' Reads the row's group as 0 when it is null; the query already excludes null
                ' groups.
                If IsDBNull(DtTEscaloes.Rows(j)("Grupo")) Then
                    GrupoContador = 0
                Else
                    GrupoContador = DtTEscaloes.Rows(j)("Grupo")
                End If
                'Se é o mesmo grupo e ainda não excedeu o número de horasnormais e já excedeu o escalão ano, escreve na tabela de horas suplementares
                If Not Continua And EscalaoANTES > DataNormalNocturno And HorasRealizadas > HoraLimite And GrupoContador = GrupoFixo And EscalaoINT > 0 And EscalaoDEPOIS > #12:00:00 AM# Then
                    Continua = True
                    ' The split point is found by stepping back EscalaoDEPOIS from the record's
                    ' end with SomaHoras.
                    DataInicio = SomaHoras(DtTHorasEscalao.Rows(z)("DataFim"), EscalaoDEPOIS, -1)
                    DataFim = DtTHorasEscalao.Rows(z)("DataFim")
                    'actualiza o final da primeira parcela de horas suplementares com o sobrante
                    cmdString = "Update HorasEmpregado Set DataFim=" & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql & ", Horas=" & SeparadorFieldSql & "1899-12-30 " & Format(DateTimeDif(EscalaoDEPOIS, DtTHorasEscalao.Rows(z)("Horas")), "HH:mm") & SeparadorFieldSql _
                              & " Where HorasEmpregado.TipoHora=" & DtTHorasEscalao.Rows(z)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & DtTHorasEscalao.Rows(z)("NumeroEmpregado") _
                              & " AND HorasEmpregado.DataInicio = " & SeparadorFieldSql & Format(DtTHorasEscalao.Rows(z)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql
                    ' Shortens the original row. The match on DataInicio is to the second, and DtS
                    ' receives the result of FastExecNonQuery.
                    DtS = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(cmdString)
                    If DataInicio > DataFim Then
                        dtDataFim = SomaHoras(DataInicio, EscalaoDEPOIS, 1)
                    End If
                    'insere uma nova parcela de horas suplementares
                    cmdString = "Insert Into HorasEmpregado(TipoHora, NumeroEmpregado, Data, DataInicio, DataFim, Horas, CodigoExtra) Values(2, " & DtTHorasEscalao.Rows(z)("NumeroEmpregado") & ", " & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd") & SeparadorFieldSql & ", " & SeparadorFieldSql & Format(DataInicio, "yyyy-MM-dd HH:mm") & SeparadorFieldSql & "," & SeparadorFieldSql & Format(DataFim, "yyyy-MM-dd HH:mm") & SeparadorFieldSql & ", " & SeparadorFieldSql & Format(EscalaoDEPOIS, "HH:mm") & SeparadorFieldSql & ", " & EscalaoINT & ")"
                    ' Inserts the remainder as a TipoHora 2 row coded with EscalaoINT.
                    DtS = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(cmdString)
                ElseIf Continua And DtTHorasEscalao.Rows(z)("CodigoExtra") <> EscalaoINT And EscalaoDEPOIS > #12:00:00 AM# Then
                    'se já excedeu o maximo vai alterar 
                    cmdString = "Update HorasEmpregado Set CodigoExtra=" & EscalaoINT _
                        & " Where HorasEmpregado.TipoHora=" & DtTHorasEscalao.Rows(z)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & DtTHorasEscalao.Rows(z)("NumeroEmpregado") _
                        & " AND HorasEmpregado.DataInicio = " & SeparadorFieldSql & Format(DtTHorasEscalao.Rows(z)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & SeparadorFieldSql
                    ' After the split, the employee's later records in this escalão are recoded to
                    ' EscalaoINT, provided EscalaoDEPOIS is still above #12:00:00 AM#.
                    DtS = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(cmdString)
                End If
                ' Stored after processing, so the next record can be compared with this employee.
                NumeroEmpregado = DtTHorasEscalao.Rows(z)("NumeroEmpregado")
                i += 1
                z += 1
            Loop
            DtTHorasEscalao.Clear()
            If j <= DtTEscaloes.Rows.Count - 1 Then
                ' Carries the ceiling over as the next row's lower bound, and resets it when the
                ' group changes.
                DataNormalNocturno = dataHoraEscalao
                j += 1
                If j <= DtTEscaloes.Rows.Count - 1 Then
                    If Grupo <> DtTEscaloes.Rows(j)("Grupo") Then
                        DataNormalNocturno = #12:00:00 AM#
                    End If
                End If
            End If
        Loop
        DtTEscaloes.Clear()
' Shared exit: normal completion falls through here, and the error handler resumes here after
' reporting.
escaloesMaximoAno_Exit:
        Exit Sub

escaloesMaximoAno_Error:
        ' Errors 3022 and 3146 resume at the next statement. Any other error is reported below and
        ' then ends the routine through escaloesMaximoAno_Exit.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesMaximoAno() Erro: " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume escaloesMaximoAno_Exit
    End Sub


End Module
