' Rounds the hours stored in HorasEmpregado for absences and for overtime. Each routine reads its
' rows with one SELECT, then writes each changed row back with its own UPDATE or DELETE, keyed by
' employee number, DataInicio and hour type. Absence rows (TipoHora 1) are rounded through
' Arredonda with per-absence settings from Faltas, falling back to the general settings, unless an
' upper time limit is reached. Overtime rows use per-bracket settings from EspecialidadesEscaloes
' or the caller's defaults, and a zero result deletes the row. Date literals are wrapped in a
' quote when Principal.BaseSqlCronos is set and in # otherwise, and times are written on the base
' day 1899-12-30.
Option Strict Off
Option Explicit On

Imports System
Imports System.Windows.Forms

Imports WatchComm

Imports System.Data.SqlClient
Imports System.Net.Mail
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.Linq
Partial Module Processamento

    ''' <summary>
    ''' Rounds absence hours (TipoHora 1) for the rows chosen by strCondicao. The condition is
    ''' appended verbatim after "And" in the WHERE clause, so it must be valid SQL against
    ''' HorasEmpregado and Faltas. Rows are visited by employee, then by date.
    ''' </summary>
    Sub arredondarFaltas(ByVal strCondicao As String)

        Dim DtArredondarFaltasPara As Date
        Dim DtArredondarFaltasDepoisDe As Date
        Dim DtLimiteSuperiorTempoFalta As Date
        Dim DtLimiteGeralTempoFalta As Date
        Dim rsFaltas As New DataTable
        Dim r As Integer

        On Error GoTo Erro_arredondarFaltas


        'Ler os parametros gerais
        DtArredondarFaltasPara = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasPara", "Codigo=1", Date.MinValue)
        DtArredondarFaltasDepoisDe = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasDepoisDe", "Codigo=1", Date.MinValue)
        ' The general limit applies only to absences whose own LimiteSuperiorTempoFalta is null;
        ' the loop makes this choice per row.
        DtLimiteGeralTempoFalta = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteSuperiorTempoFalta", "Codigo=1", Date.MinValue)

        Dim sSQl As String
        sSQl = "SELECT HorasEmpregado.*, Faltas.ArredondarPara, Faltas.ArredondarDepoisDe, Faltas.LimiteSuperiorTempoFalta"
        sSQl &= " FROM HorasEmpregado INNER JOIN Faltas ON HorasEmpregado.CodigoFalta = Faltas.CodigoFalta"
        ' The inner join means absence rows whose CodigoFalta has no entry in Faltas are never
        ' selected or changed.
        sSQl &= " WHERE HorasEmpregado.TipoHora = 1 And " & strCondicao
        sSQl &= " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"

        Dim resultAffect As Long
        Dim TMLinha As String
        ' TMLinha wraps every date literal in the UPDATEs below: a single quote when
        ' Principal.BaseSqlCronos is not empty, otherwise #, which is the Access/Jet date
        ' delimiter.
        If Principal.BaseSqlCronos <> "" Then
            TMLinha = "'"
        Else
            TMLinha = "#"
        End If
        rsFaltas = LigacaoFastOLEDB.FastExecReader(sSQl)
        Dim DtHorasEscaloes As DateTime
        Dim dtHoras As DateTime
        Dim dtDataIni As DateTime
        Dim dtDataFim As DateTime

        For r = 0 To rsFaltas.Rows.Count - 1
            ' The base value is HorasOriginal only when it is filled and RegistadoPor is null;
            ' otherwise it is the current Horas. Since the UPDATE below saves the base into
            ' HorasOriginal, a repeated run rounds the same source value rather than an already
            ' rounded one.
            DtHorasEscaloes = IIf(Not IsDBNull(rsFaltas.Rows.Item(r)("HorasOriginal")) And IsDBNull(rsFaltas.Rows.Item(r)("RegistadoPor")), rsFaltas.Rows.Item(r)("HorasOriginal"), rsFaltas.Rows.Item(r)("Horas"))
            dtHoras = DtHorasEscaloes
            ' DataInicio and DataFim are converted to dates, so a null in either raises an error.
            ' That error ends the whole loop through the handler, and rows already updated stay
            ' updated.
            dtDataIni = rsFaltas.Rows.Item(r)("DataInicio")
            dtDataFim = rsFaltas.Rows.Item(r)("DataFim")

            ' The per-absence limit takes precedence over the general one.
            If Not IsDBNull(rsFaltas.Rows.Item(r)("LimiteSuperiorTempoFalta")) Then DtLimiteSuperiorTempoFalta = rsFaltas.Rows.Item(r)("LimiteSuperiorTempoFalta") Else DtLimiteSuperiorTempoFalta = DtLimiteGeralTempoFalta

            ' A limit of 0:00 means no limit, so the rounding branch is always taken; otherwise
            ' only base values below the limit are rounded. Example: with a limit of 08:00, a base
            ' of 03:20 is rounded here while 09:00 goes to the Else branch.
            If DtLimiteSuperiorTempoFalta = "0:00" Or dtHoras < DtLimiteSuperiorTempoFalta Then
                'Apenas trabalha com o arredondamento normal para minutos sentencio
                If Not IsDBNull(rsFaltas.Rows.Item(r)("ArredondarPara")) And Not IsDBNull(rsFaltas.Rows.Item(r)("ArredondarDepoisDe")) Then
                    ' Per-absence rounding needs both ArredondarPara and ArredondarDepoisDe; if
                    ' either is null, the general settings are considered instead.
                    dtHoras = Arredonda(Format(dtHoras, "HH:mm"), rsFaltas.Rows.Item(r)("ArredondarPara"), rsFaltas.Rows.Item(r)("ArredondarDepoisDe"))
                Else
                    ' When there is no limit (0:00) and no per-absence settings, nothing is
                    ' rounded and dtHoras keeps the base value.
                    If DtLimiteSuperiorTempoFalta <> "0:00" Then dtHoras = Arredonda(Format(dtHoras, "HH:mm"), DtArredondarFaltasPara, DtArredondarFaltasDepoisDe)
                End If
                ' A row is written only when the result differs from the stored Horas, so
                ' unchanged rows send no UPDATE.
                If rsFaltas.Rows.Item(r)("Horas") <> dtHoras Then
                    ' HorasOriginal receives the base value so the next run starts from it. Only
                    ' the HH:mm part is kept and placed on day 1899-12-30, e.g. a result of 07:45
                    ' becomes '1899-12-30 07:45' or #1899-12-30 07:45#.
                    sSQl = "Update HorasEmpregado Set HorasOriginal=" & TMLinha & "1899-12-30 " & Format(DtHorasEscaloes, "HH:mm") &
                            TMLinha & ",Horas=" & TMLinha & "1899-12-30 " & Format(dtHoras, "HH:mm") & TMLinha
                    ' The row is identified by employee, by DataInicio to the second and by
                    ' TipoHora 1. NumeroEmpregado is concatenated without quotes, so it has to be
                    ' numeric.
                    sSQl &= " Where NumeroEmpregado = " & rsFaltas.Rows(r).Item("NumeroEmpregado")
                    sSQl &= " And HorasEmpregado.DataInicio = " & TMLinha & Format(rsFaltas.Rows.Item(r)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TMLinha
                    sSQl &= " And TipoHora=1"
                    resultAffect = LigacaoFastOLEDB.FastExecNonQuery(sSQl)
                End If
            Else
                'Tem limite superior de arredondamento da falta sentencio
                'apenas aplica o arredondamento de dia.
                If rsFaltas.Rows.Item(r)("Horas") <> dtHoras Then
                    ' Above the limit no rounding is done: Horas is set to the unrounded base.
                    ' This differs from Horas only when the base came from HorasOriginal, so an
                    ' earlier rounding is undone while HorasOriginal is left unchanged.
                    sSQl = "Update HorasEmpregado Set Horas=" & TMLinha & "1899-12-30 " & Format(dtHoras, "HH:mm") & TMLinha
                    sSQl &= " Where NumeroEmpregado = " & rsFaltas.Rows(r).Item("NumeroEmpregado")
                    sSQl &= " And HorasEmpregado.DataInicio = " & TMLinha & Format(rsFaltas.Rows.Item(r)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TMLinha
                    sSQl &= " And TipoHora=1"
                    resultAffect = LigacaoFastOLEDB.FastExecNonQuery(sSQl)
                End If
            End If
        Next
        rsFaltas.Clear()
        Exit Sub

' The handler has no Resume, so the first error ends the sub. The logged line names only the
' method, not the error.
Erro_arredondarFaltas:
        ' When Principal.MsgOk is 0, the error is appended to ErrosWS.txt in the application
        ' directory instead of being shown in a dialog.
        If Principal.MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " arredondarFaltas(). ")
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Rounds overtime rows whose type is in strTipoHora, a comma-separated list inserted into IN
    ''' (...), for a Data range inclusive at both ends. It returns True when the loop finishes.
    ''' Employees come from the event lngEvento, or from the inclusive number range when lngEvento
    ''' is 0.
    ''' </summary>
    Function arredondarextras2(ByVal strTipoHora As String,
                               ByVal lngNumeroEmpregadoIni As Long,
                               ByVal lngNumeroEmpregadoFim As Long,
                               ByVal VarDataIni As Date, ByVal VarDataFim As Date,
                               ByVal varArredondarExtrasPara As Date,
                               ByVal varArredondarExtrasDepoisDe As Date,
                               ByVal blnArredondamentoParcial As Boolean,
                               ByVal blnConfirmadas As Boolean,
                               ByVal lngEvento As Long) As Boolean

        Dim iRec As Integer
        Dim DtHorasEscaloes As Date
        Dim rsHorasEmpregado As New DataTable
        Dim rsHorasEscl As New DataTable
        Dim strCondJust As String
        Dim sSQl As String

        On Error GoTo Erro_ArredondaExtras2

        ' Unless confirmed extras are included, only rows with no JustificacaoExtra are touched.
        ' The fragment ends in "And", so the employee condition must follow it directly.
        If blnConfirmadas Then
            strCondJust = ""
        Else
            strCondJust = "HorasEmpregado.JustificacaoExtra Is Null And"
        End If
        Dim TmpLinha As String
        If Principal.BaseSqlCronos <> "" Then
            TmpLinha = "'"
        Else
            TmpLinha = "#"
        End If
        If lngEvento <> 0 Then
            ' Event mode ignores lngNumeroEmpregadoIni and lngNumeroEmpregadoFim and takes every
            ' employee listed in sisEventosPessoal for that event.
            sSQl = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, EspecialidadesEscaloes.ArredondarDiaDepoisDe" &
                  " FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" &
                  " WHERE " & strCondJust &
                  " HorasEmpregado.NumeroEmpregado In" &
                  " (Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento = " & lngEvento & ")" &
                  " And HorasEmpregado.Data>=" & TmpLinha & Format(VarDataIni, "yyyy-MM-dd") & TmpLinha & " And HorasEmpregado.Data<=" & TmpLinha & Format(VarDataFim, "yyyy-MM-dd") & TmpLinha &
                     " And TipoHora In (" & strTipoHora & ")"
        Else
            ' Because of the inner join on Escalao, extras whose CodigoExtra has no bracket row
            ' are never selected, so the caller's default rounding never reaches them.
            sSQl = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, EspecialidadesEscaloes.ArredondarDiaDepoisDe" &
                  " FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" &
                  " WHERE " & strCondJust &
                  " NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And NumeroEmpregado <= " & lngNumeroEmpregadoFim &
                  " And HorasEmpregado.Data>=" & TmpLinha & Format(VarDataIni, "yyyy-MM-dd") & TmpLinha & " And HorasEmpregado.Data<=" & TmpLinha & Format(VarDataFim, "yyyy-MM-dd") & TmpLinha &
                     " And TipoHora In (" & strTipoHora & ")"
        End If

        rsHorasEmpregado = LigacaoFastOLEDB.FastExecReader(sSQl)

        iRec = 0
        Do While iRec < rsHorasEmpregado.Rows.Count
            ' se as horas nao estao vazias ira validar qual das horas alterar
            DtHorasEscaloes = rsHorasEmpregado.Rows.Item(iRec)("Horas")
            'Arredondamento de minutos sentencio
            If Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarPara")) And Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDepoisDe")) Then
                ' Bracket minute rounding is used when both bracket columns are set. Bracket
                ' values are passed to Arredonda as HH:mm strings, while the caller's defaults are
                ' passed as dates.
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarPara"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDepoisDe"), "HH:mm"))
            Else
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), varArredondarExtrasPara, varArredondarExtrasDepoisDe)
            End If
            ' Day rounding, when the bracket has both day columns, starts again from the stored
            ' Horas rather than from the minute-rounded value. It therefore replaces the minute
            ' result instead of stacking on top of it.
            If Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaPara")) And Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaDepoisDe")) Then
                'Arredondamento de dia sentencio
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaPara"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaDepoisDe"), "HH:mm"))
            End If
            ' A zero result removes the extra row entirely. Both the DELETE and the UPDATE are
            ' sent through FastExecReader, and the table it returns is not read.
            If DtHorasEscaloes = "0:00" Then
                rsHorasEscl = LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado" &
                                                              " Where NumeroEmpregado = " & rsHorasEmpregado.Rows.Item(iRec)("NumeroEmpregado") &
                                                              " And HorasEmpregado.DataInicio = " & TmpLinha & Format(rsHorasEmpregado.Rows.Item(iRec)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TmpLinha &
                                                              " And TipoHora = " & rsHorasEmpregado.Rows.Item(iRec)("TipoHora"))
            ElseIf DtHorasEscaloes > "0:00" Then
                ' A positive result is written only when it differs from the stored Horas, keeping
                ' HH:mm on base day 1899-12-30.
                If rsHorasEmpregado.Rows.Item(iRec)("Horas") <> DtHorasEscaloes Then
                    rsHorasEscl = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set Horas=" & TmpLinha & "1899-12-30 " & Format(DtHorasEscaloes, "HH:mm") & TmpLinha &
                                                                  " Where NumeroEmpregado = " & rsHorasEmpregado.Rows.Item(iRec)("NumeroEmpregado") &
                                                                  " And HorasEmpregado.DataInicio = " & TmpLinha & Format(rsHorasEmpregado.Rows.Item(iRec)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TmpLinha &
                                                                  " And TipoHora = " & rsHorasEmpregado.Rows.Item(iRec)("TipoHora"))
                End If
            End If
            ' The DELETE runs against the database, not against rsHorasEmpregado, so the in-memory
            ' table keeps its size and each fetched row is visited exactly once.
            iRec += 1
        Loop

        rsHorasEmpregado.Clear()

        arredondarextras2 = True
        Exit Function

Erro_ArredondaExtras2:
        ' Errors 3022 and 3146 resume at the statement after the one that failed, so the current
        ' row's remaining steps and the loop carry on. Any other error clears the rows and is
        ' reported, and the function returns its default value of False.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        rsHorasEmpregado.Clear()
        If Principal.MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaExtras2() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Function

    ''' <summary>
    ''' Applies the same rounding as arredondarextras2, but to one employee, one Data and one
    ''' TipoHora, with ArredondarPara and ArredondarDepoisDe as the fallback when the bracket lacks
    ''' minute settings. It returns True on completion and False after any error other than 3022 or
    ''' 3146.
    ''' </summary>
    Function ArredondaHorasEmpregado(ByVal IntNumeroEmpregado As Long,
                                     ByVal varData As Date,
                                     ByVal varTipoHora As Integer,
                                     ByVal ArredondarPara As Date,
                                     ByVal ArredondarDepoisDe As Date,
                                     ByVal blnArredondamentoParcial As Boolean,
                                     ByVal blnConfirmadas As Boolean) As Boolean

        Dim iRec As Integer
        Dim DtHorasEscaloes As Date
        Dim rsHorasEmpregado As New DataTable
        Dim rsHorasEscl As New DataTable
        Dim strCondJust As String
        Dim sSQl As String

        On Error GoTo Erro_ArredondaHorasEmpregado
        Dim TmpLinha As String
        If Principal.BaseSqlCronos <> "" Then
            TmpLinha = "'"
        Else
            TmpLinha = "#"
        End If
        ' As in arredondarextras2, excluding confirmed extras adds a condition ending in "And"
        ' that the employee filter must follow.
        If blnConfirmadas Then
            strCondJust = ""
        Else
            strCondJust = "HorasEmpregado.JustificacaoExtra Is Null And"
        End If

        ' The same inner join applies here, so only extras with a matching bracket in
        ' EspecialidadesEscaloes are considered.
        sSQl = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, EspecialidadesEscaloes.ArredondarDiaDepoisDe" &
                  " FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" &
                " WHERE " & strCondJust &
                  " NumeroEmpregado = " & IntNumeroEmpregado & " And HorasEmpregado.Data = " & TmpLinha & Format(varData, "yyyy-MM-dd") & TmpLinha &
                  " And TipoHora = " & varTipoHora

        rsHorasEmpregado = LigacaoFastOLEDB.FastExecReader(sSQl)

        iRec = 0
        Do While iRec < rsHorasEmpregado.Rows.Count
            ' se as horas nao estao vazias ira validar qual das horas alterar
            DtHorasEscaloes = rsHorasEmpregado.Rows.Item(iRec)("Horas")
            'Arredondamento de minutos sentencio
            If Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarPara")) And Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDepoisDe")) Then
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarPara"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDepoisDe"), "HH:mm"))
            Else
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), ArredondarPara, ArredondarDepoisDe)
            End If
            ' Day rounding again starts from the stored Horas and overrides the minute result
            ' whenever both day columns are set.
            If Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaPara")) And Not IsDBNull(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaDepoisDe")) Then
                'Arredondamento de dia sentencio
                DtHorasEscaloes = Arredonda(Format(rsHorasEmpregado.Rows.Item(iRec)("Horas"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaPara"), "HH:mm"), Format(rsHorasEmpregado.Rows.Item(iRec)("ArredondarDiaDepoisDe"), "HH:mm"))
            End If
            ' A zero result deletes the row; a positive result that differs from Horas is written
            ' back on base day 1899-12-30.
            If DtHorasEscaloes = "0:00" Then
                rsHorasEscl = LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado" &
                                                              " Where NumeroEmpregado = " & rsHorasEmpregado.Rows.Item(iRec)("NumeroEmpregado") &
                                                              " And HorasEmpregado.DataInicio = " & TmpLinha & Format(rsHorasEmpregado.Rows.Item(iRec)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TmpLinha &
                                                              " And TipoHora = " & rsHorasEmpregado.Rows.Item(iRec)("TipoHora"))
            ElseIf DtHorasEscaloes > "0:00" Then
                If rsHorasEmpregado.Rows.Item(iRec)("Horas") <> DtHorasEscaloes Then
                    rsHorasEscl = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set Horas=" & TmpLinha & "1899-12-30 " & Format(DtHorasEscaloes, "HH:mm") & TmpLinha &
                                                                  " Where NumeroEmpregado = " & rsHorasEmpregado.Rows.Item(iRec)("NumeroEmpregado") &
                                                                  " And HorasEmpregado.DataInicio = " & TmpLinha & Format(rsHorasEmpregado.Rows.Item(iRec)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & TmpLinha &
                                                                  " And TipoHora = " & rsHorasEmpregado.Rows.Item(iRec)("TipoHora"))
                End If
            End If
            iRec += 1
        Loop

        rsHorasEmpregado.Clear()

        ArredondaHorasEmpregado = True
        Exit Function

' Unlike arredondarextras2, this handler reports the error without clearing rsHorasEmpregado. The
' log line includes Err.Description.
Erro_ArredondaHorasEmpregado:
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        If Principal.MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaHorasEmpregado() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Function

End Module
