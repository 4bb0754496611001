' Cleans up and adjusts attendance data for a range of employees and dates by building SQL text
' and running it through FastExecReader and FastExecNonQuery. Clock records in Ponto are grouped
' per employee and day, and annulled records are deleted when a day matches the conditions below.
' HorasEmpregado entries of sub-shift Escalao codes that start before the employee's sub-shift
' start are deleted or moved to that start. atrasos first adds missing columns and keys to Atrasos
' and Horarios, then runs CalcAtrasos in two passes per group. Each procedure traps errors with On
' Error, writing a line to ErrosWS.txt when MsgOk is 0 and showing Err.Description otherwise.
Imports WelnoLia.LordaVex

Partial Module Processamento

    ''' <summary>
    ''' Reads one summary row per employee and day from Ponto, then issues one Delete for each day
    ''' that qualifies. Records with Anulado = 0 are never deleted.
    ''' </summary>
    Public Sub EliminarFaltasPontoWeb(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal strFiltroEmpregados As String, ByVal lngEvento As Long)
        Dim objDs As New DataTable
        Dim intIndex As Integer
        Dim lngRetorno As Long
        Dim StrFiltroAux As String
        On Error GoTo TrataErro

        ' This procedure checks BaseAccessCronos and uses "#" when it is set.
        ' ValidarHoraInicioSubturno instead checks BaseSqlCronos and uses "'" when that is set.
        Dim StrBound As String = IIf(BaseAccessCronos <> "", "#", "'")

        ' Val reads only the leading number, so "12,7" gives 12 and takes the list path. An empty
        ' list, or one starting with 0, falls back to the numeric range and ignores the list.
        If Not (lngEvento = 0) And Not (Val(strFiltroEmpregados) = 0) Then
            ' ListaNumerosEmpregados throws on any entry that is not an integer. On Error then
            ' jumps to TrataErro before any query runs, so nothing is deleted.
            StrFiltroAux = " And Ponto.NumeroEmpregado In (" & ListaNumerosEmpregados(strFiltroEmpregados) & ")" & " And Ponto.Data >= " & StrBound & Format(dtDataInicio, "yyyy-MM-dd") & StrBound & " And Ponto.Data <= " & StrBound & Format(dtDataFim, "yyyy-MM-dd") & StrBound
        Else
            StrFiltroAux = " And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & " And Ponto.Data >= " & StrBound & Format(dtDataInicio, "yyyy-MM-dd") & StrBound & " And Ponto.Data <= " & StrBound & Format(dtDataFim, "yyyy-MM-dd") & StrBound
        End If

        ' Count(Ponto.DataHora) counts only records whose DataHora is not null.
        Dim StrSql As String = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Min(Anulado) AS PontoAnulado, Count(Ponto.DataHora) AS RegistosDia, Min(Ponto.Situacao) As Situacao"
        StrSql &= ", Min(Ponto.DataHoraHorario) As DataHoraHorario"
        StrSql &= " From Ponto"
        ' The only records kept have Anulado -1 with Manual null, or Anulado 0. Because
        ' Min(Anulado) is taken over these, PontoAnulado is -1 whenever the day has at least one
        ' annulled non-manual record.
        StrSql &= " Where ((Ponto.Anulado = -1 And Manual Is Null) Or (Ponto.Anulado = 0))" & StrFiltroAux
        StrSql &= " GROUP BY Ponto.NumeroEmpregado, Ponto.Data;"


        objDs = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)
        For intIndex = 0 To objDs.Rows.Count - 1
            ' Days whose summary has a null PontoAnulado or Situacao are skipped.
            If Not IsDBNull(objDs.Rows(intIndex)("PontoAnulado")) And Not IsDBNull(objDs.Rows(intIndex)("Situacao")) Then
                ' A day with PontoAnulado -1 survives only if it has a single record, Situacao 2
                ' and a non-null DataHoraHorario. The same day with RegistosDia 3 is deleted.
                If ((objDs.Rows(intIndex)("PontoAnulado") = -1) And (objDs.Rows(intIndex)("RegistosDia") > 1 Or objDs.Rows(intIndex)("Situacao") <> 2 Or IsDBNull(objDs.Rows(intIndex)("DataHoraHorario")))) Then
                    ' This Delete matches more than the Select did: any Anulado other than 0, and
                    ' also manual records when their DataHoraHorario is null.
                    StrSql = "Delete From Ponto WHERE (Ponto.Manual Is Null Or Ponto.DataHoraHorario Is Null) And Ponto.Anulado<>0 And Ponto.NumeroEmpregado = " & objDs.Rows(intIndex)("NumeroEmpregado") & " And Ponto.Data = " & StrBound & Format(objDs.Rows(intIndex)("Data"), "yyyy-MM-dd") & StrBound
                    lngRetorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(StrSql)
                End If
            End If
        Next
        ' Exit Sub keeps the normal path from falling into TrataErro.
        objDs.Clear()
        Exit Sub
TrataErro:
        ' The log line holds only the time and procedure name, not Err.Description.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EliminarFaltasPontoWeb(). ")
            Exit Sub
        End If
        MsgBox(Err.Description)
    End Sub

    ''' <summary>
    ''' Normalises a comma-separated list of employee numbers, so that only parsed integers reach
    ''' the SQL In list. For example, " 3, 15 ,8" becomes "3,15,8".
    ''' </summary>
    Private Function ListaNumerosEmpregados(ByVal strLista As String) As String
        Dim partes As New System.Collections.Generic.List(Of String)
        For Each strParte As String In strLista.Split(","c)
            Dim lngNumero As Long
            ' NumberStyles.Integer allows surrounding spaces and a leading sign. An empty entry,
            ' such as one from "3,,8" or from a trailing comma, fails to parse and throws.
            If Not Long.TryParse(strParte.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lngNumero) Then
                Throw New ArgumentException("strFiltroEmpregados")
            End If
            partes.Add(lngNumero.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' Each number is written back with the invariant culture, so no group separators appear in
        ' the SQL text.
        Return String.Join(",", partes.ToArray())
    End Function

    ''' <summary>
    ''' For each Escalao flagged with SubTurno = -1, finds entries in the range that start at an
    ''' earlier time of day than the employee's sub-shift start. Entries that end within the first
    ''' sub-shift interval are deleted, and the rest are moved to start at the sub-shift start.
    ''' </summary>
    Public Sub ValidarHoraInicioSubturno(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date)
        Dim objDsTiposHora As New DataTable
        Dim objDsHoras As New DataTable
        Dim objDsHorasEmpregado As New DataTable
        Dim hora1Valida As Date
        Dim Hora2Valida As Date
        Dim HorasDif As DateTime
        Dim intIndex As Integer
        Dim intTiposHoraIndex As Integer
        Dim intHoraEmpregadoIndex As Integer
        Dim StrBound As String

        On Error GoTo TrataErro


        ' Chooses the delimiter for the date literals in the Select, Delete and Update Where
        ' clauses.
        If BaseSqlCronos <> "" Then
            StrBound = "'"
        Else
            StrBound = "#"
        End If
        ' Each Escalao returned here is matched against HorasEmpregado.CodigoExtra in the next
        ' query.
        Dim StrSql As String = "SELECT EspecialidadesEscaloes.Escalao FROM EspecialidadesEscaloes Where EspecialidadesEscaloes.SubTurno = -1 ORDER BY EspecialidadesEscaloes.Escalao"
        objDsTiposHora = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)
        For intTiposHoraIndex = 0 To objDsTiposHora.Rows.Count - 1

            ' The inner join drops entries of employees who have no PessoalVencimentos row.
            StrSql = "SELECT HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, PessoalVencimentos.HoraInicioSubTurno "
            StrSql &= "FROM HorasEmpregado INNER JOIN PessoalVencimentos ON HorasEmpregado.NumeroEmpregado = PessoalVencimentos.NumeroEmpregado "
            StrSql &= "Where HorasEmpregado.CodigoExtra = " & objDsTiposHora.Rows(intTiposHoraIndex)("Escalao") & " "
            StrSql &= "And HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni
            StrSql &= " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim
            StrSql &= " And HorasEmpregado.Data >= " & StrBound & Format(DataIni, "yyyy-MM-dd") & StrBound & " And HorasEmpregado.Data <= " & StrBound & Format(DataFim, "yyyy-MM-dd") & StrBound
            StrSql &= " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
            ' The whole result is loaded before any row is changed, so the deletes and updates
            ' below do not disturb the rows being iterated.
            objDsHorasEmpregado = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)
            For intHoraEmpregadoIndex = 0 To objDsHorasEmpregado.Rows.Count - 1
                ' A null sub-shift start becomes midnight, which no entry can start before, so
                ' those employees are left unchanged.
                hora1Valida = IIf(IsDBNull(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("HoraInicioSubTurno")), #12:00:00 AM#, objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("HoraInicioSubTurno"))
                ' Hours and minutes are compared. With a sub-shift start of 08:30, entries starting
                ' at 08:10 or 07:50 are moved.
                If CDate(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio")).TimeOfDay < hora1Valida.TimeOfDay Then
                    'A data fim tem que ser dia seguinte nas horas de subturno.
                    If objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataFim") <= SomaHoras(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), hora1Valida, 1) Then
                        'apagar o registo se a data fim é menor aou igual do primeiro intervalo subturno.
                        objDsHoras = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado Where HorasEmpregado.NumeroEmpregado=" & objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("NumeroEmpregado") & " And TipoHora=" & objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("TipoHora") & " And DataInicio=" & StrBound & Format(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), "yyyy-MM-dd HH:mm") & StrBound)
                    Else
                        ' This branch runs only when the sub-shift time is above 00:00, so
                        ' HoraInicioSubTurno is not null here even though it is read directly.
                        Hora2Valida = SomaHoras(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), SomaHoras(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("HoraInicioSubTurno"), 1), -1)
                        ' Both branches set HorasDif, which becomes the new Horas value of the
                        ' entry.
                        If objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("Horas") > Hora2Valida Then
                            HorasDif = DateTimeDif(Hora2Valida, objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("Horas"))
                        Else
                            HorasDif = DateTimeDif(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataFim"))
                        End If
                        ' Formatting DataInicio as "yyyy-MM-dd " and passing it to CDate drops the
                        ' time, so SomaHoras receives midnight of the entry's day together with
                        ' HoraInicioSubTurno. Horas is written on the 1899-12-30 base date with
                        ' only hours and minutes. The row is found by employee, TipoHora and its
                        ' original DataInicio to the minute, so every row sharing those values is
                        ' changed.
                        objDsHoras = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataInicio='" & Format(SomaHoras(CDate(Format(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), "yyyy-MM-dd ")), objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("HoraInicioSubTurno"), 1), "yyyy-MM-dd HH:mm") & "', " & " Horas='1899-12-30 " & Format(HorasDif, "HH:mm") & "'" & " Where HorasEmpregado.NumeroEmpregado=" & objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("NumeroEmpregado") & " And TipoHora=" & objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("TipoHora") & " And DataInicio=" & StrBound & Format(objDsHorasEmpregado.Rows(intHoraEmpregadoIndex)("DataInicio"), "yyyy-MM-dd HH:mm") & StrBound)

                    End If
                End If
            Next
        Next
        ' Only the Escalao table is cleared; the other tables keep the result of their last query.
        objDsTiposHora.Clear()
        Exit Sub
' Logs only the procedure name, without Err.Description, when MsgOk is 0.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ValidarHoraInicioSubturno(). ")
            Exit Sub
        End If
        MsgBox(Err.Description)
    End Sub


    ''' <summary>
    ''' Returns True unless an error other than 3022 or 3146 reaches TrataErro. Errors with those
    ''' two numbers resume at the next statement, so processing goes on.
    ''' </summary>
    Public Function atrasos(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String, ByVal intExtraPeriodoDescanso As Integer) As Boolean
        Dim DsAtrasos As New Data.DataTable
        Dim DsExistAtrasos As New DataTable
        Dim DsAtrGrupos As DataTable
        Dim DsConflito As DataTable
        Dim intIndex As Integer
        Dim intExistIndex As Integer
        Dim lngAtContador As Long
        Dim intGruposIndex As Integer
        Dim intGrupo As Integer
        Dim strNegacao As String = ""
        Dim Retorno As Long
        Dim StrSql As String
        DsAtrGrupos = New DataTable

        On Error GoTo TrataErro

        ' Only an error that ends the function sets this to False.
        atrasos = True

        ' Cria tabelas temporarias
        DiasProcessamento(DataInicio, DataFim, True, 0, "", True, True, 0, 0)


        ' Order matters when Atrasos lacks Grupo. The old keys are dropped first, the column is
        ' added as nullable and filled with 0, and only then is it made Not Null. The new primary
        ' key needs that column to be non-null.
        If TemCampo("Atrasos", "Grupo") = False Then
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("ALTER TABLE [dbo].[Atrasos] DROP CONSTRAINT [Atrasos_FK01];")
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("ALTER TABLE [dbo].[Atrasos] DROP CONSTRAINT [aaaaaAtrasos_PK];")

            'adicionar o campo grupos à tabela Atrasos
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("ALTER TABLE Atrasos Add Grupo SmallInt Null;")
            'alterar todos os valores do campo Grupos para 0  
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update Atrasos Set Grupo = 0 Where Grupo Is Null;")

            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("ALTER TABLE Atrasos Alter Column Grupo SmallInt Not Null;")

            ' With Grupo in the key, the same CodigoFalta can appear once in each group.
            StrSql = "ALTER TABLE [dbo].[Atrasos] ADD  CONSTRAINT [Atrasos_PK] PRIMARY KEY NONCLUSTERED"
            StrSql &= " ("
            StrSql &= "Grupo, CodigoFalta"
            StrSql &= ") WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON);"

            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(StrSql)
        End If

        If TemCampo("Horarios", "AtrasosGrupo") = False Then
            ' Default(0) applies only to rows inserted later, so the Update fills the rows that
            ' already exist.
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("ALTER TABLE Horarios Add AtrasosGrupo SmallInt Default(0);")
            Retorno = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update Horarios Set Horarios.AtrasosGrupo=0 Where Horarios.AtrasosGrupo Is Null")
        End If

        'Limite Mensal de atrasos
        Dim StrQuerySelect As String
        ' Both branches give the Select the same column list, so CalcAtrasos always finds
        ' LimiteOcorrenciasMes, which is null when the column is missing.
        If TemCampo("Atrasos", "LimiteOcorrenciasMes") Then
            StrQuerySelect = ", Atrasos.LimiteOcorrenciasMes"
        Else
            StrQuerySelect = ", Null As LimiteOcorrenciasMes"
        End If

        ' Yields each group that has at least one active rule. Groups whose rules are all inactive
        ' are never processed.
        StrSql = "SELECT Atrasos.Grupo FROM Atrasos"
        StrSql &= " Where Atrasos.Activo<>0 "
        StrSql &= " GROUP BY Atrasos.Grupo"

        DsAtrGrupos = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)


        intGruposIndex = 0
        While intGruposIndex < DsAtrGrupos.Rows.Count

            intGrupo = DsAtrGrupos.Rows(intGruposIndex)("Grupo")
            atrasos = True
            strNegacao = ""

            'Retirar da Query os atrasos que tem faltas associadas

            StrSql = "SELECT Atrasos.AposCodigoFalta FROM Atrasos"
            ' Collects the codes that active rules of this group name in AposCodigoFalta, limited
            ' to Periodo values 0, 1, 2, 4, 5 and 6.
            StrSql &= " Where Atrasos.Grupo=" & intGrupo & " And Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4,5,6) And Atrasos.AposCodigoFalta > 0 "
            StrSql &= " GROUP BY Atrasos.AposCodigoFalta Order By Atrasos.AposCodigoFalta"

            DsExistAtrasos = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)

            intExistIndex = 0
            While intExistIndex < DsExistAtrasos.Rows.Count

                StrSql = "SELECT Atrasos.CodigoFalta, Faltas.Descricao, Faltas.TipoFalta, Atrasos.AtrasoDe, Atrasos.AtrasoAte,"
                StrSql &= " Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta, Atrasos.JustificacaoExtra, Atrasos.Periodo"
                StrSql &= StrQuerySelect
                StrSql &= " FROM Atrasos, Faltas"
                ' First pass, run once for each referenced code. It selects the rules whose own
                ' CodigoFalta is that code, and the join with Faltas drops rules that have no
                ' Faltas row.
                StrSql &= " Where Atrasos.Grupo=" & intGrupo & " And Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4,5,6) And Atrasos.CodigoFalta = " & DsExistAtrasos.Rows(intExistIndex)("AposCodigoFalta") & " AND "
                StrSql &= " Faltas.CodigoFalta = Atrasos.CodigoFalta"
                StrSql &= " ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"

                CalcAtrasos(intGrupo, StrSql, NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim, lngEvento, strFiltroEmpregados, intExtraPeriodoDescanso)
                ' Builds the exclusion list for the second pass, for example "3,7" after codes 3
                ' and 7.
                strNegacao = strNegacao & IIf(strNegacao = "", "", ",") & DsExistAtrasos.Rows(intExistIndex)("AposCodigoFalta")
                intExistIndex += 1
            End While

            DsExistAtrasos.Clear()

            ' Keeps In() valid when no code is referenced; this excludes only rules with
            ' CodigoFalta 0.
            If strNegacao = "" Then strNegacao = "0"
            'Query final, caso não exista faltas associadas aos atrasos
            StrSql = "SELECT Atrasos.CodigoFalta, Faltas.Descricao, Faltas.TipoFalta, Atrasos.AtrasoDe, Atrasos.AtrasoAte,"
            StrSql &= " Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta, Atrasos.JustificacaoExtra, Atrasos.Periodo"
            StrSql &= StrQuerySelect
            StrSql &= " FROM Atrasos, Faltas"
            ' Second pass: the group's remaining rules. For example, if rule 5 has AposCodigoFalta
            ' 3, rule 3 was already run in the first pass, and this query runs rule 5 with "Not
            ' CodigoFalta In(3)".
            StrSql &= " Where Atrasos.Grupo=" & intGrupo & " And Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4,5,6) And Not Atrasos.CodigoFalta In(" & strNegacao & ") And "

            StrSql &= " Faltas.CodigoFalta = Atrasos.CodigoFalta"
            StrSql &= " ORDER BY Atrasos.Tipo, Atrasos.CodigoFalta, Atrasos.AtrasoDe, Atrasos.AtrasoAte"
            intGrupo = CInt(DsAtrGrupos.Rows(intGruposIndex)("Grupo"))

            CalcAtrasos(intGrupo, StrSql, NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim, lngEvento, strFiltroEmpregados, intExtraPeriodoDescanso)

            intGruposIndex = intGruposIndex + 1
        End While


        'Falta que começa as 24H
        FaltaFimDia(NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim)

        Exit Function
TrataErro:

        ' Resume Next continues with the statement after the one that failed, leaving the return
        ' value as it was.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' Any other error ends the function with False after it is logged or shown.
        atrasos = False
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Atrasos(). " & Err.Description)
            Exit Function
        End If
        MsgBox(Err.Description)
    End Function

End Module
