' Writes one HorasEmpregado row for an employee and day, inserting a new row or updating a
' matching one. It first works out the hour amount in varArredondaHoras, rounding it with
' Arredonda and with per-Escalao settings from EspecialidadesEscaloes when the hour type and
' limits call for it. It then looks up an existing row and collects column name and SQL literal
' pairs in datas, which become either an INSERT or an UPDATE. Inserts are skipped when a row with
' the same TipoHora, employee and DataInicio exists, and for TipoHora 2 also when
' temExtraConfirmada returns True.
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento

    ''' <summary>
    ''' Date parameters left as Nothing hold the zero date, which is why the code tests them with
    ''' "&gt; Nothing" or "= Nothing". With the default intNovo of -1 the function always takes the
    ''' insert path, because -1 is non-zero and the duplicate check on the existing row only runs
    ''' when intNovo is 1.
    ''' </summary>
    Public Function InserirHorasEmpregado(ByVal lngNumeroEmpregado As Long, ByVal varData As Date, _
    ByVal dtDataInicio As Date, ByVal VarDataFim As Date, _
    ByVal dtHoras As Date, ByVal varTipoHora As Integer, _
    ByVal varCodigoExtra As Integer, Optional ByVal CodigoFalta As Integer = 0, _
    Optional ByVal intNovo As Integer = -1, Optional ByVal ArredondarPara As Date = Nothing, _
    Optional ByVal ArredondarDepoisDe As Date = Nothing, _
    Optional ByVal Limite As Date = Nothing, Optional ByVal blnArredondamentoParcial As Boolean = False, Optional ByVal intFuncao As Integer = 0, _
    Optional ByVal strOficina As String = "", Optional ByVal RegistarErro As Boolean = False, Optional ByVal FaltouTodoDia As Boolean = False, _
    Optional ByVal dtMaximoHoras As Date = Nothing, Optional ByVal intExtraPeriodoDescanso As Integer = 0, Optional ByVal blnFeriados As Boolean = False, _
    Optional ByVal strUnidadeTempo As String = "0", Optional ByVal intSinal As Integer = 1, Optional ByVal lngHorario As Long = 0) As Boolean

        Dim intSeInicio As Integer
        Dim rs2 As DataTable = New DataTable
        Dim rsArredonda As DataTable = New DataTable
        Dim varArredondaHoras As Date
        Dim rsTemp2 As DataTable = New Data.DataTable

        '------------------------INICIO DESCRIÇÃO VARIÁVEIS-----------------------------------------------------------------------         

        'FaltouTodoDia----------------------------------->(NÃO UTILIZADA)
        '------------------------FIM DESCRIÇÃO VARIÁVEIS--------------------------------------------------------------------------

        On Error GoTo TrataErro

        Dim strSqlDT As String
        Dim strSqlD As String
        Dim intx As Integer
        Dim inty As Integer
        Dim blnNovo As Boolean
        Dim SQLAux As String


        ' Each row is a column name (0) and its SQL literal (1). Rows 0 to 12 allow at most thirteen
        ' pairs, and insert and update read them in this order.
        Dim datas(12, 2) As String

        'Verificar o uso de Barras ou Parentesis retos
        If Principal.BaseSqlCronos <> "" Then
            ' The date delimiter only reaches the WHERE clauses. INSERT and UPDATE values are
            ' always wrapped in single quotes, whichever delimiter is chosen here.
            strSqlDT = "'"
        Else
            strSqlDT = "#"
        End If

        'Arredonda as horas       
        If varTipoHora = 1 And ArredondarPara > Nothing And (Limite = Nothing Or Format(dtHoras, "HH:mm") < Limite) Then
            varArredondaHoras = Arredonda(Format(dtHoras, "HH:mm"), ArredondarPara, ArredondarDepoisDe)
        ElseIf (varTipoHora = 2 Or varTipoHora = 3) And ((ArredondarPara > Nothing And Format(dtHoras, "HH:mm") >= Limite And blnArredondamentoParcial) Or blnArredondarInicioFimExtras) Then
            varArredondaHoras = Format(dtHoras, "HH:mm")

            ' The Escalao key is varCodigoExtra, and only the first returned row is read.
            rsArredonda = LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarInicioPara, EspecialidadesEscaloes.ArredondarInicioDepoisDe, EspecialidadesEscaloes.ArredondarInicioSe, EspecialidadesEscaloes.ArredondarFimPara, EspecialidadesEscaloes.ArredondarFimDepoisDe, EspecialidadesEscaloes.ArredondarFimSe FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & varCodigoExtra)

            If ArredondarPara > Nothing And Format(dtHoras, "HH:mm") >= Limite And blnArredondamentoParcial Then
                ' Values stored for the Escalao take precedence. The caller's ArredondarPara and
                ' ArredondarDepoisDe are used only when no row exists or either column is null.
                If rsArredonda.Rows.Count <> 0 AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarPara")) AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarDepoisDe")) Then
                    varArredondaHoras = Arredonda(Format(dtHoras, "HH:mm"), rsArredonda.Rows(0)("ArredondarPara"), rsArredonda.Rows(0)("ArredondarDepoisDe"))
                Else
                    varArredondaHoras = Arredonda(Format(dtHoras, "HH:mm"), ArredondarPara, ArredondarDepoisDe)
                End If
            End If

            'Arredonda se estiver nas extras ou complementares the extras
            If blnArredondarInicioFimExtras Then
                If rsArredonda.Rows.Count > 0 AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioPara")) AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioDepoisDe")) Then
                    If Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioSe")) Then
                        ' intSeInicio is shared by the start and end calls. When ArredondarFimSe
                        ' is null, the end call receives whatever start value was loaded, or 0.
                        intSeInicio = rsArredonda.Rows(0)("ArredondarInicioSe")
                    End If
                    ArredondaHoraEntrada(dtDataInicio, varArredondaHoras, rsArredonda.Rows(0)("ArredondarInicioPara"), rsArredonda.Rows(0)("ArredondarInicioDepoisDe"), True, intSeInicio)
                End If
                If rsArredonda.Rows.Count > 0 AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimPara")) AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimDepoisDe")) Then
                    If Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimSe")) Then
                        intSeInicio = rsArredonda.Rows(0)("ArredondarFimSe")
                    End If
                    ArredondaHoraSaida(VarDataFim, varArredondaHoras, rsArredonda.Rows(0)("ArredondarFimPara"), rsArredonda.Rows(0)("ArredondarFimDepoisDe"), True, intSeInicio)
                End If
            End If

            ' Clear empties the table so the later branch starts without stale rows.
            rsArredonda.Clear()

        ElseIf Format(dtHoras, "HH:mm") >= Limite Then
            ' Hours at or above Limite for the remaining types are kept unrounded. Start and end
            ' rounding is still applied when the module flag is set.
            varArredondaHoras = dtHoras
            'Arredonda se estiver nas extras ou complementares the extras
            If blnArredondarInicioFimExtras Then
                rsArredonda = LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarInicioPara, EspecialidadesEscaloes.ArredondarInicioDepoisDe, EspecialidadesEscaloes.ArredondarInicioSe, EspecialidadesEscaloes.ArredondarFimPara, EspecialidadesEscaloes.ArredondarFimDepoisDe, EspecialidadesEscaloes.ArredondarFimSe FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & varCodigoExtra)
                If rsArredonda.Rows.Count > 0 AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioPara")) AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioDepoisDe")) Then
                    If Not IsDBNull(rsArredonda.Rows(0)("ArredondarInicioSe")) Then
                        intSeInicio = rsArredonda.Rows(0)("ArredondarInicioSe")
                    End If
                    ArredondaHoraEntrada(dtDataInicio, varArredondaHoras, rsArredonda.Rows(0)("ArredondarInicioPara"), rsArredonda.Rows(0)("ArredondarInicioDepoisDe"), True, intSeInicio)
                End If
                If rsArredonda.Rows.Count > 0 AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimPara")) AndAlso Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimDepoisDe")) Then
                    If Not IsDBNull(rsArredonda.Rows(0)("ArredondarFimSe")) Then
                        intSeInicio = rsArredonda.Rows(0)("ArredondarFimSe")
                    End If
                    ArredondaHoraSaida(VarDataFim, varArredondaHoras, rsArredonda.Rows(0)("ArredondarFimPara"), rsArredonda.Rows(0)("ArredondarFimDepoisDe"), True, intSeInicio)
                End If
                rsArredonda.Clear()
            End If
        End If

        'Se as horas não forem na mesma zero
        If varArredondaHoras > Nothing Or varTipoHora = 0 Or varTipoHora = 4 Or varTipoHora = 8 Or varTipoHora = 6 Then

            'Verifica se já existe algum registo
            If varTipoHora = 2 Or varTipoHora = 3 Then
                If Principal.BaseSqlCronos <> "" Then
                    SQLAux = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strSqlDT & Format(varData, "yyyy-MM-dd") & strSqlDT & " And (TipoHora = 2 or TipoHora = 3) And CodigoExtra = " & varCodigoExtra
                Else
                    SQLAux = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strSqlDT & Format(varData, "yyyy-MM-dd") & strSqlDT & " And (TipoHora = 2 or TipoHora = 3) And CodigoExtra = " & varCodigoExtra
                End If
            Else
                If Principal.BaseSqlCronos <> "" Then
                    ' Cast and Format both reduce DataInicio to its date part, in the two SQL
                    ' dialects chosen by BaseSqlCronos.
                    SQLAux = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strSqlDT & Format(varData, "yyyy-MM-dd") & strSqlDT & " And Cast(HorasEmpregado.DataInicio As date) = " & strSqlDT & Format(dtDataInicio, "yyyy-MM-dd") & strSqlDT & " And TipoHora = " & varTipoHora
                Else
                    SQLAux = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strSqlDT & Format(varData, "yyyy-MM-dd") & strSqlDT & " And Format(HorasEmpregado.DataInicio, 'yyyy-MM-dd') = " & strSqlDT & Format(dtDataInicio, "yyyy-MM-dd") & strSqlDT & " And TipoHora = " & varTipoHora
                End If

            End If

            rs2 = LigacaoFastOLEDB.FastExecReader(SQLAux)

            If rs2.Rows.Count > 0 And intNovo = 1 And (varTipoHora = 2 Or varTipoHora = 3) Then
                If blnFeriados Then
                    ' The Boolean result is stored in an Integer, so True becomes -1 (insert) and
                    ' False becomes 0 (update). Example: the stored CodigoExtra is 5,
                    ' varCodigoExtra is 5, the start dates agree and strUnidadeTempo is "0". The
                    ' result is 0, so the existing row is updated.
                    intNovo = rs2.Rows(0)("CodigoExtra") <> varCodigoExtra Or Not Format(dtDataInicio, "yyyy-MM-dd") = Format(rs2.Rows(0)("DataInicio"), "yyyy-MM-dd") Or strUnidadeTempo = "2"

                Else
                    intNovo = rs2.Rows(0)("CodigoExtra") <> varCodigoExtra Or strUnidadeTempo = "2"

                End If
            End If

            intx = 0
            'Se for para inserir
            If rs2.Rows.Count = 0 Or (intNovo <> 0 And rs2.Rows.Count <> 0) Then

                blnNovo = True
                'número empregado
                datas(intx, 0) = "NumeroEmpregado"
                datas(intx, 1) = lngNumeroEmpregado

            Else

                'Preenchimento do tipo de erro
                If varTipoHora = 4 Then
                    ' Taking DataInicio from the existing row makes the UPDATE's WHERE clause
                    ' match that stored row rather than the caller's start time.
                    dtDataInicio = rs2.Rows(0)("DataInicio")
                    'Data Inicio
                    datas(0, 0) = "DataInicio"
                    datas(0, 1) = "'" & Format(rs2.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"

                ElseIf varTipoHora = 1 Or varTipoHora = 0 Or varTipoHora = 8 Then
                    If IsDBNull(rs2.Rows(0)("CodigoFalta")) Or rs2.Rows(0)("Horas") <> varArredondaHoras Then
                        dtDataInicio = rs2.Rows(0)("DataInicio")
                        'Data Inicio
                        datas(0, 0) = "DataInicio"
                        datas(0, 1) = "'" & Format(rs2.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"

                    Else
                        dtDataInicio = rs2.Rows(0)("DataInicio")
                        datas(0, 0) = "DataInicio"
                        datas(0, 1) = "'" & Format(rs2.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"
                    End If
                Else

                    'Data Inicio
                    dtDataInicio = rs2.Rows(0)("DataInicio")
                    datas(0, 0) = "DataInicio"
                    datas(0, 1) = "'" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "'"
                    'DataFim
                    intx = intx + 1
                    datas(intx, 0) = "DataFim"

                    ' A finish time whose hour is 0 is rebuilt through SomaHoras from the stored
                    ' start and the computed hours.
                    If Hour(VarDataFim) = 0 Then
                        VarDataFim = SomaHoras(dtDataInicio, varArredondaHoras, 1)
                    End If
                    datas(intx, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm") & "'"
                    ' When the stored row ends before the new end, the new hours are combined
                    ' through SomaHoras with the stored Horas, so the UPDATE carries the merged
                    ' amount.
                    If rs2.Rows(0)("DataFim") < VarDataFim Then
                        varArredondaHoras = SomaHoras(varArredondaHoras, rs2.Rows(0)("Horas"), 1)
                    End If

                End If

            End If
            If Not dtMaximoHoras = Nothing Then
                ' Values of intExtraPeriodoDescanso other than 0 or 1 leave the hours uncapped.
                ' Example: 09:30 against a maximum of 08:00 becomes 08:00.
                If varArredondaHoras > dtMaximoHoras And (intExtraPeriodoDescanso = 0 Or intExtraPeriodoDescanso = 1) Then
                    If Minute(varArredondaHoras) > 0 Then
                        varArredondaHoras = dtMaximoHoras
                    Else
                        varArredondaHoras = dtMaximoHoras
                    End If
                End If
            End If

            ' On the update path intNovo is 0 and blnNovo is False, so this block only adds
            ' columns to inserts. Updates therefore never change TipoHora, Data or DataFim here.
            If blnNovo Or intNovo Then

                'Tipo de Hora
                intx = intx + 1
                datas(intx, 0) = "TipoHora"
                datas(intx, 1) = varTipoHora
                'Data
                intx = intx + 1
                datas(intx, 0) = "Data"
                datas(intx, 1) = "'" & Format(varData, "yyyy-MM-dd") & "'"
                'Data Inicio
                intx = intx + 1
                datas(intx, 0) = "DataInicio"
                datas(intx, 1) = "'" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "'"


                'Data Fim
                intx = intx + 1
                datas(intx, 0) = "DataFim"
                datas(intx, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm") & "'"

                'Horas
                intx = intx + 1
                datas(intx, 0) = "Horas"
                ' DateDiff counts days from the zero date. Under one day means a bare time, which
                ' is written on 1899-12-30, the OLE Automation base date. Example: 07:45 becomes
                ' '1899-12-30 07:45', while a value with a day part keeps its full date.
                If DateDiff(DateInterval.Day, Nothing, varArredondaHoras) < 1 Then
                    datas(intx, 1) = "'1899-12-30 " & Format(varArredondaHoras, "HH:mm") & "'"
                Else
                    datas(intx, 1) = "'" & Format(varArredondaHoras, "yyyy-MM-dd HH:mm") & "'"
                End If
                If varTipoHora = 4 Or varTipoHora = 5 Or varTipoHora = 5 Then
                    intx = intx + 1
                    datas(intx, 0) = "Sinal"
                    datas(intx, 1) = intSinal
                End If
            End If

            If intFuncao > 0 Then
                If CodigoFalta = 0 Then
                    ' When a Funcao is given and no CodigoFalta was passed, the code asks
                    ' LerCampoTabela for CodigoFalta from Faltas of that Funcao, excluding
                    ' TipoFalta 6. A result of 0 adds no column.
                    CodigoFalta = LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta<>6 And Faltas.Funcao = " & intFuncao, 0)
                End If

                If CodigoFalta > 0 Then
                    intx = intx + 1
                    datas(intx, 0) = "CodigoFalta"
                    datas(intx, 1) = CodigoFalta
                End If
            Else
                If CodigoFalta > 0 Then
                    intx = intx + 1
                    datas(intx, 0) = "CodigoFalta"
                    datas(intx, 1) = CodigoFalta
                End If
            End If

            'Feito para pagar pausas em algumas especialidades.
            If CodigoFalta > 0 And CodigoFalta = FaltaPausaPaga Then
                intx = intx + 1
                datas(intx, 0) = "ConfirmacaoFalta"
                datas(intx, 1) = 1
            End If

            'Código extra
            If varCodigoExtra > 0 Then
                intx = intx + 1
                datas(intx, 0) = "CodigoExtra"
                datas(intx, 1) = varCodigoExtra
            End If

            If strOficina <> "" Then
                intx = intx + 1
                datas(intx, 0) = "OficinaHorario"
                ' Quotes are doubled so the text stays one SQL literal.
                datas(intx, 1) = "'" & Replace(strOficina, "'", "''") & "'"
            End If

            ' UnidadeTempo and Horario are always written, including on updates.
            intx = intx + 1
            datas(intx, 0) = "UnidadeTempo"
            datas(intx, 1) = "'" & Replace(strUnidadeTempo, "'", "''") & "'"

            intx = intx + 1
            datas(intx, 0) = "Horario"
            datas(intx, 1) = lngHorario

            'Construir o sql para fazer insert
            If blnNovo Then
                ' Column names and values are emitted from the same rows 0 to intx, which keeps
                ' each value aligned with its column.
                strSqlD = "Insert Into HorasEmpregado(" & datas(0, 0)
                For inty = 1 To intx
                    strSqlD = strSqlD & "," & datas(inty, 0)
                Next
                strSqlD = strSqlD & ") Values(" & datas(0, 1)
                For inty = 1 To intx
                    strSqlD = strSqlD & "," & datas(inty, 1)
                Next
                strSqlD = strSqlD & ")"
                'Verifica se já existe algum registo para a mesma hora para não o sobrepor
                If LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From HorasEmpregado Where TipoHora=" & varTipoHora & " And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & strSqlDT & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & strSqlDT) & "" = "" Then
                    If varTipoHora = 2 Then
                        If Not temExtraConfirmada(lngNumeroEmpregado, dtDataInicio, varArredondaHoras) Then
                            LigacaoFastOLEDB.FastExecNonQuery(strSqlD)
                        End If
                    Else
                        LigacaoFastOLEDB.FastExecNonQuery(strSqlD)
                    End If
                End If
            Else
                ' And binds tighter than Or here. For type 0, or when both JustificacaoExtra and
                ' RegistadoPor are null, the row is updated. Otherwise it is left untouched.
                If IsDBNull(rs2.Rows(0)("JustificacaoExtra")) And IsDBNull(rs2.Rows(0)("RegistadoPor")) Or varTipoHora = 0 Then
                    'Horas
                    intx = intx + 1
                    datas(intx, 0) = "Horas"
                    ' Horas is added only here on the update path. It is always stored as a time
                    ' on 1899-12-30, so any day part is dropped.
                    datas(intx, 1) = "'" & "1899-12-30 " & Format(varArredondaHoras, "HH:mm") & "'"
                    'Update do Sql
                    strSqlD = "Update HorasEmpregado Set " & datas(0, 0) & "=" & datas(0, 1)
                    For inty = 1 To intx
                        strSqlD = strSqlD & "," & datas(inty, 0) & "=" & datas(inty, 1)
                    Next
                    strSqlD = strSqlD & " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado _
                    & " And HorasEmpregado.TipoHora = " & rs2.Rows(0)("TipoHora") _
                    & " And HorasEmpregado.DataInicio = " & strSqlDT & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & strSqlDT

                    LigacaoFastOLEDB.FastExecNonQuery(strSqlD)

                End If
            End If
        End If
        ' True is returned even when the insert or update was skipped.
        InserirHorasEmpregado = True
        Exit Function

TrataErro:
        ' Errors 3022 and 3146 resume at the statement after the failing one. Any other error
        ' exits, leaving the default return of False.
        If Err.Number = 3022 Or Err.Number = 3146 Then

            If RegistarErro Then
            End If

            Resume Next
        End If
        Exit Function
    End Function


End Module
