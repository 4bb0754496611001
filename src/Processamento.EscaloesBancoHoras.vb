Option Strict Off
Option Explicit On

Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    '--PREENCHER BANCO DE HORAS------'CALCULA O BANCO DE HORAS Á INTRUMENTO, A PARTIR DAS CARACTERISTICAS PREENCHIDAS NA FICHA DO EMPREGADO
    Sub escaloesBancoHoras(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        '---CASO A TABELA QUE TEM OS DADOS ESTEJA UM LOOP RECLAZIVO CONFIRMAR OS DADOS POR DEFINIÇÂO 0===========================================================================================================================================
        Dim MyTabOrigem, MyTabOrigem2, MyTabinserir, TabBancoHoras As New DataTable
        Dim dtDataAuxBanco As Date
        Dim MyIdEmp As Long
        Dim MySQL As String
        Dim MyDataAux, DataAuxFim As Date
        Dim DataAuxHoras, dtAlcapao As Date
        Dim dtSaldoAnual As Date
        Dim strEscaloes As String
        Dim intSubNocturno As Integer
        Dim DatFim As Date
        Dim HoraFim As Date
        Dim iBH As Integer
        Dim dtInicioAno As Date
        Dim arrNocturnos(5, 1) As Integer
        Dim iEscalao As Integer
        Dim aspas As String
        Dim dtHoraTrabalhada As Date
        Dim dtInicioProcessamento As Date

        On Error GoTo trataerro
        ' A non-empty BaseSqlCronos selects SQL Server date literals with quotes. Otherwise Access
        ' literals with # are used.
        If BaseSqlCronos <> "" Then
            aspas = "'"
        Else
            aspas = "#"
        End If
        ''---Trace-------------------------------
        dtInicioProcessamento = Now
        Call FuncoesWeb.RegistaAccao("WelnoLia, cálculo Banco Horas Uitlizador: (" & lngUtilizadorActual & ") Local: " & FuncoesWeb.NomeComputador & " Filtro: Emp. entre " & EmpregadoIni & " e " & EmpregadoFim & " Período entre " & dtDataIni & " e " & dtDataFim)
        ''--------------------------------------------
        ''carrega escaloes da tabela.. 
        MySQL = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.CodigoBancoHoras, EspecialidadesEscaloes.CodigoSubNocturno FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.CodigoBancoHoras > 0"
        MyTabOrigem = LigacaoFastOLEDB.FastExecReader(MySQL)
        strEscaloes = ""
        If MyTabOrigem.Rows.Count <> 0 Then
            intSubNocturno = 0
            iEscalao = 0
            ' Only the first row's CodigoBancoHoras is used as the bank code for all escalões.
            iBH = MyTabOrigem.Rows(iEscalao).Item("CodigoBancoHoras") 'Só pode existir um escalao de banco de horas
            While iEscalao < (MyTabOrigem.Rows.Count)
                ' Comma list put unquoted into the IN clause below.
                strEscaloes = strEscaloes & IIf(strEscaloes = "", "", ",") & MyTabOrigem.Rows(iEscalao).Item("Escalao")
                If Not IsDBNull(MyTabOrigem.Rows(iEscalao).Item("CodigoSubNocturno")) Then
                    ' Holds up to six escalões that have a night code, as (escalão, night code)
                    ' pairs.
                    arrNocturnos(intSubNocturno, 0) = MyTabOrigem.Rows(iEscalao).Item("Escalao")
                    arrNocturnos(intSubNocturno, 1) = MyTabOrigem.Rows(iEscalao).Item("CodigoSubNocturno")
                    intSubNocturno = intSubNocturno + 1
                End If
                iEscalao = iEscalao + 1
            End While
        End If
        MyTabOrigem.Clear()
        ' No escalão feeds the bank, so nothing is done and no end trace is written.
        If strEscaloes = "" Then Exit Sub
        ' carrega o max.anual escalao
        MySQL = "SELECT EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.MaximoEscalaoAno FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & iBH
        MyTabOrigem = LigacaoFastOLEDB.FastExecReader(MySQL)

        If MyTabOrigem.Rows.Count <> 0 Then
            ' The per-day allowance. A null value counts as nothing to bank.
            DataAuxHoras = IIf(IsDBNull(MyTabOrigem.Rows(0).Item("NumeroHorasEscalao")), System.DateTime.MinValue, MyTabOrigem.Rows(0).Item("NumeroHorasEscalao"))

            ' coloca a 0 data auxiliar para inicio (valor em que começa a contagem das horas)

            dtAlcapao = CDate("1899-12-30")

            ' The yearly maximum in hours is turned into a date past the 1899-12-30 base. For
            ' example, 150 hours gives 6 days and 6 hours, 1900-01-05 06:00.
            If Not IsDBNull(MyTabOrigem.Rows(0).Item("MaximoEscalaoAno")) Then
                ' caso exista valor para o Maximo anual do escalão
                ' entao coloca em data auxiliar para inicio (valor em que começa a contagem das horas)
                ' para a data auxliar coloca o valor para máximo anual
                dtAlcapao = DateAdd(DateInterval.Day, CDbl(Int(MyTabOrigem.Rows(0).Item("MaximoEscalaoAno") / 24)), dtAlcapao)
                dtAlcapao = DateAdd(DateInterval.Hour, CDbl(MyTabOrigem.Rows(0).Item("MaximoEscalaoAno") Mod 24), dtAlcapao)
            End If
        End If

        MyTabOrigem.Clear()

        '------------------------------------------
        ' associa dados a tabela para processar....   Trabalhador, data, datainicio, datafim, horas, codgio extra, justificacao extra, tipo hora=>1-Total Hora Cronos empregado,2=Retesourar o Extra, 3= Retesouro o incluido, Honorario?
        'Associa à tabela de Horas as agrupamentos dos Escaloes para processar

        '' PARA UTILIZAR O IN, EM SQLSERVER TEM DE SER COM STRINGS, EM ACCESS TEM DE SER SEM... --------------------------------------------------------
        MySQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " & _
                "HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora " & _
                "FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) And HorasEmpregado.CodigoExtra In(" & strEscaloes & ")" & _
                " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " AND HorasEmpregado.Data >= " & aspas & Format(dtDataIni, "yyyy-MM-dd") & aspas & _
                " AND HorasEmpregado.Data <= " & aspas & Format(dtDataFim, "yyyy-MM-dd") & aspas & _
                " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
        ' Rows come sorted by employee, then DataInicio, so each day's extras are used against the
        ' allowance in time order.
        MyTabOrigem = LigacaoFastOLEDB.FastExecReader(MySQL)
        ' para cada linha: codigogrupo codigo e preenche coluna

        MyIdEmp = 0
        ' The yearly total starts on 1 January of the year of dtDataFim, even if dtDataIni falls
        ' in an earlier year.
        dtInicioAno = DateSerial(Year(dtDataFim), 1, 1)
        iEscalao = 0
        While iEscalao < MyTabOrigem.Rows.Count
            ' The allowance and yearly total are reset only when employee or Data changes from the
            ' previous row. This relies on the ORDER BY keeping a day's rows together.
            If MyIdEmp <> MyTabOrigem.Rows(iEscalao).Item("NumeroEmpregado") Or MyDataAux <> MyTabOrigem.Rows(iEscalao).Item("Data") Then
                dtDataAuxBanco = DataAuxHoras '    'ZERA DATA AUXILIAR PARA INICIO DA CONTAGEM

                'Comparar se o empregado tem um periodo de banco de horas o máximo permitido para nao subsidiar
                If BaseSqlCronos <> "" Then
                    MySQL = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalAno FROM HorasEmpregado WHERE HorasEmpregado.CodigoExtra = " & iBH &
                   " AND HorasEmpregado.NumeroEmpregado = " & MyTabOrigem.Rows(iEscalao).Item("NumeroEmpregado") &
                   " AND HorasEmpregado.Data >= " & aspas & Format(dtInicioAno, "yyyy-MM-dd") & aspas &
                   " AND HorasEmpregado.Data <= " & aspas & Format(dtDataFim, "yyyy-MM-dd") & aspas
                Else
                    MySQL = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) As TotalAno FROM HorasEmpregado WHERE HorasEmpregado.CodigoExtra = " & iBH &
                    " AND HorasEmpregado.NumeroEmpregado = " & MyTabOrigem.Rows(iEscalao).Item("NumeroEmpregado") &
                    " AND HorasEmpregado.Data >= " & aspas & Format(dtInicioAno, "yyyy-MM-dd") & aspas &
                    " AND HorasEmpregado.Data <= " & aspas & Format(dtDataFim, "yyyy-MM-dd") & aspas
                End If
                ' RECUPERA TOTAL HORAS BANCO O EMPREGADO

                MyTabOrigem2 = LigacaoFastOLEDB.FastExecReader(MySQL)
                ' MinValue stands for no hours banked this year yet.
                dtHoraTrabalhada = System.DateTime.MinValue
                If MyTabOrigem2.Rows.Count <> 0 Then
                    If Not IsDBNull(MyTabOrigem2.Rows(0).Item("TotalAno")) Then
                        dtHoraTrabalhada = IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, CDbl(MyTabOrigem2.Rows(0).Item("TotalAno")), CDate("1899-12-30")), MyTabOrigem2.Rows(0).Item("TotalAno"))
                    End If
                End If
                MyTabOrigem2.Clear()
            End If
            MyIdEmp = MyTabOrigem.Rows(iEscalao).Item("NumeroEmpregado")
            MyDataAux = MyTabOrigem.Rows(iEscalao).Item("Data")

            ' Verifica máximo anual do escalão
            ' calcula o saldo que ainda resta até ao máximo anual do escalão
            ' se data auxliar que guarda as horas é maior que esse saldo
            ' entao coloca o saldo em data auxliar de horas
            ' porque nao pode ultrapassar o maximo anual
            dtSaldoAnual = FuncoesWeb.DateTimeDif(dtHoraTrabalhada, dtAlcapao)
            ' Today's allowance may not exceed what remains of the yearly maximum.
            If dtDataAuxBanco > dtSaldoAnual Then
                dtDataAuxBanco = dtSaldoAnual
            End If

            ' verifica se a data auxiliar que guarda as horas é maior que a data inicial que ainda saldo
            ' neste caso a data inicial que ainda tem saldo é 0
            ' isto porque ainda nao pode e nao deve utilizar banco de horas
            If dtDataAuxBanco > System.DateTime.MinValue Then

                ' ''''''''testa se um dos escaloes é nocturno ''''''''''''''
                intSubNocturno = 0
                ' Finds the escalão's entry among the night pairs. The checks at 168 and 181
                ' decide whether a night row is written.
                While intSubNocturno <= 4 And arrNocturnos(intSubNocturno, 0) <> MyTabOrigem.Rows(iEscalao).Item("CodigoExtra")
                    intSubNocturno = intSubNocturno + 1
                End While
                ' Split case when the extra is longer than what can still be banked. For example,
                ' Horas 03:00 with 01:00 left: the row is cut to 02:00 and its DataFim moved one
                ' hour earlier, and a new bank row covers the last hour up to the old DataFim.
                If MyTabOrigem.Rows(iEscalao).Item("Horas") > dtDataAuxBanco Then 'Total Horas do extra é Maior que saldo do Banco Horas?
                    ' calcula  total horas do periodo para cativar
                    HoraFim = FuncoesWeb.SomaHoras(MyTabOrigem.Rows(iEscalao).Item("Horas"), dtDataAuxBanco, -1)
                    MyDataAux = MyTabOrigem.Rows(iEscalao).Item("Data")
                    DatFim = FuncoesWeb.SomaHoras(MyTabOrigem.Rows(iEscalao).Item("DataFim"), dtDataAuxBanco, -1)
                    DataAuxFim = MyTabOrigem.Rows(iEscalao).Item("DataFim")
                    ' The row is found by employee, TipoHora and DataInicio to the minute, so
                    ' these must pick out one row or every match is changed.
                    TabBancoHoras = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim=" & aspas & Format(DatFim, "yyyy-MM-dd HH:mm") & aspas & "," & _
                                                                    " Horas=" & aspas & "1899-12-30 " & Format(HoraFim, "HH:mm") & aspas & _
                                                                    " WHERE HorasEmpregado.NumeroEmpregado = " & MyIdEmp & " And HorasEmpregado.TipoHora = " & MyTabOrigem.Rows(iEscalao).Item("TipoHora") & _
                                                                     " And HorasEmpregado.DataInicio = " & aspas & Format(MyTabOrigem.Rows(iEscalao).Item("DataInicio"), "yyyy-MM-dd HH:mm") & aspas)

                    ' Banked part goes in as TipoHora 2 under the bank code.
                    InserirHorasEmpregado(MyIdEmp, MyDataAux, DatFim, DataAuxFim, dtDataAuxBanco, 2, iBH, 0, -1, System.DateTime.MinValue, System.DateTime.MinValue, System.DateTime.MinValue, False, 0, "", False, False, System.DateTime.MinValue, 0, False, "0", 0, 0L)
                    If arrNocturnos(intSubNocturno, 0) = MyTabOrigem.Rows(iEscalao).Item("CodigoExtra") And arrNocturnos(intSubNocturno, 1) > 0 And dtDataAuxBanco >= System.DateTime.MinValue Then
                        ' The same banked span is also recorded as TipoHora 3 under the night
                        ' code.
                        InserirHorasEmpregado(MyIdEmp, MyDataAux, DatFim, DataAuxFim, dtDataAuxBanco, 3, arrNocturnos(intSubNocturno, 1), 0, -1, System.DateTime.MinValue, System.DateTime.MinValue, System.DateTime.MinValue, False, 0, "", False, False, System.DateTime.MinValue, 0, False, "0", 0, 0L)
                    Else

                    End If
                    ' Same-day rows after this one see the added hours. The allowance is then set
                    ' to zero, so they bank nothing more.
                    dtHoraTrabalhada = FuncoesWeb.SomaHoras(dtHoraTrabalhada, dtDataAuxBanco, 1)
                    ' sai do ciclo do empregado
                    ' se esgotar o saldo existe, se a tabela nao estiver organizada pela tabela de empregado e seguidamente por data
                    dtDataAuxBanco = System.DateTime.MinValue
                Else
                    ' The whole extra fits, so it is taken from the allowance and the row is
                    ' recoded to the bank code.
                    dtDataAuxBanco = FuncoesWeb.SomaHoras(dtDataAuxBanco, MyTabOrigem.Rows(iEscalao).Item("Horas"), -1)


                    If arrNocturnos(intSubNocturno, 0) = MyTabOrigem.Rows(iEscalao).Item("CodigoExtra") And arrNocturnos(intSubNocturno, 1) > 0 And dtDataAuxBanco >= System.DateTime.MinValue Then
                        InserirHorasEmpregado(MyIdEmp, MyDataAux, MyTabOrigem.Rows(iEscalao).Item("DataInicio"), MyTabOrigem.Rows(iEscalao).Item("DataFim"), MyTabOrigem.Rows(iEscalao).Item("Horas"), 3, arrNocturnos(intSubNocturno, 1), 0, -1, System.DateTime.MinValue, System.DateTime.MinValue, System.DateTime.MinValue, False, 0, "", False, False, System.DateTime.MinValue, 0, False, "0", 0, 0L)

                    Else

                    End If

                    ' altera tipo Hora to empregado e actualiza codigo=0
                    TabBancoHoras = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoExtra=" & iBH &
                                                                    " WHERE HorasEmpregado.NumeroEmpregado = " & MyIdEmp & " And HorasEmpregado.TipoHora = " & MyTabOrigem.Rows(iEscalao).Item("TipoHora") &
                                                                     " And HorasEmpregado.DataInicio = " & aspas & Format(MyTabOrigem.Rows(iEscalao).Item("DataInicio"), "yyyy-MM-dd HH:mm") & aspas)

                    ' Counted into the yearly total so the next row of the same day is checked
                    ' against the smaller remainder.
                    dtHoraTrabalhada = FuncoesWeb.SomaHoras(dtHoraTrabalhada, MyTabOrigem.Rows(iEscalao).Item("Horas"), 1)

                End If

            End If

            'Linha seguinte para continuar a verificaçao
            iEscalao = iEscalao + 1
        End While

        ''---Trace------------------------------------------------------
        Call FuncoesWeb.RegistaAccao("WelnoLia, fim cálculo Banco Horas,  duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtInicioProcessamento, Now)))

        ''--------------------------------------------------------------
        Exit Sub

trataerro:
        ' Errors 3022 and 3146 continue at the next statement. Any other error is reported and
        ' ends the run.
        If Err.Number() = 3022 Or Err.Number() = 3146 Then Resume Next
        ' MsgOk 0 writes errors to ErrosWS.txt. Otherwise a message box is shown.
        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesBancoHoras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' The ArrExtras2 parameter hides the module field of the same name.
    ''' </summary>
    Public Function LimiteInferiorTempoExtra_Codigo(ByVal intCodigoExtra As Integer, ByVal dtLimiteInferiorTempoExtra As Date, ByVal ArrExtras2 As Object) As Date
        Dim intCicloExtra As Integer
        On Error GoTo trataerro

        ' Set first, so the given default is returned when nothing matches or the array raises an
        ' error.
        LimiteInferiorTempoExtra_Codigo = dtLimiteInferiorTempoExtra 'Para retornar este parametro
        '----------->BAMOS LÁ CALCULAR UM LIMITE PARA TEMPO EXTRA
        'Anteriormente deviamos caçar o que nos interessa
        For intCicloExtra = 0 To UBound(ArrExtras2) Step 1
            ' The first entry for the code wins. Entries whose limit equals #12:00:00 AM# are
            ' skipped. The result keeps only hours and minutes.
            If ArrExtras2(intCicloExtra).CodigoExtra = intCodigoExtra And ArrExtras2(intCicloExtra).dtLimiteInferiorTempoExtra > #12:00:00 AM# Then
                LimiteInferiorTempoExtra_Codigo = CDate(Format(ArrExtras2(intCicloExtra).dtLimiteInferiorTempoExtra, "HH:mm"))
                Exit For
            End If
        Next intCicloExtra

        Exit Function

trataerro:
        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " LimiteInferiorTempoExtra_Codigo() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' True when a punch that is not cancelled exists on the day before DataHoraIni at or after
    ''' DataHoraFim.
    ''' </summary>
    Public Function TrabalhouEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date) As Boolean
        Dim TabPonto As New DataTable
        Dim MySQL, aspas As String
        Dim DataAnterior As Date
        Dim TabAux As New DataTable

        On Error GoTo trataerro
        TrabalhouEntre = False
        If BaseSqlCronos <> "" Then
            aspas = "'"
        Else
            aspas = "#"
        End If

        ' If DataHoraIni or DataHoraFim equals #12:00:00 AM#, no query is made and False is
        ' returned.
        If DataHoraIni <> #12:00:00 AM# And DataHoraFim <> #12:00:00 AM# Then
            ' Only the date part of this value goes into the query.
            DataAnterior = DateAdd(DateInterval.Day, -1.0#, DataHoraIni)
            MySQL = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE Ponto.Anulado <> -1 and Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = " & aspas & Format(DataAnterior, "yyyy-MM-dd") & aspas & " And Ponto.DataHoraHorario >= " & aspas & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & aspas
            TabPonto = LigacaoFastOLEDB.FastExecReader(MySQL)
            If TabPonto.Rows.Count <> 0 Then
                TrabalhouEntre = True
            End If
            TabPonto.Clear()
        End If

        Exit Function

trataerro:
        ' Error 3167 is passed over silently and False is returned.
        If Err.Number = 3167 Then ' record is deleted

        Else ' outro erro
            If MsgOk = 0 Then
                Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TrabalhouEntre() " & Err.Description)
            Else
                MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
            End If
        End If
        Exit Function
    End Function

End Module
