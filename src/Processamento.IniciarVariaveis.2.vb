Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento

#Region "Arrays totais por dia"
    '################### ARRAYS COM TOTAIS POR DIA #########################################################
    '#######################################################################################################
    '*****************************************************************************************
    '*****************************************************************************************
#End Region


#Region "Funçoes Uteis do Processamento"


    ''' <summary>
    ''' Funçao para iniciar arrays com datas em prmeira posiçao
    ''' </summary>
    Public Sub IniArr(ByVal TotalDia As Object, ByVal Indice As Int32, ByVal IniciarPos8 As Boolean)
        ' Any out-of-range index jumps to EndSub and skips the remaining rows and arrays. Every
        ' array needs at least Indice + 1 rows. The three intTotaldia arrays need 11 columns, and
        ' the others need 8, or 9 when IniciarPos8 is set.
        On Error GoTo EndSub
        For c As Int32 = 0 To Indice
            'Totais variaveis
            TotalDia(c, 0) = #12:00:00 AM#
            TotalDia(c, 1) = #12:00:00 AM#
            TotalDia(c, 2) = #12:00:00 AM#
            TotalDia(c, 3) = #12:00:00 AM#
            TotalDia(c, 4) = #12:00:00 AM#
            TotalDia(c, 5) = #12:00:00 AM#
            TotalDia(c, 6) = #12:00:00 AM#
            TotalDia(c, 7) = #12:00:00 AM#

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then TotalDia(c, 8) = #12:00:00 AM#

            '*** faltas 
            intTotaldiaFaltas(c, 0) = 0
            intTotaldiaFaltas(c, 1) = 0
            intTotaldiaFaltas(c, 2) = 0
            intTotaldiaFaltas(c, 3) = 0
            intTotaldiaFaltas(c, 4) = 0
            intTotaldiaFaltas(c, 5) = 0
            intTotaldiaFaltas(c, 6) = 0
            intTotaldiaFaltas(c, 7) = 0

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then intTotaldiaFaltas(c, 8) = Nothing

            'tempo nao trabalho e feriados devem ser zero, pois são obtidos no primeiro dia
            intTotaldiaFaltas(c, 9) = 0
            intTotaldiaFaltas(c, 10) = 0

            '*** extras 
            intTotaldiaextras(c, 0) = 0
            intTotaldiaextras(c, 1) = 0
            intTotaldiaextras(c, 2) = 0
            intTotaldiaextras(c, 3) = 0
            intTotaldiaextras(c, 4) = 0
            intTotaldiaextras(c, 5) = 0
            intTotaldiaextras(c, 6) = 0
            intTotaldiaextras(c, 7) = 0

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then intTotaldiaextras(c, 8) = Nothing

            'tempo nao trabalho e feriados devem ser zero, pois são obtidos no primeiro dia
            intTotaldiaextras(c, 9) = 0
            intTotaldiaextras(c, 10) = 0
            '*** efectivo

            intTotaldiaEfectivo(c, 0) = 0
            intTotaldiaEfectivo(c, 1) = 0
            intTotaldiaEfectivo(c, 2) = 0
            intTotaldiaEfectivo(c, 3) = 0
            intTotaldiaEfectivo(c, 4) = 0
            intTotaldiaEfectivo(c, 5) = 0
            intTotaldiaEfectivo(c, 6) = 0
            intTotaldiaEfectivo(c, 7) = 0

            ' Column 8 of this array is cleared even when IniciarPos8 is False.
            intTotaldiaEfectivo(c, 8) = 0
            intTotaldiaEfectivo(c, 9) = 0
            intTotaldiaEfectivo(c, 10) = 0


            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then intTotaldiaEfectivo(c, 8) = Nothing

            '*** arrTempoAlmoco
            'limpar o arrTempoAlmoco
            intArrTempoAlmoco(c, 0) = 0
            intArrTempoAlmoco(c, 1) = 0
            intArrTempoAlmoco(c, 2) = 0
            intArrTempoAlmoco(c, 3) = 0
            intArrTempoAlmoco(c, 4) = 0
            intArrTempoAlmoco(c, 5) = 0
            intArrTempoAlmoco(c, 6) = 0
            intArrTempoAlmoco(c, 7) = 0

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then intArrTempoAlmoco(c, 8) = Nothing
        Next c
        Exit Sub
EndSub:
        If MsgOk = 0 Then
            ' When MsgOk is 0 the error is appended to ErrosWS.txt instead of shown in a dialog,
            ' so nothing blocks waiting for a user.
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", (Now & " IniArr() " & Err.Description))
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Funçao para iniciar arrays com datas em prmeira posiçao
    ''' </summary>
    Public Sub IniArrTempoAlmoco(ByVal TotalDia As Object, ByVal Indice As Int32, ByVal IniciarPos8 As Boolean)
        On Error GoTo EndSub
        For c As Int32 = 0 To Indice
            'Totais variaveis
            TotalDia(c, 0) = #12:00:00 AM#
            TotalDia(c, 1) = #12:00:00 AM#
            TotalDia(c, 2) = #12:00:00 AM#
            TotalDia(c, 3) = #12:00:00 AM#
            TotalDia(c, 4) = #12:00:00 AM#
            TotalDia(c, 5) = #12:00:00 AM#
            TotalDia(c, 6) = #12:00:00 AM#
            TotalDia(c, 7) = #12:00:00 AM#

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then TotalDia(c, 8) = #12:00:00 AM#

            '*** ArrTempoAlmoco
            'limpar o arrTempoAlmoco
            intArrTempoAlmoco(c, 0) = 0
            intArrTempoAlmoco(c, 1) = 0
            intArrTempoAlmoco(c, 2) = 0
            intArrTempoAlmoco(c, 3) = 0
            intArrTempoAlmoco(c, 4) = 0
            intArrTempoAlmoco(c, 5) = 0
            intArrTempoAlmoco(c, 6) = 0
            intArrTempoAlmoco(c, 7) = 0

            'se necessario limpa tb a posicao 8
            If IniciarPos8 Then intArrTempoAlmoco(c, 8) = Nothing

        Next c
        Exit Sub
EndSub:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", (Now & " IniArrTempoAlmoco() " & Err.Description))
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Funçao para iniciar arrays com strings em prmeira e segunda posiçao
    ''' </summary>
    Public Sub InistrArr(ByVal TotalDia As Object, ByVal Indice As Int32)
        On Error GoTo EndSub
        ' The value passed in is discarded. Rows 0 to 9 are always cleared, so TotalDia needs at
        ' least 10 rows and 2 columns.
        Indice = 0
        While Indice < 10
            'Totais variaveis
            TotalDia(Indice, 0) = ""
            TotalDia(Indice, 1) = ""
            Indice += 1
        End While
        Exit Sub
EndSub:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", (Now & " InistrArr() " & Err.Description))
        Else
            MsgBox(Err.Description)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The ByRef indiceFaltas, indiceEfectivo and indiceExtras parameters hide the module fields of
    ''' the same name. Only the caller's variables are reset.
    ''' </summary>
    Public Sub IniciarVariaveis(ByRef Trabalho As Boolean, ByRef aTrabalhar As Boolean, ByRef temExtras As Boolean, ByRef temSubsidio As Boolean, ByRef TrabalhoExtra As Boolean, ByRef varCodigoExtra As Int32, ByRef varCodigoSubsidio As Int32, ByRef FaltouTodoDia As Boolean, ByRef HoraAnt As Date, ByRef indiceFaltas As Int32, ByRef indiceEfectivo As Int32, ByRef indiceExtras As Int32, ByRef TipoHorasAnt As Int32, ByRef TipoAnt As String, ByRef EntSaidaAnt As Int32, ByRef varMinimoHoras As Date, ByRef intFuncao As Integer)
        Trabalho = False
        aTrabalhar = False
        temExtras = False
        temSubsidio = False
        TrabalhoExtra = False
        varCodigoExtra = 0
        varCodigoSubsidio = 0
        ' A day starts out counted as fully absent, and this changes only when later processing
        ' clears it.
        FaltouTodoDia = True
        ' Nothing gives the default Date, 00:00 on 01/01/0001.
        HoraAnt = Nothing
        indiceFaltas = 0
        indiceEfectivo = 0
        indiceExtras = 0
        TipoHorasAnt = Nothing
        TipoAnt = ""
        EntSaidaAnt = 3
        varMinimoHoras = Nothing
        intFuncao = Nothing
    End Sub
    ''' <summary>
    ''' confirma se existe falta justificada devido a licença, ausência, férias ..., ou não
    ''' </summary>
    ''' <param name="lngNumeroEmpregado">numero de empregado a tratar</param>
    ''' <param name="DataHoraIni">Dat ade inicio da confirmação</param>
    ''' <returns>Booleana a dizer se existe falta justificada OU nao</returns>
    Public Function temFaltaJustificada(ByVal lngNumeroEmpregado As Int64, ByVal DataHoraIni As Date, ByVal HorasFalta As DateTime) As Boolean
        Dim Sql As String
        Dim rs As New DataTable
        Dim c As Int32
        On Error GoTo TrataErro
        Dim param As String
        temFaltaJustificada = False
        ' A default Date (no start given) returns False without querying.
        If DataHoraIni = Nothing Then Exit Function


        'se BaseSqlCronos != "" é server SQL e colocamos ' em vez de #
        If BaseSqlCronos <> "" Then
            param = "'"
        Else
            param = "#"
        End If


        ' Hour() returns an Integer, so comparing it with Nothing tests for 0. Any start time in
        ' the 00:xx hour matches the whole day by date only; later hours match against "yyyy-MM-dd
        ' HH:mm".
        If Hour(DataHoraIni) = Nothing Then
            Sql = "SELECT HorasEmpregado.Numeroempregado, " & _
                        "HorasEmpregado.Data, " & _
                        "HorasEmpregado.DataInicio, " & _
                        "HorasEmpregado.DataFim, " & _
                        "HorasEmpregado.Horas, " & _
                        "HorasEmpregado.TipoHora " & _
                 " FROM HorasEmpregado " & _
                 " WHERE HorasEmpregado.TipoHora = 1 And Not HorasEmpregado.CodigoFalta is null And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND " & param & Format(DataHoraIni, "yyyy-MM-dd") & param & " Between HorasEmpregado.DataInicio  AND HorasEmpregado.DataFim ORDER BY HorasEmpregado.DataInicio"
        Else
            Sql = "SELECT HorasEmpregado.Numeroempregado, " & _
                        "HorasEmpregado.Data, " & _
                        "HorasEmpregado.DataInicio, " & _
                        "HorasEmpregado.DataFim, " & _
                        "HorasEmpregado.Horas, " & _
                        "HorasEmpregado.TipoHora " & _
                 " FROM HorasEmpregado " & _
                 " WHERE HorasEmpregado.TipoHora = 1 And Not HorasEmpregado.CodigoFalta is null And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND " & param & Format(DataHoraIni, "yyyy-MM-dd HH:mm") & param & " Between HorasEmpregado.DataInicio  AND HorasEmpregado.DataFim ORDER BY HorasEmpregado.DataInicio"

        End If
        'caso exista falta justificada durante todo o dia informa disso
        rs = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
        temFaltaJustificada = False




        ' Rows are checked in DataInicio order until one of them covers the date (branches 1, 3
        ' and 4 end the loop). A shorter row (branch 2) sets True and leaves the rest of the
        ' period to the rows after it, so branch 4 can still set False then.
        For c = 0 To rs.Rows.Count - 1
            '1 - verificar que a falta ocorre apos o final do percurso
            If DateDiff(DateInterval.Day, rs.Rows(c)("DataInicio"), rs.Rows(c)("DataFim")) >= 1 Then
                temFaltaJustificada = True
                Exit For
            Else
                '2 -verificar que a falta é = ou maior que o numero de horas e avisa da existencia de falta justificada
                If Format(rs.Rows(c)("Horas"), "HH:mm") < Format(HorasFalta, "HH:mm") And (DatePart(DateInterval.Day, rs.Rows(c)("Data")) = DatePart(DateInterval.Day, DataHoraIni) Or DatePart(DateInterval.Day, rs.Rows(c)("Data")) = DatePart(DateInterval.Day, rs.Rows(c)("DataFim"))) Then
                    ' DataHoraIni and HorasFalta are ByVal. These updates affect only the rows
                    ' checked later, never the caller.
                    DataHoraIni = SomaDataHora(rs.Rows(c)("DataInicio"), rs.Rows(c)("Horas"), 1)
                    HorasFalta = SomaHoras(HorasFalta, rs.Rows(c)("Horas"), -1)
                    temFaltaJustificada = True
                Else
                    '3 - verificar se a horaI tem falta
                    If Format(DataHoraIni, "yyyy-MM-dd HH:mm") = Format(rs.Rows(c)("DataInicio"), "yyyy-MM-dd HH:mm") Then
                        temFaltaJustificada = True
                        Exit For
                    Else
                        '4 - verificar se a HoraI + falta temFaltaJustificada
                        If Format(SomaDataHora(DataHoraIni, HorasFalta, 1), "yyyy-MM-dd HH:mm") <= Format(rs.Rows(c)("DataFim"), "yyyy-MM-dd HH:mm") Then
                            HorasFalta = SomaHoras(HorasFalta, rs.Rows(c)("Horas"), -1)
                            temFaltaJustificada = True
                            Exit For
                        Else
                            temFaltaJustificada = False
                        End If
                    End If
                End If
            End If
        Next
        rs.Clear()
Sair:
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", (Now & " TemFaltaJustificada() " & Err.Description))
        Else
            MsgBox(Err.Description)
        End If
        ' After an error is logged, the function returns whatever value the result held when the
        ' error happened.
        Resume Sair
    End Function

End Module
