' Splits employees' unjustified extra-hour records (TipoHora 2 or 3) between escalão tiers once a
' running total of hours passes a tier's monthly or yearly limit. Each procedure reads the tier
' rows from EspecialidadesEscaloes, sorted by group and then limit. For each tier it loads that
' tier's hour records, sorted by employee and start time, and adds them up per employee with
' SomaHoras. At the first record where the total passes the limit, that record is shortened and
' the rest is inserted as a new record. Later records of the same employee are then recoded.
' Inside one group, each tier's limit becomes the baseline for the next tier, and the baseline
' resets when the group changes.
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento

    ''' <summary>
    ''' Monthly variant: only records whose Data lies from dtDataIni to dtDataFim and whose employee
    ''' number lies from EmpregadoIni to EmpregadoFim, both ends included. Each update and insert is
    ''' written as soon as it happens, so an error part-way leaves the earlier tiers already
    ''' changed.
    ''' </summary>
    Public Sub escaloesMaximoMes(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        Dim sSql As String, TabHoras As New DataTable, CodTipoDia As Integer, NumEmp As Long, Escalao As Integer
        Dim DI As Date, DF As Date, Data As Date, TabEsc As New DataTable, NovaDIni As DateTime
        Dim i As Integer, iEsc As Integer, NumReg As Integer, Comp As Boolean, MaxHoras As DateTime, Horas As DateTime, punhou As Boolean, SDatai As Date, sdataf As Date, TabOk As New DataTable
        Dim Passou As Boolean, Grupo As Integer, GrupoAux As Integer, NHNOrmais As DateTime
        Dim Data1 As Date, TipoHoraAux As Integer


        Dim sqlDelim As String

        On Error GoTo Erro

        ' When BaseSqlCronos is set, date literals are wrapped in apostrophes; otherwise they use
        ' the # delimiter of Access/Jet SQL.
        If BaseSqlCronos <> "" Then
            sqlDelim = "'"
        Else
            sqlDelim = "#"
        End If
        ' With CodNormalNoturno, tiers that have NumeroHorasNormais but no monthly maximum are
        ' read too; otherwise that column is fixed at 0. Sorting by Grupo and then limit puts a
        ' group's tiers in ascending order, which the baseline chaining at the end of the outer
        ' loop depends on.
        If CodNormalNoturno Then
            sSql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasNormais FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.MaximoEscalaoMes Is Null  OR Not EspecialidadesEscaloes.NumeroHorasNormais Is Null  ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Escalao"
        Else
            sSql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Grupo, 0 As NumeroHorasNormais FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.MaximoEscalaoMes Is Null  ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoMes, EspecialidadesEscaloes.Escalao"
        End If

        TabEsc = FastExecReader(sSql)

        iEsc = 0
        While iEsc < TabEsc.Rows.Count

            If Not IsDBNull(TabEsc.Rows(iEsc)("MaximoEscalaoMes")) Then
                ' The limit in hours becomes an offset from 1899-12-30 so it can be compared with
                ' the time-typed totals. For example, 50 gives Int(50/24)=2 days plus 50 Mod 24=2
                ' hours, which is 1900-01-01 02:00. A null limit leaves MaxHoras at the previous
                ' tier's value.
                MaxHoras = DateAdd(DateInterval.Day, Int(TabEsc.Rows(iEsc)("MaximoEscalaoMes") / 24), CDate("1899-12-30"))
                MaxHoras = DateAdd(DateInterval.Hour, (TabEsc.Rows(iEsc)("MaximoEscalaoMes") Mod 24), MaxHoras)
            End If
            ' Only records already coded with this tier's escalão are read. Sorting by employee
            ' and then DataInicio makes each running total follow time order.
            sSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni
            sSql = sSql & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim
            sSql = sSql & " AND HorasEmpregado.CodigoExtra = " & TabEsc.Rows(iEsc)("Escalao")
            sSql = sSql & " AND HorasEmpregado.Data >= " & sqlDelim & Format(dtDataIni, "yyyy-MM-dd") & sqlDelim
            sSql = sSql & " AND HorasEmpregado.Data <= " & sqlDelim & Format(dtDataFim, "yyyy-MM-dd") & sqlDelim
            sSql = sSql & " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"

            TabHoras = FastExecReader(sSql)

            ' Escalao and GrupoAux always come from the first tier row in sort order, not the
            ' current one. So splitting only happens for tiers in that first row's group, and both
            ' the inserted and the recoded records get that first row's escalão.
            If TabEsc.Rows.Count >= 1 Then
                Escalao = TabEsc.Rows(0)("Escalao")

                If Not IsDBNull(TabEsc.Rows(0)("Grupo")) Then
                    GrupoAux = TabEsc.Rows(0)("Grupo")
                End If
            Else
                GrupoAux = 0
            End If

            Passou = (MaxHoras = Date.MinValue) Or (Data = MaxHoras)


            ' A null Grupo leaves Grupo at the previous tier's value.
            If Not IsDBNull(TabEsc.Rows(iEsc)("Grupo")) Then
                Grupo = TabEsc.Rows(iEsc)("Grupo")
            End If

            NumReg = 0
            NumEmp = 0
            i = 0

            While i < TabHoras.Rows.Count


                'Leitura do registo e do utilizador
                If NumEmp <> TabHoras.Rows(i)("NumeroEmpregado") Then
                    Horas = Nothing
                    punhou = False
                End If
                Data = MaxHoras

                Horas = SomaHoras(Horas, TabHoras.Rows(i)("Horas"), 1)

                ' NovaDIni is built from the running total, the tier limit (Data) and the baseline
                ' NHNOrmais through nested SomaHoras calls with -1. It is used both to move
                ' DataFim and as the hours of the inserted record.
                NovaDIni = SomaHoras(Horas, SomaHoras(Data, NHNOrmais, -1), -1)

                ' A split needs a limit above the baseline, a total beyond the span from the
                ' baseline to the limit, the current tier in the first row's group, and a positive
                ' Escalao.
                If Not punhou And Data > NHNOrmais And Horas > DateTimeDif(NHNOrmais, Data) And Grupo = GrupoAux And Escalao > 0 Then
                    punhou = True
                    DF = DateTimeDif(NovaDIni, TabHoras.Rows(i)("DataFim"))
                    sdataf = TabHoras.Rows(i)("DataFim")

                    ' The current record is shortened in place: DataFim moves to DF and Horas is
                    ' rewritten as a time on 1899-12-30. The row is found by TipoHora, employee
                    ' and DataInicio to the minute, so these must pick out a single record.
                    TabOk = FastExecReader("Update HorasEmpregado Set DataFim=" & sqlDelim & Format(DF, "yyyy-MM-dd HH:mm") & sqlDelim & ", Horas=" & sqlDelim & "1899-12-30 " & Format(DateTimeDif(NovaDIni, TabHoras.Rows(i)("Horas")), "HH:mm") & sqlDelim & " Where HorasEmpregado.TipoHora=" & TabHoras.Rows(i)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & TabHoras.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & sqlDelim & Format(TabHoras.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & sqlDelim)

                    'Proteção datada inserção
                    If DF > sdataf Then sdataf = SomaHoras(DF, NovaDIni, 1)

                    ' The inserted part is always TipoHora 2, runs from DF to sdataf, carries
                    ' NovaDIni as its hours and is coded with Escalao. Its Data is DF's date, so a
                    ' split after midnight lands on the following day.
                    TabOk = FastExecReader("Insert Into HorasEmpregado(TipoHora, NumeroEmpregado, Data, DataInicio, DataFim, Horas, CodigoExtra) Values(" & 2 & ", " & TabHoras.Rows(i)("NumeroEmpregado") & ", " & sqlDelim & Format(DF, "yyyy-MM-dd") & sqlDelim & ", " & sqlDelim & Format(DF, "yyyy-MM-dd HH:mm:ss") & sqlDelim & "," & sqlDelim & Format(sdataf, "yyyy-MM-dd HH:mm:ss") & sqlDelim & ", " & sqlDelim & Format(NovaDIni, "HH:mm") & sqlDelim & ", " & Escalao & ")")
                ElseIf punhou And TabHoras.Rows(i)("CodigoExtra") <> Escalao Then

                    ' Once an employee has been split, each later record of theirs in this tier
                    ' takes Escalao as its code; its times and hours stay as they are.
                    TabOk = FastExecReader("Update HorasEmpregado Set CodigoExtra=" & Escalao & " Where HorasEmpregado.TipoHora=" & TabHoras.Rows(i)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado=" & TabHoras.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & sqlDelim & Format(TabHoras.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & sqlDelim)

                End If

                NumReg = NumReg + 1
                NumEmp = TabHoras.Rows(i)("NumeroEmpregado")
                i = i + 1

            End While

            TabHoras.Clear()
            If iEsc < TabEsc.Rows.Count Then
                ' The limit just used becomes the baseline of the next tier in the same group. For
                ' example, with limits of 40 h and 60 h, the second tier is measured from 40 h. A
                ' change of group resets the baseline to Nothing, which is DateTime.MinValue.
                NHNOrmais = MaxHoras
                iEsc = iEsc + 1
                If iEsc < TabEsc.Rows.Count Then
                    If Grupo <> TabEsc.Rows(iEsc)("Grupo") Then
                        NHNOrmais = Nothing
                    End If
                End If
            End If

        End While

        TabEsc.Clear()


Fim:
        Exit Sub
Erro:

        ' Error numbers 3022 and 3146 resume at the statement after the one that failed, so that
        ' single write is skipped and the loop goes on. Any other error is either logged to
        ' ErrosWS.txt or shown in a message box, and the procedure then ends.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesMaximoMes() " & Err.Description)
        Else
            MsgBox(Err.Description)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Yearly variant: the period runs from 1 January of dtDataFim's year to dtDataFim.
    ''' </summary>
    Public Sub escaloesMaximoAno(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataFim As DateTime)

        Dim sSql As String, TabHoras As New DataTable, NumEmp As Long, Escalao As Integer
        Dim DI As DateTime, DF As DateTime, Data As DateTime, TabEsc As New DataTable, NovaDIni As DateTime
        Dim i As Integer, iEsc As Integer, NumReg As Integer, Comp As Boolean, MaxHoras As DateTime, Horas As DateTime, punhou As Boolean, SDatai As Date, sdataf As Date, TabOk As New DataTable
        Dim Passou As Boolean, Grupo As Integer, GrupoAux As Integer, GrupoLinha As Integer, TipoHoraAux As Integer, NroReg As Long, dtDataIni As DateTime
        Dim NHNOrmais As DateTime

        Dim sqlDelim As String
        Dim iRetorno As Long

        On Error GoTo Erro

        If BaseSqlCronos <> "" Then
            sqlDelim = "'"
        Else
            sqlDelim = "#"
        End If

        dtDataIni = DateSerial(Year(dtDataFim), 1, 1)

        ' Only tiers with a group and a positive yearly maximum are read. NumeroHorasNormais is
        ' fixed at 0 here and is not read afterwards.
        sSql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.MaximoEscalaoAno, EspecialidadesEscaloes.Grupo, 0 As NumeroHorasNormais FROM EspecialidadesEscaloes WHERE not EspecialidadesEscaloes.Grupo Is NUll And EspecialidadesEscaloes.MaximoEscalaoAno > 0  ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.MaximoEscalaoAno, EspecialidadesEscaloes.Escalao"

        TabEsc = FastExecReader(sSql)

        iEsc = 0
        While iEsc < TabEsc.Rows.Count
            If Not IsDBNull(TabEsc.Rows(iEsc)("MaximoEscalaoAno")) Then
                MaxHoras = DateAdd(DateInterval.Day, Int(TabEsc.Rows(iEsc)("MaximoEscalaoAno") / 24), CDate("1899-12-30"))
                MaxHoras = DateAdd(DateInterval.Hour, (TabEsc.Rows(iEsc)("MaximoEscalaoAno") Mod 24), MaxHoras)
            End If
            sSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni
            sSql = sSql & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim
            sSql = sSql & " AND HorasEmpregado.CodigoExtra = " & TabEsc.Rows(iEsc)("Escalao")
            sSql = sSql & " AND HorasEmpregado.Data >= " & sqlDelim & Format(dtDataIni, "yyyy-MM-dd") & sqlDelim
            sSql = sSql & " AND HorasEmpregado.Data <= " & sqlDelim & Format(dtDataFim, "yyyy-MM-dd") & sqlDelim
            sSql = sSql & " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            TabHoras = FastExecReader(sSql)
            If TabEsc.Rows.Count >= 1 Then
                Escalao = TabEsc.Rows(0)("Escalao")
                ' No null check is needed here, because the query leaves out tiers whose Grupo is
                ' null.
                GrupoAux = TabEsc.Rows(0)("Grupo")
            Else
                GrupoAux = 0
            End If

            Passou = (MaxHoras = Date.MinValue) Or (Data = MaxHoras)
            Grupo = TabEsc.Rows(iEsc)("Grupo")

            NumReg = 0
            NumEmp = 0
            i = 0

            While i < TabHoras.Rows.Count


                'Leitura do registo e do utilizador
                If NumEmp <> TabHoras.Rows(i)("NumeroEmpregado") Then
                    Horas = Nothing
                    punhou = False
                End If
                Data = MaxHoras
                Horas = SomaHoras(Horas, TabHoras.Rows(i)("Horas"), 1)

                ' Unlike the monthly variant, this is done in two steps. NovaDIni is the limit
                ' combined with the baseline, and DI is the running total combined with NovaDIni,
                ' both through SomaHoras with -1. DI is the amount the inserted record carries.
                NovaDIni = SomaHoras(Data, NHNOrmais, -1)
                DI = SomaHoras(Horas, NovaDIni, -1)
                If IsDBNull(TabEsc.Rows(iEsc)("Grupo")) Then
                    GrupoLinha = 0
                Else
                    GrupoLinha = TabEsc.Rows(iEsc)("Grupo")
                End If

                ' The DI > Date.MinValue guard, which the ElseIf repeats, stops a split or recode
                ' when DI is not above DateTime.MinValue.
                If Not punhou And Data > NHNOrmais And Horas > NovaDIni And GrupoLinha = GrupoAux And Escalao > 0 And DI > Date.MinValue Then
                    punhou = True
                    ' DF is the original DataFim moved back by DI, so the shortened record ends at
                    ' DF and the new one runs from DF to the original end.
                    DF = SomaHoras(TabHoras.Rows(i)("DataFim"), DI, -1)
                    sdataf = TabHoras.Rows(i)("DataFim")

                    ' This variant matches DataInicio including seconds and runs each write
                    ' through FastExecNonQuery.
                    sSql = "Update HorasEmpregado Set DataFim=" & sqlDelim & Format(DF, "yyyy-MM-dd HH:mm:ss") & sqlDelim & ", Horas=" & sqlDelim & "1899-12-30 " & Format(DateTimeDif(DI, TabHoras.Rows(i)("Horas")), "HH:mm") & sqlDelim & " Where HorasEmpregado.TipoHora=" & TabHoras.Rows(i)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & TabHoras.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & sqlDelim & Format(TabHoras.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & sqlDelim
                    iRetorno = FastExecNonQuery(sSql)

                    'Proteção datada inserção
                    If DF > sdataf Then dtDataFim = SomaHoras(DF, DI, 1)


                    ' The new row has TipoHora 2, starts and is dated at DF, ends at the original
                    ' DataFim, carries DI as its hours and is coded with Escalao.
                    sSql = "Insert Into HorasEmpregado(TipoHora, NumeroEmpregado, Data, DataInicio, DataFim, Horas, CodigoExtra) Values(" & 2 & ", " & TabHoras.Rows(i)("NumeroEmpregado") & ", " & sqlDelim & Format(DF, "yyyy-MM-dd") & sqlDelim & ", " & sqlDelim & Format(DF, "yyyy-MM-dd HH:mm") & sqlDelim & "," & sqlDelim & Format(sdataf, "yyyy-MM-dd HH:mm") & sqlDelim & ", " & sqlDelim & Format(DI, "HH:mm") & sqlDelim & ", " & Escalao & ")"
                    iRetorno = FastExecNonQuery(sSql)

                ElseIf punhou And TabHoras.Rows(i)("CodigoExtra") <> Escalao And DI > Date.MinValue Then

                    ' Recoded records keep their own hours and only change code.
                    sSql = "Update HorasEmpregado Set CodigoExtra=" & Escalao & " Where HorasEmpregado.TipoHora=" & TabHoras.Rows(i)("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & TabHoras.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & sqlDelim & Format(TabHoras.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & sqlDelim
                    iRetorno = FastExecNonQuery(sSql)
                End If

                NumEmp = TabHoras.Rows(i)("NumeroEmpregado")
                NumReg = NumReg + 1

                i = i + 1

            End While

            TabHoras.Clear()

            If iEsc < TabEsc.Rows.Count Then
                NHNOrmais = MaxHoras

                iEsc = iEsc + 1
                If iEsc < TabEsc.Rows.Count Then
                    If Grupo <> TabEsc.Rows(iEsc)("Grupo") Then
                        NHNOrmais = Nothing
                    End If
                End If
            End If

        End While

        TabEsc.Clear()

Fim:
        Exit Sub
Erro:

        ' This works as in the monthly variant, except that after logging or showing the error,
        ' Resume Fim leaves through the normal exit.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesMaximoAno() Erro: " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Fim

    End Sub

End Module
