' These functions read time-clock punches from the Ponto table and job work records in the
' PontoObras table, and they write to PontoObras. Each query covers one employee on one date,
' skips punches with Anulado set, and sorts by time. A punch's position in that list decides its
' role: odd positions are entries and even positions are exits. A job record can be closed with
' the earlier of the next record's start and the next exit punch (ProxSaidaPonto). A Date of
' "00:00" converts to the default Date value, and the code uses it to mean "no time". On error,
' each function writes to ErrosWS.txt when MsgOk is False and shows a message box otherwise.
Partial Module ProcessamentoObras

    ''' <summary>
    ''' Returns True when dtNovaData is the next working day after dtData. That is either the
    ''' following calendar day, or the first later day that is not a Saturday, Sunday or a day
    ''' Funcoes.DiaFeriado reports. Both dates are compared whole, so their times of day must match.
    ''' Example: Friday 00:00 and Monday 00:00 give Saturday, then skip Saturday and Sunday to reach
    ''' Monday, which returns True.
    ''' </summary>
    Public Function DataConsecutiva(dtData As Date, dtNovaData As Date) As Boolean
        On Error GoTo TrataErro

        Dim dtSeguinte As Date
        Dim Configuracoes As String = "*"

        dtSeguinte = DateAdd(DateInterval.Day, 1, dtData)
        If dtSeguinte = dtNovaData Then
            Return True
        End If

        ' Only reached when the plain next day did not match, so a gap is accepted only if every
        ' day skipped here is a weekend day or a holiday.
        Do While Weekday(dtSeguinte) = vbSaturday Or Weekday(dtSeguinte) = vbSunday Or Funcoes.DiaFeriado(dtSeguinte, Configuracoes)
            dtSeguinte = DateAdd(DateInterval.Day, 1, dtSeguinte)
        Loop

        If dtSeguinte = dtNovaData Then
            Return True
        End If

        ' Returning here keeps the normal path out of the error handler below.
        Return False
TrataErro:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DataConsecutiva() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        DataConsecutiva = False
    End Function

    ''' <summary>
    ''' Builds the column list and the value list side by side, so each optional column is added
    ''' together with its value. It inserts one PontoObras row and returns True only when the insert
    ''' reports at least one affected row.
    ''' </summary>
    Public Function InserirNovoRegistoObra(intEmissor As Integer, lngOrdemTrabalho As Long, strOficina As String, intFase As Integer, _
    lngNumeroEmpregado As Long, dtDataProcessamento As Date, dtDataHoraInicio As Date, dtDataHoraFim As Date, intCodigoExtra As Integer, lngLigacao As Long, _
    dtDataHoraIniOriginal As Date, dtDataHoraFimOriginal As Date) As Boolean

        On Error GoTo TrataErro

        InserirNovoRegistoObra = False

        Dim rsDuração As Date
        Dim strCampos As String
        Dim strParametros As String
        Dim strSession As String
        Dim dtDuracao As DateTime
        Dim tmpRegistos As Long

        ' A zero-length interval is not stored, and the function returns False.
        If dtDataHoraInicio = dtDataHoraFim Then Exit Function

        strCampos = "Emissor, OrdemTrabalho"
        strParametros = intEmissor & ", " & lngOrdemTrabalho
        If strOficina <> "" Then
            strCampos = strCampos & ", Oficina"
            ' Single quotes are doubled so the workshop text stays inside its SQL literal.
            strParametros = strParametros & ", '" & strOficina.Replace("'", "''") & "'"
        End If
        strCampos = strCampos & ", Fase, NumeroEmpregado, Data, DataHoraInicio"
        strParametros = strParametros & ", " & intFase & ", " & lngNumeroEmpregado & ", '" & Format(dtDataProcessamento, "yyyy-MM-dd") & "', '" & Format(dtDataHoraInicio, "yyyy-MM-dd HH:mm") & "'"
        ' A Date compared with "00:00:00" is true only when a real time was given, so the original
        ' start column is written only when the caller passed one.
        If dtDataHoraIniOriginal > "00:00:00" Then
            strCampos = strCampos & ", DataHoraIniOriginal"
            strParametros = strParametros & ", '" & Format(dtDataHoraIniOriginal, "yyyy-MM-dd HH:mm") & "'"
        End If

        ' When no end time was given, the record is inserted open: DataHoraFim, the hour columns
        ' and the original end are all left out.
        If dtDataHoraFim > "00:00:00" Then

            ' DateDiff by day counts midnight crossings, not elapsed hours. A shift from 22:00 to
            ' 01:00 the next day (3 hours) gives 1 and is rejected, logged through RegistaErro,
            ' and returns False without inserting.
            If DateDiff(DateInterval.Day, dtDataHoraInicio, dtDataHoraFim) >= 1 Then

                Dim tmpLigacao As Long = 0
                Call RegistaErro(tmpLigacao, "Núm. horas mais tempo Refeição não pode ser superior a 23:59.", "Empregado: " & lngNumeroEmpregado & _
                                 "  Obra: " & intEmissor & "-" & lngOrdemTrabalho & "-" & strOficina & "  " & intFase & "  " & dtDataHoraInicio & "  " & dtDataHoraFim & "  " & intCodigoExtra)
                Return (False)

            Else
                ' CalcHorasObras applies the module-level rounding settings and the original
                ' times. Only the time of day of its result is used below, as the worked duration.
                rsDuração = CalcHorasObras(lngNumeroEmpregado, dtDataHoraInicio, dtDataHoraFim, intCodigoExtra, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, dtDataHoraIniOriginal, dtDataHoraFimOriginal, dtDuracao, blnArredondarEntradaSaidaDia)
            End If

            If dtDataHoraFimOriginal > "00:00:00" Then
                strCampos = strCampos & ", DataHoraFimOriginal"
                strParametros = strParametros & ", '" & Format(dtDataHoraFimOriginal, "yyyy-MM-dd HH:mm") & "'"
            End If

            strCampos = strCampos & ", DataHoraFim, NumeroHoras, NumHoras"
            ' The duration is stored as a time on 1899-12-30, the OLE Automation zero date, so 7 h
            ' 30 becomes '1899-12-30 07:30'. Only hours and minutes are kept.
            Dim Minutos = "1899-12-30 " & Format(rsDuração, "HH:mm")
            strParametros = strParametros & ", '" & Format(dtDataHoraFim, "yyyy-MM-dd HH:mm") & "', '" & Minutos & "', '" & Minutos & "'"

        End If

        strCampos = strCampos & ", CodigoExtra"
        strParametros = strParametros & ", " & intCodigoExtra

        strCampos = strCampos & ", LigacaoFase"
        strParametros = strParametros & ", " & lngLigacao

        ' The statement is built here but runs only if the duplicate check below finds nothing.
        strSession = "Insert Into PontoObras(" & strCampos & ") Values(" & strParametros & ")"

        'ver se já existe a linha a inserir

        Dim rsJaExiste As Object = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(("Select PontoObras.NumeroEmpregado From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObras.DataHoraInicio='" & Format(dtDataHoraInicio, "yyyy-MM-dd HH:mm") & "'"))
        ' A row already exists for this employee when one starts at the same minute. Appending ""
        ' turns Nothing or DBNull into an empty string, so only a missing row leads to the insert.
        ' Otherwise tmpRegistos stays 0 and the result is False.
        If rsJaExiste & "" = "" Then tmpRegistos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSession)
        Return tmpRegistos >= 1

TrataErro:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirNovoRegistoObra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        InserirNovoRegistoObra = False
    End Function

    ''' <summary>
    ''' Closes the job record in row i of dt by giving it an end time. Only row i + 1 is checked, so
    ''' the rows of one employee and day must sit next to each other in start order. Returns False
    ''' only when row i was deleted as a duplicate, and True in every other case, errors included.
    ''' </summary>
    Public Function Encerrar(ByVal dt As DataTable, ByVal i As Integer, lngNumeroEmpregado As Long, dtDataHoraInicio As Date) As Boolean

        On Error GoTo TrataErro

        Dim dtDataHoraNova As Date

        'verificar se há nova data
        If i + 1 < dt.Rows.Count Then
            ' The next row only counts when it belongs to the same employee on the same calendar
            ' day. Otherwise dtDataHoraNova keeps its default value.
            If dt.Rows(i + 1).Item("NumeroEmpregado") = lngNumeroEmpregado And Format(dt.Rows(i + 1).Item("DataHoraInicio"), "yyyy-MM-dd") = Format(dtDataHoraInicio, "yyyy-MM-dd") Then
                If dt.Rows(i + 1).Item("DataHoraInicio") = dtDataHoraInicio Then

                    ' A following row with the same employee and start makes row i a duplicate. It
                    ' is deleted, and False tells the caller the row is gone. Row i is matched on its
                    ' job, phase and extra code too, so the following row stays unless it is the same
                    ' in all of them.
                    LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From PontoObras Where PontoObras.NumeroEmpregado=" & dt.Rows(i).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(dt.Rows(i).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'" & _
                        " And PontoObras.Emissor=" & dt.Rows(i).Item("Emissor") & " And PontoObras.OrdemTrabalho=" & dt.Rows(i).Item("OrdemTrabalho") & " And PontoObras.Oficina" & IIf(IsDBNull(dt.Rows(i).Item("Oficina")), " Is Null", "='" & Replace(dt.Rows(i).Item("Oficina") & "", "'", "''") & "'") & _
                        " And PontoObras.Fase" & IIf(IsDBNull(dt.Rows(i).Item("Fase")), " Is Null", "=" & dt.Rows(i).Item("Fase")) & " And PontoObras.CodigoExtra=" & dt.Rows(i).Item("CodigoExtra"))
                    Encerrar = False

                    Exit Function
                Else
                    ' The next record's start becomes a candidate end time for row i.
                    dtDataHoraNova = dt.Rows(i + 1).Item("DataHoraInicio")
                End If
            End If
        End If

        ' The start date picks the day's punches, and the start time finds the first exit punch at
        ' or after it.
        Dim dtSaida As Date = ProxSaidaPonto(lngNumeroEmpregado, dtDataHoraInicio, dtDataHoraInicio)
        Dim dtNovaData As Date
        ' Uses the earlier of the next record's start and the next exit, or the next start alone
        ' when no exit was found. Example: next start 14:00 and exit 17:00 give 14:00, while next
        ' start 18:00 and exit 17:00 give 17:00.
        If (dtDataHoraNova > "00:00" And dtDataHoraNova < dtSaida) Or dtSaida = "00:00" Then
            dtNovaData = dtDataHoraNova
        Else
            dtNovaData = dtSaida
        End If
        ' When neither an exit nor a later record exists, the record is left open.
        If dtNovaData > "00:00" Then
            Call alteraRegistoObra(dt, i, "00:00", dtNovaData, 0, False)
        End If

        Encerrar = True
    
        Exit Function
TrataErro:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Encerrar() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Errors also return True, so the caller does not treat row i as deleted.
        Encerrar = True
    End Function

    ''' <summary>
    ''' Returns True when the employee has at least one punch on that date that is not cancelled.
    ''' The grouped minimum is never read, only whether a row came back.
    ''' </summary>
    Public Function PrimeiraHoraPonto(lngNumeroEmpregado As Long, Data As Date) As Boolean
        Dim rsPonto As New DataTable
        Dim Configuracoes As String

        On Error GoTo Erro_PrimeiraHoraPonto

        PrimeiraHoraPonto = False

        Configuracoes = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Min([DataHoraHorario]) AS Hora FROM Ponto " & _
                        "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(Data, "yyyy-MM-dd") & "' GROUP BY Ponto.NumeroEmpregado, Ponto.Data"

        ' The query groups by employee and date, so it returns at most one row.
        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Configuracoes)
        If rsPonto.Rows.Count <> 0 Then
            PrimeiraHoraPonto = True
        End If

        rsPonto.Clear()
        Exit Function

Erro_PrimeiraHoraPonto:

        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " PrimeiraHoraPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Returns the latest punch time on the date that is not cancelled, or "00:00" (the default
    ''' Date) when there is none or on error.
    ''' </summary>
    Public Function UltimaHoraPonto(lngNumeroEmpregado As Long, Data As Date) As Date

        On Error GoTo Erro_UltimaHoraPonto

        UltimaHoraPonto = "00:00"
        Dim rsPonto As New DataTable

        Dim Configuracoes As String = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Max([DataHoraHorario]) AS DataHora FROM Ponto " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(Data, "yyyy-MM-dd") & "' GROUP BY Ponto.NumeroEmpregado, Ponto.Data"

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Configuracoes)
        If rsPonto.Rows.Count <> 0 Then
            UltimaHoraPonto = rsPonto.Rows(0).Item("DataHora")
        End If

        rsPonto.Clear()
        Exit Function

Erro_UltimaHoraPonto:

        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " UltimaHoraPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Returns True when DataHora exactly matches an entry, meaning a punch at an odd position
    ''' among that day's punches up to DataHora. Example: with punches 08:00, 12:00 and 13:00, the
    ''' time 13:00 is third and returns True, while 12:00 is second and returns False.
    ''' </summary>
    Public Function PontoEntrada(lngNumeroEmpregado As Long, DataHora As Date) As Boolean
        Dim rsPonto As New DataTable
        Dim i As Integer
        Dim j As Integer
        Dim strSession As String

        On Error GoTo Erro_PontoEntrada

        PontoEntrada = False

        strSession = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario FROM Ponto " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.DataHoraHorario <= '" & Format(DataHora, "yyyy-MM-dd HH:mm") & "' " & _
            "ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSession)

        j = 1
        For i = 0 To rsPonto.Rows.Count - 1
            ' j starts at 1, so it follows the 1-based position of each punch and is odd for
            ' entries.
            If j Mod 2 <> 0 And DataHora = rsPonto.Rows(i).Item("DataHoraHorario") Then
                PontoEntrada = True
                rsPonto.Clear()
                Exit Function
            End If
            j = j + 1
        Next i

        rsPonto.Clear()
        Exit Function

Erro_PontoEntrada:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " PontoEntrada() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Returns the first entry punch strictly after DataHora on DataHora's date, or "00:00" when
    ''' there is none. Example: with punches 08:00, 12:00, 13:00 and 17:00 and a time of 10:00, the
    ''' result is 13:00, because 08:00 is not later and 12:00 is an exit.
    ''' </summary>
    Public Function ProxEntradaPonto(lngNumeroEmpregado As Long, DataHora As Date) As Date
        Dim rsPonto As New DataTable
        Dim i As Integer
        Dim j As Integer
        Dim strSession As String

        On Error GoTo Erro_ProxEntradaPonto

        ProxEntradaPonto = "00:00"

        strSession = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario FROM Ponto " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' " & _
            "ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario"

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSession)

        j = 1
        For i = 0 To rsPonto.Rows.Count - 1
            If j Mod 2 = 1 And rsPonto.Rows(i).Item("DataHoraHorario") > DataHora Then
                ProxEntradaPonto = rsPonto.Rows(i).Item("DataHoraHorario")
                rsPonto.Clear()
                Exit Function
            End If
            j = j + 1
        Next i

        rsPonto.Clear()
        Exit Function

Erro_ProxEntradaPonto:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProxEntradaPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Data chooses the day and DataHora is the lower bound. Returns the first exit punch (even
    ''' position) at or after DataHora, or "00:00". Example: with punches 08:00, 12:00, 13:00 and
    ''' 17:00 and a time of 12:30, the result is 17:00, while a time of exactly 12:00 gives 12:00.
    ''' </summary>
    Public Function ProxSaidaPonto(lngNumeroEmpregado As Long, Data As Date, DataHora As Date) As Date
        Dim rsPonto As New DataTable
        Dim i As Integer
        Dim j As Integer
        Dim strSession As String

        On Error GoTo Erro_ProxSaidaPonto

        ProxSaidaPonto = "00:00"

        strSession = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario FROM Ponto " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(Data, "yyyy-MM-dd") & "' " & _
            "ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario"

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSession)

        j = 1
        For i = 0 To rsPonto.Rows.Count - 1
            If j Mod 2 = 0 And DataHora <= rsPonto.Rows(i).Item("DataHoraHorario") Then
                ProxSaidaPonto = rsPonto.Rows(i).Item("DataHoraHorario")
                rsPonto.Clear()
                Exit Function
            End If
            j = j + 1
        Next i

        rsPonto.Clear()
        Exit Function

Erro_ProxSaidaPonto:
        If MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProxSaidaPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Reads the day's punches for the job period DataInicio–DataFim and fills the ByRef dtInicio
    ''' and dtFim with punch times inside that period. It calls DescontaAlmocoMinimo when
    ''' blnDescontarAlmocoMinimoObras is set or blnArredondamentoParcialObras is off. The return
    ''' value reports an interrupted period or a lunch deduction made.
    ''' </summary>
    Public Function PeriodoInterrompido_Old(ByVal lngNumeroEmpregado As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByRef dtInicio As Date, ByRef dtFim As Date) As Boolean

        Dim rsPonto As New DataTable
        Dim Configuracoes As String = ""
        Dim n As Integer
        Dim i As Integer
        Dim Entrada As Boolean
        Dim PrimeiraPonto As Date
        Dim UltimaPonto As Date

        On Error GoTo Erro_PeriodoInterrompido

        PeriodoInterrompido_Old = False
        Configuracoes = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario FROM Ponto " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.Data = '" & Format(DataInicio, "yyyy-MM-dd") & "' ORDER BY Ponto.NumeroEmpregado, Ponto.DataHoraHorario"

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Configuracoes)
        ' n counts punch positions from 1. Entrada stays True and is passed unchanged to every
        ' DescontaAlmocoMinimo call.
        n = 1
        Entrada = True

        If rsPonto.Rows.Count = 0 Then

            '   não há ponto, trabalhou todo o dia, descontar se necessário 
            If blnDescontarAlmocoMinimoObras Or blnArredondamentoParcialObras = False Then
                ' With no punches the call gets True as its last argument, while calls that pass
                ' punch-based bounds get False.
                If DescontaAlmocoMinimo(lngNumeroEmpregado, DataInicio, DataFim, Entrada, dtInicio, dtFim, True) = True Then
                    PeriodoInterrompido_Old = True
                End If
            End If

        Else
            For i = 0 To rsPonto.Rows.Count - 1
                If n Mod 2 = 0 Then
                    '   último ponto foi saída, esta ponto é entrada
                    If rsPonto.Rows(i).Item("DataHoraHorario") < DataInicio Or (rsPonto.Rows(i).Item("DataHoraHorario") > DataInicio And rsPonto.Rows(i).Item("DataHoraHorario") > DataFim) Then
                        dtInicio = DataInicio
                    Else
                        dtInicio = rsPonto.Rows(i).Item("DataHoraHorario")
                    End If
                Else
                    '   último ponto foi entrada, este ponto é saída
                    If rsPonto.Rows(i).Item("DataHoraHorario") > DataInicio And _
                        rsPonto.Rows(i).Item("DataHoraHorario") > DataFim Then
                        dtFim = DataFim
                    Else
                        ' An in-period punch is taken as the end only when it follows an already
                        ' set dtInicio.
                        If rsPonto.Rows(i).Item("DataHoraHorario") > dtInicio And dtInicio > "00:00" Then
                            dtFim = rsPonto.Rows(i).Item("DataHoraHorario")
                        End If
                    End If
                End If

                ' Stops at the first punch, from the third on, where the bounds are in order,
                ' inside the period and not both equal to it. The result is already True here,
                ' whatever DescontaAlmocoMinimo returns.
                If n >= 3 And dtInicio < dtFim And dtInicio >= DataInicio And dtFim <= DataFim And ((dtInicio <> DataInicio) Or (dtFim <> DataFim)) Then
                    'existe período interrompido, na forma DataInicio-dtInicio -- dtFim-DataFim, data-hora para entrada e saída do trabalho na obra
                    ' ou existe período interrompido, cuja primeira hora de ponto é de entrada (dtIniico=DataInicio) ou de saída (dtFim=DataFim)
                    'Rotina chamada para descontar almoço mínimo, caso exista, a partir das últimas horas de ponto DataInicio-dtInicio e  dtFim-DataFim
                    PeriodoInterrompido_Old = True
                    If blnDescontarAlmocoMinimoObras Or blnArredondamentoParcialObras = False Then
                        If DescontaAlmocoMinimo(lngNumeroEmpregado, DataInicio, DataFim, Entrada, dtInicio, dtFim, False) = True Then
                        End If
                    End If

                    rsPonto.Clear()

                    Exit Function
                End If
                n = n + 1
            Next i

            ' Reached after the loop ends without an early exit. This branch needs n to end at 3
            ' (exactly two punches) and the deduction flag set.
            If n = 3 And UltimaPonto = "00:00" And PrimeiraPonto = "00:00" And blnDescontarAlmocoMinimoObras = True Then
                'Não existiram horas de ponto; verificar se trabalhou todo o período. neste caso, descontar almoço mínimo, caso haja

                dtInicio = "00:00"
                ' Both bounds are reset to the default Date before the call.
                dtFim = "00:00"
                If DescontaAlmocoMinimo(lngNumeroEmpregado, DataInicio, DataFim, Entrada, dtInicio, dtFim, True) = True Then
                    PeriodoInterrompido_Old = True
                End If

            ElseIf blnDescontarAlmocoMinimoObras Or blnArredondamentoParcialObras = False Then

                'Processar sempre almoço
                dtInicio = UltimaPonto
                ' The locals UltimaPonto and PrimeiraPonto become the bounds here, and the call's
                ' result decides the return value.
                dtFim = PrimeiraPonto

                If DescontaAlmocoMinimo(lngNumeroEmpregado, DataInicio, DataFim, Entrada, dtInicio, dtFim, False) = True Then
                    PeriodoInterrompido_Old = True
                End If
            End If

        End If

        rsPonto.Clear()
        Exit Function

Erro_PeriodoInterrompido:

        If MsgOk = False Then
            ' Log lines for this function use the name PeriodoInterrompido(), so search
            ' ErrosWS.txt under that name.
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " PeriodoInterrompido() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function
End Module
