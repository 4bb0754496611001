' Records one block of an employee's time in the HorasEmpregado table, either adding a new row or
' updating the row already held for that day. InserirHorasEmpregado first derives the hours value
' Horas from dtHoras. It rounds it with the global parameters or with the per-escalao settings
' read from EspecialidadesEscaloes, then looks for an existing row and chooses between insert and
' update. Column names and SQL-ready values are gathered as pairs in the Campos0 array, which is
' joined into one INSERT or UPDATE statement run through LigacaoFastOLEDB. The module-level values
' BaseSqlCronos, blnArredondarInicioFimExtras and FaltaPausaPaga steer the date delimiter, the
' start and end rounding and the absence confirmation.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.Funcoes
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.Math
Imports System.Data
Imports System.Windows.Forms

Partial Module Processamento

    Public Function InserirHorasEmpregado(ByVal lngNumeroEmpregado As Long, ByVal varData As Date, _
                                               ByVal dtDataInicio As Date, _
                                               ByVal VarDataFim As Date, _
                                               ByVal dtHoras As Date, _
                                               ByVal varTipoHora As Integer, _
                                               ByVal varCodigoExtra As Integer, _
                                               ByVal CodigoFalta As Integer, _
                                               ByVal intNovo As Integer, _
                                               ByVal ArredondarPara As Date, _
                                               ByVal ArredondarDepoisDe As Date, _
                                               ByVal Limite As Date, _
                                               ByVal blnArredondamentoParcial As Boolean, _
                                               ByVal intFuncao As Integer, _
                                               ByVal strOficina As String, _
                                               ByVal RegistarErro As Boolean, _
                                               ByVal FaltouTodoDia As Boolean, _
                                               ByVal dtMaximoHoras As Date, _
                                               ByVal intExtraPeriodoDescanso As Integer, _
                                               ByVal blnFeriados As Boolean, _
                                               ByVal strUnidadeTempo As String, _
                                               ByVal intSinal As Integer, _
                                               ByVal lngHorario As Long) As Boolean

        Dim v As Integer
        Dim rs As New DataTable
        Dim rTemp As New DataTable
        Dim rsEscaloes As New DataTable
        Dim strInsert As String
        Dim strUpdate As String
        Dim Horas As Date
        Dim strPorcentagemExtra As String
        Dim campos() As String
        Dim valores() As String
        Dim intNumeroCampos As Integer
        Dim Inserir As Boolean
        Dim lngRegistosAfectados As Long
        Dim UltimoCampo As Integer
        Dim Validar As Boolean
        Dim StringPlicas As String
        Dim strTemp As String
        Dim dblFuncao As Double
        Dim SelectString As String

        Dim I As Integer
        Dim blnAltear As Boolean
        Dim intEscalao As Integer
        Dim intOpcao As Integer

        ' Column name goes in (i, 0) and its literal SQL value in (i, 1). UltimoCampo is the index
        ' of the last filled row, so rows 0 to UltimoCampo are emitted, and column 2 is never
        ' filled.
        Dim Campos0(12, 2) As String

        ' Any runtime error jumps to the handler at the end, which decides whether execution
        ' carries on.
        On Error GoTo ERROR_Renamed

        'Se base de dados for SQL Server
        If BaseSqlCronos <> "" Then
            ' This delimiter is only used for date literals in SELECT and WHERE clauses; values
            ' placed in Campos0 use single quotes whatever the database.
            StringPlicas = "'"
        Else
            StringPlicas = "#"
        End If

        ' ArredondarPara > Nothing means a non-zero rounding step. Type 1 is rounded when there is
        ' no Limite or when the time of day, cut to hours and minutes by the HH:mm format, is
        ' below Limite. Otherwise type 1 falls through to the last branch, which keeps dtHoras
        ' unrounded when it is at or past Limite.
        If varTipoHora = 1 And ArredondarPara > Nothing And (Limite = Nothing Or CDate(Format(dtHoras, "HH:mm")) < Limite) Then
            Horas = Arredonda(CDate(Format(dtHoras, "HH:mm")), ArredondarPara, ArredondarDepoisDe)
        Else
            ' And binds tighter than Or, so this reads: type 2 or 3, and either (a non-zero
            ' ArredondarPara, a time at or past Limite and partial rounding on) or start and end
            ' rounding switched on.
            If (varTipoHora = 2 Or varTipoHora = 3) And (ArredondarPara > Nothing And (CDate(Format(dtHoras, "HH:mm")) >= Limite And blnArredondamentoParcial) Or (blnArredondarInicioFimExtras)) Then
                ' Starting value before any rounding: hours and minutes only, with the date part
                ' and seconds dropped.
                Horas = CDate(Format(dtHoras, "HH:mm"))

                ' Only the first row returned for this escalao (varCodigoExtra) is ever read.
                rsEscaloes = LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarInicioPara, EspecialidadesEscaloes.ArredondarInicioDepoisDe, EspecialidadesEscaloes.ArredondarInicioSe, EspecialidadesEscaloes.ArredondarFimPara, EspecialidadesEscaloes.ArredondarFimDepoisDe, EspecialidadesEscaloes.ArredondarFimSe FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & varCodigoExtra)


                ' Repeats the partial-rounding half of the entry test, because this block can also
                ' be reached through blnArredondarInicioFimExtras alone, and then Horas stays
                ' unrounded here.
                If ArredondarPara > Nothing And CDate(Format(dtHoras, "HH:mm")) >= Limite And blnArredondamentoParcial Then

                    ' Per-escalao step and threshold are used only when both are non-null. If
                    ' either is null, or the escalao has no row, the global ArredondarPara and
                    ' ArredondarDepoisDe are used instead.
                    If rsEscaloes.Rows.Count <> 0 AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarPara")) AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarDepoisDe")) Then

                        Horas = Arredonda(CDate(Format(dtHoras, "HH:mm")), rsEscaloes.Rows(0)("ArredondarPara"), rsEscaloes.Rows(0)("ArredondarDepoisDe"))

                    Else
                        'Se HoraFim for maior ou igual a Limite, arredondar hora com parametro GLOBAL

                        Horas = Arredonda(CDate(Format(dtHoras, "HH:mm")), ArredondarPara, ArredondarDepoisDe)
                    End If

                End If

                'Arredondamento Inicio 
                If (blnArredondarInicioFimExtras) Then
                    ' Start rounding needs both ArredondarInicioPara and ArredondarInicioDepoisDe;
                    ' with either one null this step is skipped.
                    If rsEscaloes.Rows.Count > 0 AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioPara")) AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioDepoisDe")) Then

                        ' intOpcao is only overwritten when ArredondarInicioSe has a value;
                        ' otherwise it keeps 0.
                        If (Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioSe"))) Then
                            intOpcao = CType(rsEscaloes.Rows(0)("ArredondarInicioSe"), Integer)
                        End If

                        ' Receives the start date, the current Horas, the escalao's start step and
                        ' threshold, True and intOpcao; any change to the values passed is up to
                        ' ArredondaHoraEntrada.
                        ArredondaHoraEntrada(dtDataInicio, Horas, CType(rsEscaloes.Rows(0)("ArredondarInicioPara"), Date), CType(rsEscaloes.Rows(0)("ArredondarInicioDepoisDe"), Date), True, intOpcao)
                    End If

                    'Arredondamento Fim
                    If rsEscaloes.Rows.Count > 0 AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimPara")) AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimDepoisDe")) Then

                        ' If ArredondarFimSe is null, intOpcao still holds the value read from
                        ' ArredondarInicioSe above, or 0 if that was null too.
                        If (Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimSe"))) Then
                            intOpcao = CType(rsEscaloes.Rows(0)("ArredondarFimSe"), Integer)
                        End If

                        ArredondaHoraSaida(VarDataFim, Horas, CType(rsEscaloes.Rows(0)("ArredondarFimPara"), Date), CType(rsEscaloes.Rows(0)("ArredondarFimDepoisDe"), Date), True, intOpcao)
                    End If

                End If


                rsEscaloes.Clear()

            Else
                ' Reached by every case not handled above, including types 2 and 3 when neither
                ' rounding condition holds. Below Limite Horas stays the zero date, so any type
                ' other than 0, 4 and 8 then writes nothing. With Limite left as the zero date
                ' (00:00), every time passes this test.
                If CDate(Format(dtHoras, "HH:mm")) >= Limite Then

                    ' Unlike the branches above, dtHoras is kept whole, without the HH:mm
                    ' trimming.
                    Horas = dtHoras

                    If (blnArredondarInicioFimExtras) Then

                        rsEscaloes = LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarInicioPara, EspecialidadesEscaloes.ArredondarInicioDepoisDe, EspecialidadesEscaloes.ArredondarInicioSe, EspecialidadesEscaloes.ArredondarFimPara, EspecialidadesEscaloes.ArredondarFimDepoisDe, EspecialidadesEscaloes.ArredondarFimSe FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & varCodigoExtra)

                        'Arredondamento Inicio 
                        If rsEscaloes.Rows.Count > 0 AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioPara")) AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioDepoisDe")) Then

                            If (Not IsDBNull(rsEscaloes.Rows(0)("ArredondarInicioSe"))) Then
                                intOpcao = CType(rsEscaloes.Rows(0)("ArredondarInicioSe"), Integer)
                            End If

                            ArredondaHoraEntrada(dtDataInicio, Horas, CType(rsEscaloes.Rows(0)("ArredondarInicioPara"), Date), CType(rsEscaloes.Rows(0)("ArredondarInicioDepoisDe"), Date), True, intOpcao)
                        End If

                        'Arredondamento Fim
                        If rsEscaloes.Rows.Count > 0 AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimPara")) AndAlso Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimDepoisDe")) Then

                            If (Not IsDBNull(rsEscaloes.Rows(0)("ArredondarFimSe"))) Then
                                intOpcao = CType(rsEscaloes.Rows(0)("ArredondarFimSe"), Integer)
                            End If

                            ArredondaHoraSaida(VarDataFim, Horas, CType(rsEscaloes.Rows(0)("ArredondarFimPara"), Date), CType(rsEscaloes.Rows(0)("ArredondarFimDepoisDe"), Date), True, intOpcao)
                        End If

                        rsEscaloes.Clear()

                    End If

                End If
            End If

        End If

        ' Types 0, 4 and 8 go on even with a zero Horas; every other type needs a non-zero Horas.
        ' When this test fails, nothing is written and the function still returns True.
        If Horas > Nothing Or varTipoHora = 0 Or varTipoHora = 4 Or varTipoHora = 8 Then

            If varTipoHora = 2 Or varTipoHora = 3 Then

                If BaseSqlCronos <> "" Then

                    ' Types 2 and 3 are matched together by day and CodigoExtra, ignoring
                    ' DataInicio, so an existing extra of either type on that day is found.
                    SelectString = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & StringPlicas & Format(varData, "yyyy-MM-dd") & StringPlicas & " And (TipoHora = 2 or TipoHora = 3) And CodigoExtra = " & varCodigoExtra
                Else
                    SelectString = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & StringPlicas & Format(varData, "yyyy-MM-dd") & StringPlicas & " And (TipoHora = 2 or TipoHora = 3) And CodigoExtra = " & varCodigoExtra
                End If

            Else
                If BaseSqlCronos <> "" Then

                    ' Other types match the exact type and the calendar day of DataInicio. SQL
                    ' Server takes the date part with Cast, the other database with Format.
                    SelectString = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & StringPlicas & Format(varData, "yyyy-MM-dd") & StringPlicas & " And Cast(HorasEmpregado.DataInicio As date) = " & StringPlicas & Format(dtDataInicio, "yyyy-MM-dd") & StringPlicas & " And TipoHora = " & varTipoHora
                Else
                    SelectString = "SELECT * FROM HorasEmpregado WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & StringPlicas & Format(varData, "yyyy-MM-dd") & StringPlicas & " And Format(HorasEmpregado.DataInicio, 'yyyy-MM-dd') = " & StringPlicas & Format(dtDataInicio, "yyyy-MM-dd") & StringPlicas & " And TipoHora = " & varTipoHora

                End If

            End If

            ' Only rs.Rows(0) is read below; any further matching rows are ignored.
            rs = LigacaoFastOLEDB.FastExecReader(SelectString)

            ' For an existing extra, intNovo = 1 from the caller is replaced by a computed flag.
            ' CInt(True) is -1 and CInt(False) is 0, so intNovo ends as -1 (add a new row) or 0
            ' (update the existing one).
            If rs.Rows.Count > 0 And intNovo = 1 And (varTipoHora = 2 Or varTipoHora = 3) Then

                If blnFeriados Then

                    ' With blnFeriados, a start on a different calendar day from the stored
                    ' DataInicio also gives -1. A strUnidadeTempo of "2" gives -1 in both
                    ' branches.
                    intNovo = CInt((rs.Rows(0)("CodigoExtra") <> varCodigoExtra) Or (Format(dtDataInicio, "yyyy-MM-dd") <> Format(rs.Rows(0)("DataInicio"), "yyyy-MM-dd")) Or (strUnidadeTempo = "2"))

                Else

                    intNovo = CInt((rs.Rows(0)("CodigoExtra") <> varCodigoExtra) Or (strUnidadeTempo = "2"))

                End If

            End If

            Inserir = False
            UltimoCampo = 0
            ' Insert when nothing matched or intNovo is non-zero, with NumeroEmpregado in slot 0
            ' of the insert list. Otherwise slot 0 carries the stored DataInicio for the update.
            If rs.Rows.Count = 0 Or (intNovo <> 0 And rs.Rows.Count <> 0) Then
                Inserir = True
                Campos0(UltimoCampo, 0) = "NumeroEmpregado"
                Campos0(UltimoCampo, 1) = lngNumeroEmpregado
            Else
                If varTipoHora = 4 Then
                    ' dtDataInicio is replaced by the stored start, so the WHERE clause of the
                    ' update finds that same row.
                    dtDataInicio = rs.Rows(0)("DataInicio")
                    Campos0(0, 0) = "DataInicio"
                    Campos0(0, 1) = "'" & Format(rs.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"
                Else
                    If varTipoHora = 1 Or varTipoHora = 0 Or varTipoHora = 8 Then
                        If (IsDBNull(rs.Rows(0)("CodigoFalta")) Or (rs.Rows(0)("Horas") <> Horas)) Then

                            dtDataInicio = rs.Rows(0)("DataInicio")
                            Campos0(0, 0) = "DataInicio"
                            Campos0(0, 1) = "'" & Format(rs.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"

                        Else
                            dtDataInicio = rs.Rows(0)("DataInicio")
                            Campos0(0, 0) = "DataInicio"
                            Campos0(0, 1) = "'" & Format(rs.Rows(0)("DataInicio"), "yyyy-MM-dd HH:mm") & "'"
                        End If
                    Else
                        ' Types other than 0, 1, 4 and 8 also move DataFim to VarDataFim in the
                        ' update.
                        dtDataInicio = rs.Rows(0)("DataInicio")
                        Campos0(0, 0) = "DataInicio"
                        Campos0(0, 1) = "'" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "'"
                        UltimoCampo = UltimoCampo + 1
                        Campos0(UltimoCampo, 0) = "DataFim"
                        Campos0(UltimoCampo, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm") & "'"
                        ' The stored Horas is combined with the new one through SomaHoras only
                        ' when the stored DataFim is earlier than VarDataFim; otherwise the new
                        ' Horas is used as it is.
                        If rs.Rows(0)("DataFim") < VarDataFim Then
                            Horas = WelnoLia.LordaVex.FuncoesWeb.SomaHoras(Horas, rs.Rows(0)("Horas"), 1)
                        End If
                    End If
                End If
            End If

            ' Over the maximum, the value is cut to the maximum. For example, 09:20 or 09:00
            ' against a maximum of 08:00 becomes 08:00. With any other intExtraPeriodoDescanso,
            ' no cap is applied.
            If dtMaximoHoras <> Nothing Then
                If Horas > dtMaximoHoras Then
                    If (intExtraPeriodoDescanso = 0 Or intExtraPeriodoDescanso = 1) Then
                        If Minute(Horas) > 0 Then
                            Horas = dtMaximoHoras
                        Else
                            Horas = dtMaximoHoras
                        End If
                    End If
                End If
            End If

            ' Inserir is False only when a row matched and intNovo is 0, so this block runs
            ' exactly on the insert path.
            If Inserir Or intNovo Then

                ' Campos0 has rows 0 to 12, so a statement can hold at most 13 fields.
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "TipoHora"
                Campos0(UltimoCampo, 1) = varTipoHora

                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "Data"
                Campos0(UltimoCampo, 1) = "'" & Format(varData, "yyyy-MM-dd") & "'"
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "DataInicio"
                Campos0(UltimoCampo, 1) = "'" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "'"
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "DataFim"
                Campos0(UltimoCampo, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm") & "'"
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "Horas"

                ' The day count since the zero date tells a time of day from a longer total. A
                ' value such as 07:45 is written on the base date 1899-12-30, while a value a day
                ' or more past the zero date keeps its own date part.
                If DateDiff(DateInterval.Day, Nothing, Horas) < 1 Then
                    Campos0(UltimoCampo, 1) = "'1899-12-30 " & Format(Horas, "HH:mm") & "'"
                Else
                    Campos0(UltimoCampo, 1) = "'" & Format(Horas, "yyyy-MM-dd HH:mm") & "'"
                End If


                ' Sinal (intSinal) is stored only for types 4 and 5.
                If varTipoHora = 4 Or varTipoHora = 5 Then
                    UltimoCampo = UltimoCampo + 1
                    Campos0(UltimoCampo, 0) = "Sinal"
                    Campos0(UltimoCampo, 1) = intSinal
                End If

            End If

            ' With a function code and no absence code given, the absence code is read from Faltas
            ' for that Funcao, excluding TipoFalta 6, with 0 passed as the last argument.
            ' CodigoFalta is only written when it ends above 0.
            If intFuncao > 0 Then
                If CodigoFalta = 0 Then
                    CodigoFalta = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta<>6 And Faltas.Funcao = " & intFuncao, 0)
                End If
                If CodigoFalta > 0 Then
                    UltimoCampo = UltimoCampo + 1
                    Campos0(UltimoCampo, 0) = "CodigoFalta"
                    Campos0(UltimoCampo, 1) = CodigoFalta
                End If
            Else
                If CodigoFalta > 0 Then
                    UltimoCampo = UltimoCampo + 1
                    Campos0(UltimoCampo, 0) = "CodigoFalta"
                    Campos0(UltimoCampo, 1) = CodigoFalta
                End If
            End If

            ' An absence equal to FaltaPausaPaga is written as already confirmed, with
            ' ConfirmacaoFalta = 1.
            If (CodigoFalta > 0) And (CodigoFalta = FaltaPausaPaga) Then
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "ConfirmacaoFalta"
                Campos0(UltimoCampo, 1) = 1
            End If

            If varCodigoExtra > 0 Then
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "CodigoExtra"
                Campos0(UltimoCampo, 1) = varCodigoExtra
            End If
            If strOficina <> "" Then
                UltimoCampo = UltimoCampo + 1
                Campos0(UltimoCampo, 0) = "OficinaHorario"
                ' Single quotes in strOficina are doubled so the literal stays intact;
                ' UnidadeTempo below gets the same treatment.
                Campos0(UltimoCampo, 1) = "'" & Replace(strOficina, "'", "''") & "'"
            End If
            ' UnidadeTempo and Horario are added on both paths, so an update rewrites them too.
            ' With Sinal, an absence, a confirmation, an extra and a workshop all present, the
            ' insert path fills every row from 0 to 12.
            UltimoCampo = UltimoCampo + 1
            Campos0(UltimoCampo, 0) = "UnidadeTempo"
            Campos0(UltimoCampo, 1) = "'" & Replace(strUnidadeTempo, "'", "''") & "'"
            UltimoCampo = UltimoCampo + 1
            Campos0(UltimoCampo, 0) = "Horario"
            Campos0(UltimoCampo, 1) = lngHorario

            If Inserir Then
                ' Column list and value list are built from the same Campos0 rows in the same
                ' order, so the i-th name and the i-th value belong together.
                strInsert = "Insert Into HorasEmpregado(" & Campos0(0, 0)
                For v = 1 To UltimoCampo
                    strInsert = strInsert & "," & Campos0(v, 0)
                Next v
                strInsert = strInsert & ") Values(" & Campos0(0, 1)
                For v = 1 To UltimoCampo
                    strInsert = strInsert & "," & Campos0(v, 1)
                Next v
                strInsert = strInsert & ")"

                ' A row with the same type, employee and DataInicio to the minute blocks the
                ' insert. Appending "" turns a Nothing result into an empty string, so only an
                ' empty result lets the insert run.
                If LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From HorasEmpregado Where TipoHora=" & varTipoHora & " And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & StringPlicas & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & StringPlicas) & "" = "" Then

                    If varTipoHora = 2 Then

                        ' Type 2 is also not inserted when temExtraConfirmada returns True for
                        ' this employee, start and Horas.
                        If Not temExtraConfirmada(lngNumeroEmpregado, dtDataInicio, Horas) Then

                            lngRegistosAfectados = LigacaoFastOLEDB.FastExecNonQuery(strInsert)

                        End If

                    Else

                        lngRegistosAfectados = LigacaoFastOLEDB.FastExecNonQuery(strInsert)

                    End If

                End If
            Else

                ' The stored row is updated only if both JustificacaoExtra and RegistadoPor are
                ' null, while type 0 rows are updated regardless. Otherwise nothing is written.
                If (IsDBNull(rs.Rows(0)("JustificacaoExtra")) And IsDBNull(rs.Rows(0)("RegistadoPor"))) Or (varTipoHora = 0) Then

                    UltimoCampo = UltimoCampo + 1
                    Campos0(UltimoCampo, 0) = "Horas"
                    ' Here Horas is always written as a time on 1899-12-30, whereas the insert
                    ' path keeps a date part once Horas reaches a full day past the zero date.
                    Campos0(UltimoCampo, 1) = "'1899-12-30 " & Format(Horas, "HH:mm") & "'"

                    strUpdate = "Update HorasEmpregado Set " & Campos0(0, 0) & "=" & Campos0(0, 1)
                    For v = 1 To UltimoCampo
                        strUpdate = strUpdate & "," & Campos0(v, 0) & "=" & Campos0(v, 1)
                    Next v
                    ' The row is found by employee, the stored TipoHora and dtDataInicio, which
                    ' the branch above set to the stored start. For types 2 and 3 the stored type
                    ' can differ from varTipoHora.
                    strUpdate = strUpdate & " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.TipoHora = " & rs.Rows(0)("TipoHora") & " And HorasEmpregado.DataInicio = " & StringPlicas & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & StringPlicas

                    lngRegistosAfectados = LigacaoFastOLEDB.FastExecNonQuery(strUpdate)

                End If

            End If

        End If
        InserirHorasEmpregado = True
        Exit Function
ERROR_Renamed:
        ' Errors 3022 and 3146 resume at the statement after the one that failed, so the function
        ' carries on and can still return True. Any other error leaves the function without
        ' setting its result, so it returns False.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            If RegistarErro Then
            End If
            Resume Next
        End If
    End Function

End Module
