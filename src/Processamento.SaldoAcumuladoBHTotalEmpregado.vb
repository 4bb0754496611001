' Computes one employee's bank-hours balance for the current year and returns it as H:MM text. It
' builds a single nested SQL statement from string-built subqueries: a January opening balance
' from manual records, monthly acquired extras, monthly absences charged to the bank, and monthly
' paid minutes. Each is pivoted into month columns, and the pivots are joined on employee and
' year. The final query combines these into a Saldo column, which an outer query formats and
' FastExecScalar runs. strSql and strSql2 are reused, so each value is embedded into a larger
' string before the variable is overwritten.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports WelnoLia.LordaVex.Ficheiros
Imports VB = Microsoft.VisualBasic

Partial Module Processamento
    ''' <summary>
    ''' Any runtime error jumps to ErrorHandler, which reaches End Function without assigning a
    ''' result, so the caller gets Nothing instead of an exception.
    ''' </summary>
    Function SaldoAcumuladoBHTotalEmpregado(ByVal lngNumeroEmpregado As Long, ByVal dtDataInicioProcessamento As Date, ByVal dtData As Date) As String
        ' Calcular saldo acumulado de extras de um empregado usando calculo de saldo anterior e gozadas anteriores
        ' um processamento muito detalhado mas muito mais rapido

        On Error GoTo ErrorHandler
        Dim dtbAuxiliar As New DataTable
        Dim dtbExtrasMes As New DataTable
        Dim dtbExtrasAno As New DataTable
        Dim i As Integer
        Dim strSql As String
        Dim strSql2 As String
        Dim strCodigoExtras As String
        Dim strExtrasMes As String
        Dim strTodasExtras As String
        Dim strTodasAdquiridas As String
        Dim strTotalMinutosAnosAnteriores As String
        Dim strCodigoExtrasAno As String
        Dim strTodasInfo As String
        Dim strTodasGozadas As String
        Dim strCodigoAdquiridas As String
        Dim strMinutosPagosAno As String
        Dim strMinutosPagos As String
        Dim strMinutosPagosSel As String
        Dim strMinutosPagosBH As String

        Dim intFiltroJustificacaoBH As Integer
        Dim intMesFinal As Integer
        Dim strAux As String
        Dim intNumeros As Integer

        Dim strPontoAspas As String
        Dim strNome As String

        strTodasInfo = ""
        strAux = ""
        strMinutosPagosBH = ""
        strExtrasMes = ""
        strCodigoExtrasAno = ""
        strMinutosPagosAno = ""
        strTodasGozadas = ""
        strMinutosPagos = ""

        ' This is the justification code with Filtro -1 and Valor 0. The final WHERE compares both
        ' the opening record's JustificacaoExtra and the taken rows' CompensacaoG against it.
        intFiltroJustificacaoBH = LerCampoTabela("JustificacaoExtras", "JustificacaoExtra", "JustificacaoExtras.Filtro = -1 And JustificacaoExtras.Valor = 0", 2)

        ' totais de minutos na tabela de HorasEmpregado com TipoHora = <> 1 e Minutos (ou Dias)
        ' todas as justificações 
        ' agrupar por NumeroEmpregado
        strSql = "SELECT HorasEmpregado.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Max(Case When HorasEmpregado.TipoHora In(10, 6) Then HorasEmpregado.CodigoExtra End) AS CodigoExtra, HorasEmpregado.Ano, Sum(Case When HorasEmpregado.TipoHora=10 Then HorasEmpregado.Minutos End) AS TotalMinutosAno"
        strSql = strSql & " FROM Pessoal INNER JOIN HorasEmpregado ON Pessoal.NumeroEmpregado = HorasEmpregado.NumeroEmpregado "
        strSql = strSql & " WHERE ((HorasEmpregado.NumeroEmpregado)>=1) AND (HorasEmpregado.TipoHora In(2, 10, 6)) "
        ' When dtDataInicioProcessamento is Date.MinValue, no range is added and dtData is
        ' ignored. Otherwise both ends are inclusive and are compared as yyyy-MM-dd string
        ' literals.
        strSql = strSql & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")
        strSql = strSql & " Group By HorasEmpregado.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Ano"

        strSql2 = "SELECT * FROM ( SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.CodigoExtra, HorasEmpregado.Ano, "
        ' Minutes are multiplied by Sinal, so a row with Sinal -1 subtracts its minutes from the
        ' month total.
        strSql2 = strSql2 & " Sum(Case When HorasEmpregado.TipoHora=10 Then HorasEmpregado.Minutos*HorasEmpregado.Sinal End) AS TotalMinutos, Min(FixaMeses.Mes) As Mes"
        strSql2 = strSql2 & " FROM HorasEmpregado RIGHT JOIN FixaMeses ON HorasEmpregado.Mes = FixaMeses.Mes "
        strSql2 = strSql2 & " Where HorasEmpregado.NumeroEmpregado >= 1 And HorasEmpregado.TipoHora=10 "
        strSql2 = strSql2 & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")
        strSql2 = strSql2 & " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.CodigoExtra, HorasEmpregado.Ano, HorasEmpregado.Mes) As H "
        ' The inner query gives one row per employee, code, year and month. The pivot turns Mes
        ' into columns [1] to [13], so each cell holds that month's signed total.
        strSql2 = strSql2 & " PIVOT (Min(TotalMinutos) FOR Mes In ([1],[2],[3],[4],[5],[6],[7],[8],[9],[10],[11],[12],[13]) ) As R"

        strTotalMinutosAnosAnteriores = "Select qryRegistoManualHorasPagasSub1.NumeroEmpregado, qryRegistoManualHorasPagasSub1.Nome, qryRegistoManualHorasPagasSub1.CentroCusto, qryRegistoManualHorasPagasSub1.CodigoExtra, qryRegistoManualHorasPagasSub1.Ano, qryRegistoManualHorasPagasSub1.TotalMinutosAno, [1],[2],[3],[4],[5],[6],[7],[8],[9],[10],[11],[12],[13] "
        ' The pivot is right-joined onto the yearly totals by employee and year only, so every
        ' employee-year from the totals query is kept even without monthly rows.
        strTotalMinutosAnosAnteriores = strTotalMinutosAnosAnteriores & " FROM (" & strSql2 & ") As qryRegistoManualHorasPagasSub2 RIGHT JOIN (" & strSql & ") As qryRegistoManualHorasPagasSub1 ON qryRegistoManualHorasPagasSub1.NumeroEmpregado = qryRegistoManualHorasPagasSub2.NumeroEmpregado"
        strTotalMinutosAnosAnteriores = strTotalMinutosAnosAnteriores & " And qryRegistoManualHorasPagasSub1.Ano = qryRegistoManualHorasPagasSub2.Ano "
        ' Only employee-years whose extra code equals the bank-hours code linked to the Filtro -1,
        ' Valor 0 justification remain. This result later supplies the paid minutes.
        strTotalMinutosAnosAnteriores = strTotalMinutosAnosAnteriores & " Where qryRegistoManualHorasPagasSub1.CodigoExtra=(Select Top 1 EspecialidadesEscaloes.CodigoBancoHoras From EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.CodigoBancoHoras Is Null And EspecialidadesEscaloes.Compensacao=(Select JustificacaoExtras.JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Valor = 0 And JustificacaoExtras.Filtro=-1))"

        ' seleccionar horas registadas manualmente no ano
        strSql = "SELECT HorasEmpregado.NumeroEmpregado, Pessoal.Nome AS Nome, Pessoal.CentroCusto, HorasEmpregado.Ano, HorasEmpregado.Mes, HorasEmpregado.Data, HorasEmpregado.Horas AS Horas, HorasEmpregado.TipoHora, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra, HorasEmpregado.CodigoFalta, HorasEmpregado.Sinal, (case When Pessoal.CodigoVencimento Is Null Then 1 Else (Select VencimentosHora.Valor From VencimentosHora Where VencimentosHora.CodigoVencimento=Pessoal.CodigoVencimento) End) As ValorHora"
        strSql = strSql & " FROM Pessoal INNER JOIN HorasEmpregado ON Pessoal.NumeroEmpregado = HorasEmpregado.NumeroEmpregado"
        strSql = strSql & " WHERE HorasEmpregado.NumeroEmpregado>=1 AND HorasEmpregado.TipoHora=6"
        strSql = strSql & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")

        ' buscar extras adquiridas ou com justificação de Isento de Banco de Horas
        strSql2 = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Case When HorasEmpregado.TipoHora=6 And Month(HorasEmpregado.Data)=1 then 0 else Cast(HorasEmpregado.Minutos * IsNull(EspecialidadesEscaloes.PercentagemBH,1) As Int) End As Minutos, HorasEmpregado.TipoHora, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra, HorasEmpregado.CodigoFalta, HorasEmpregado.UnidadeTempo, HorasEmpregado.Ano, HorasEmpregado.Mes"
        strSql2 = strSql2 & " FROM JustificacaoExtras RIGHT JOIN (EspecialidadesEscaloes RIGHT JOIN HorasEmpregado ON EspecialidadesEscaloes.Escalao = HorasEmpregado.CodigoExtra) ON JustificacaoExtras.JustificacaoExtra = HorasEmpregado.JustificacaoExtra"
        ' Type 2 and 3 hours count when their level's Compensacao matches the Filtro -1
        ' justification, and their justification has Valor 0 or is absent. The first branch
        ' requires a justification; the second requires ControloExtras = 1.
        strSql2 = strSql2 & " WHERE HorasEmpregado.NumeroEmpregado>=1 AND ((HorasEmpregado.TipoHora=6 And Month(HorasEmpregado.Data)=1) Or (((HorasEmpregado.TipoHora) In (2,3)) AND (Not (HorasEmpregado.JustificacaoExtra) Is Null) AND ((EspecialidadesEscaloes.Compensacao)=(Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)) "
        strSql2 = strSql2 & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")
        strSql2 = strSql2 & " AND ( (Case When HorasEmpregado.JustificacaoExtra Is Null Then 0 Else JustificacaoExtras.Valor End ) = 0)) OR (((HorasEmpregado.NumeroEmpregado)>=1) AND ((HorasEmpregado.TipoHora) In (2,3)) AND ((EspecialidadesEscaloes.Compensacao)=(Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)) "
        strSql2 = strSql2 & " AND ((Case When HorasEmpregado.JustificacaoExtra Is Null Then 0 Else JustificacaoExtras.Valor End ) =0 ) AND ((EspecialidadesEscaloes.ControloExtras)=1)))"

        ' horas compensadas manualmente
        strCodigoAdquiridas = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Ano, HorasEmpregado.TipoHora, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra, Cast(Sum(HorasEmpregado.Minutos * IsNull(EspecialidadesEscaloes.PercentagemBH,1)) As Int) AS TotalMinutosAno"
        strCodigoAdquiridas = strCodigoAdquiridas & " FROM JustificacaoExtras RIGHT JOIN (EspecialidadesEscaloes INNER JOIN HorasEmpregado ON EspecialidadesEscaloes.Escalao = HorasEmpregado.CodigoExtra) ON JustificacaoExtras.JustificacaoExtra = HorasEmpregado.JustificacaoExtra "
        strCodigoAdquiridas = strCodigoAdquiridas & " WHERE (((HorasEmpregado.NumeroEmpregado)>=1) AND ((HorasEmpregado.TipoHora) In (2,3)) AND (Not (HorasEmpregado.JustificacaoExtra) Is Null) AND ((EspecialidadesEscaloes.Compensacao)=(Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)) "
        strCodigoAdquiridas = strCodigoAdquiridas & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")
        strCodigoAdquiridas = strCodigoAdquiridas & " AND ( (Case When HorasEmpregado.JustificacaoExtra Is Null Then 0 Else JustificacaoExtras.Valor End ) = 0)) OR (((HorasEmpregado.NumeroEmpregado)>=1) AND ((HorasEmpregado.TipoHora) In (2,3)) AND ((EspecialidadesEscaloes.Compensacao)=(Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)) "
        strCodigoAdquiridas = strCodigoAdquiridas & " AND ((Case When HorasEmpregado.JustificacaoExtra Is Null Then 0 Else JustificacaoExtras.Valor End ) =0 ) AND ((EspecialidadesEscaloes.ControloExtras)=1))"
        ' Totals are split by type, code and justification. The correlated subquery in
        ' strTodasAdquiridas adds them back into one yearly figure per employee and year.
        strCodigoAdquiridas = strCodigoAdquiridas & " Group By HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Ano, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra"

        ' Acquired minutes are pivoted into month columns [1] to [13]. TotalMinutosAnoA carries
        ' the yearly total from strCodigoAdquiridas for the same employee and year.
        strTodasAdquiridas = "SELECT * FROM (Select qryControloExtrasSub.NumeroEmpregado As NumeroA, qryControloExtrasSub.Ano AS AnoA,"
        strTodasAdquiridas = strTodasAdquiridas & " (Select Sum(qryTotalExtrasAnoBH.TotalMinutosAno) As TotalMinutosAno From (" & strCodigoAdquiridas & ") As qryTotalExtrasAnoBH Where qryTotalExtrasAnoBH.NumeroEmpregado=qryControloExtrasSub.NumeroEmpregado And qryTotalExtrasAnoBH.Ano=qryControloExtrasSub.Ano) As TotalMinutosAnoA, Sum(qryControloExtrasSub.Minutos) AS TotalMinutosMes, qryControloExtrasSub.Mes "
        strTodasAdquiridas = strTodasAdquiridas & " FROM (" & strSql2 & ") As qryControloExtrasSub"
        ' Grouping by Data yields one row per day, and the pivot's Sum adds the days of each
        ' month. For example, 60 minutes on 3 March and 90 on 17 March give column [3] = 150.
        strTodasAdquiridas = strTodasAdquiridas & " Group By qryControloExtrasSub.NumeroEmpregado, qryControloExtrasSub.Data, qryControloExtrasSub.Ano, qryControloExtrasSub.Mes) As E "
        strTodasAdquiridas = strTodasAdquiridas & " PIVOT (Sum(TotalMinutosMes) FOR Mes In ([1],[2],[3],[4],[5],[6],[7],[8],[9],[10],[11],[12],[13]) ) As Adquiridas"

        ' buscar extras gozadas usando os códigos de falta com justificações de Isento de Banco de Horas
        strSql2 = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.Horas, HorasEmpregado.Minutos, HorasEmpregado.TipoHora, HorasEmpregado.CodigoFalta, HorasEmpregado.CodigoExtra, Faltas.Compensacao, HorasEmpregado.UnidadeTempo, HorasEmpregado.Ano, HorasEmpregado.Mes"
        strSql2 = strSql2 & " FROM Faltas RIGHT JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta"
        strSql2 = strSql2 & " WHERE (((HorasEmpregado.NumeroEmpregado)>=1) AND HorasEmpregado.TipoHora=1 And Faltas.Compensacao = (Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1) )"
        strSql2 = strSql2 & IIf(dtDataInicioProcessamento <> Date.MinValue, " And HorasEmpregado.Data>='" & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & "' And HorasEmpregado.Data<='" & Format(dtData, "yyyy-MM-dd") & "'", "")

        ' Absence codes whose UnidadeTempo is '1' contribute Dias instead of Minutos to this
        ' yearly total. No date range is applied here.
        strCodigoExtras = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Ano, HorasEmpregado.CodigoFalta, Faltas.Compensacao, Sum(Case When Faltas.UnidadeTempo='1' Then HorasEmpregado.Dias Else HorasEmpregado.Minutos End) As TotalAno"
        strCodigoExtras = strCodigoExtras & " FROM Faltas RIGHT JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta"
        strCodigoExtras = strCodigoExtras & " WHERE HorasEmpregado.CodigoFalta = Faltas.CodigoFalta And HorasEmpregado.NumeroEmpregado>=1 AND HorasEmpregado.TipoHora=1 And Faltas.Compensacao = (Select JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)"
        strCodigoExtras = strCodigoExtras & " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Ano, HorasEmpregado.CodigoFalta, Faltas.Compensacao"

        strTodasExtras = "SELECT * FROM (Select qryControloExtrasGozadasSub.NumeroEmpregado As NumeroG, qryControloExtrasGozadasSub.Ano AS AnoG, qryControloExtrasGozadasSub.codigoExtra as CodigoExtraG, qryControloExtrasGozadasSub.Compensacao As CompensacaoG, "
        ' Month numbers are multiplied by 100 so the taken columns are [100] to [1300]. This keeps
        ' them from clashing with the acquired [1] to [13] when both are selected with .* in the
        ' final query.
        strTodasExtras = strTodasExtras & " (Select Sum(qryTotalFaltasAnoBH.TotalAno) As TotalMinutosAno From (" & strCodigoExtras & ") As qryTotalFaltasAnoBH Where qryTotalFaltasAnoBH.NumeroEmpregado=qryControloExtrasGozadasSub.NumeroEmpregado And qryTotalFaltasAnoBH.Ano=qryControloExtrasGozadasSub.Ano) As TotalMinutosAnoG, Sum(qryControloExtrasGozadasSub.Minutos) AS TotalMinutosMes, qryControloExtrasGozadasSub.Mes * 100 As Mes"
        strTodasExtras = strTodasExtras & " FROM (" & strSql2 & ") As qryControloExtrasGozadasSub"
        ' As with the acquired pivot, rows are grouped per day and then summed per month column.
        strTodasExtras = strTodasExtras & " Group By qryControloExtrasGozadasSub.NumeroEmpregado, qryControloExtrasGozadasSub.Data, qryControloExtrasGozadasSub.Ano, qryControloExtrasGozadasSub.codigoExtra, qryControloExtrasGozadasSub.Compensacao, qryControloExtrasGozadasSub.Mes) As E "
        strTodasExtras = strTodasExtras & " PIVOT (Sum(TotalMinutosMes) FOR Mes In ([100],[200],[300],[400],[500],[600],[700],[800],[900],[1000],[1100],[1200],[1300]) ) As Gozadas"

        ' Uses 13 month columns only when FixaMeses contains month 13; otherwise it uses 12.
        intMesFinal = IIf(LerCampoTabela("FixaMeses", "Mes", "Mes=13", 0) = 13, 13, 12)
        For i = 1 To intMesFinal
            ' strTodasGozadas is empty here, so each month adds its IsNull term. With 12 months,
            ' strCodigoExtrasAno becomes
            ' "(IsNull(qryControloExtras.[1],0)+…+IsNull(qryControloExtras.[12],0)". The taken and
            ' paid sums are built the same way over [100]…[1200] and the paid month columns.
            If strTodasGozadas = "" Or InStr(strTodasGozadas, "(" & CStr(i)) <> 0 Or InStr(strTodasGozadas, "," & CStr(i)) <> 0 Then
                strCodigoExtrasAno = strCodigoExtrasAno & IIf(strCodigoExtrasAno = "", "(", "+") & "IsNull(qryControloExtras.[" & i & "],0)"
                strExtrasMes = strExtrasMes & IIf(strExtrasMes = "", "(", "+") & "IsNull([" & (i * 100) & "],0)"
                strMinutosPagosAno = strMinutosPagosAno & IIf(strMinutosPagosAno = "", "(", "+") & "IsNull(Cast(qryRegistoManualHorasPagasBH.[" & i & "] As Int),0)"
            Else
                strCodigoExtrasAno = strCodigoExtrasAno & IIf(strCodigoExtrasAno = "", "(", "+") & "0"
                strExtrasMes = strExtrasMes & IIf(strExtrasMes = "", "(", "+") & "0"
                strMinutosPagosAno = strMinutosPagosAno & IIf(strMinutosPagosAno = "", "(", "+") & "0"
            End If
        Next

        ' Closes the parentheses opened by the first term, making each string a complete sum
        ' expression.
        strCodigoExtrasAno = strCodigoExtrasAno & ")"
        strExtrasMes = strExtrasMes & ")"
        strMinutosPagosAno = strMinutosPagosAno & ")"

        strPontoAspas = "'"

        ' Yields "code-description". When CentroCusto is null, the Case returns NULL, so the
        ' concatenation, and therefore the column, is null.
        strNome = " qryControloExtrasAnteriores.CentroCusto + Case When Not qryControloExtrasAnteriores.CentroCusto Is Null Then '-' + (Select Descricao From CentroCusto Where CentroCusto= qryControloExtrasAnteriores.CentroCusto ) End As [Centro Custo],"

        strTodasInfo = "SELECT qryControloExtrasAnteriores.NumeroEmpregado As [Núm], qryControloExtrasAnteriores.Nome," & strNome
        strTodasInfo = strTodasInfo & " qryControloExtrasAnteriores.Ano, qryControloExtrasAnteriores.Horas AS Inicial, qryControloExtrasAnteriores.Sinal As SinalA, qryControloExtras.*, qryControloExtrasGozadas.*,"
        strTodasInfo = strTodasInfo & strMinutosPagosAno & " As MinutosPagosAno, "
        ' Horas is converted to minutes from the 1899-12-30 base and given a negative sign when
        ' Sinal is -1. Acquired minutes are then added, and taken and paid minutes subtracted.
        ' Example: Horas 1899-12-30 10:30 gives 630; Sinal 1, acquired 240, taken 120, paid 60
        ' give Saldo 690.
        strTodasInfo = strTodasInfo & " (abs(DateDiff(minute ,'1899-12-30',qryControloExtrasAnteriores.Horas)) * Case When qryControloExtrasAnteriores.Sinal = -1 then -1 else 1 end + " & strCodigoExtrasAno & " - " & strExtrasMes & " - " & strMinutosPagosAno & ") As Saldo,"
        strTodasInfo = strTodasInfo & " qryControloExtrasAnteriores.ValorHora"
        ' Join order: opening balance right-joined to acquired, then taken left-joined, with paid
        ' minutes right-joined around the whole set. All joins match on employee and year.
        strTodasInfo = strTodasInfo & " FROM (" & strTotalMinutosAnosAnteriores & ") As qryRegistoManualHorasPagasBH RIGHT JOIN ((("
        strTodasInfo = strTodasInfo & strSql & ") As qryControloExtrasAnteriores RIGHT JOIN (" & strTodasAdquiridas & ") As qryControloExtras ON (qryControloExtrasAnteriores.NumeroEmpregado = qryControloExtras.NumeroA) AND (qryControloExtrasAnteriores.Ano = qryControloExtras.AnoA))"
        strTodasInfo = strTodasInfo & " LEFT JOIN (" & strTodasExtras & ") As qryControloExtrasGozadas ON (qryControloExtrasAnteriores.NumeroEmpregado = qryControloExtrasGozadas.NumeroG) AND (qryControloExtrasAnteriores.Ano = qryControloExtrasGozadas.AnoG)) ON (qryRegistoManualHorasPagasBH.Ano = qryControloExtrasAnteriores.Ano) AND (qryRegistoManualHorasPagasBH.NumeroEmpregado = qryControloExtrasAnteriores.NumeroEmpregado)"
        strTodasInfo = strTodasInfo & " WHERE "

        ' These conditions test columns of qryControloExtrasAnteriores. Acquired rows without a
        ' January opening record of this justification therefore drop out despite the RIGHT JOIN.
        ' Rows with no taken data pass through the NumeroG Is Null test.
        strTodasInfo = strTodasInfo & " qryControloExtrasAnteriores.JustificacaoExtra = " & CStr(intFiltroJustificacaoBH)
        strTodasInfo = strTodasInfo & " And qryControloExtrasAnteriores.Mes=1"
        strTodasInfo = strTodasInfo & " And (qryControloExtrasGozadas.CompensacaoG = " & CStr(intFiltroJustificacaoBH) & " Or qryControloExtrasGozadas.NumeroG Is Null )"
        strMinutosPagosSel = strTodasInfo
        strTodasInfo = strTodasInfo & " And qryControloExtrasAnteriores.NumeroEmpregado=" & CStr(lngNumeroEmpregado)
        ' The year comes from the system clock, not from dtData, so only current-year rows are
        ' summed.
        strTodasInfo = strTodasInfo & " And qryControloExtrasAnteriores.Ano=" & CStr(Year(Now()))
        strMinutosPagosSel = strMinutosPagosSel & " And qryControloExtrasAnteriores.NumeroEmpregado=" & CStr(lngNumeroEmpregado)
        strMinutosPagosBH = strTodasInfo

        intNumeros = 4
        ' Example: Saldo -690 gives Abs 690, 690/60 = 11 and 690%60 = 30. The hours are padded
        ' with non-breaking spaces and cut to four characters, giving "  11:30". The sign is
        ' dropped, and a null Saldo gives five spaces.
        strAux = "SELECT Case When [Saldo] Is Null Then '     ' Else Right('" & ChrW(160) & ChrW(160) & "' + RTrim(Cast(Abs([Saldo])/60 As Char))," & CStr(intNumeros) & ") + ':' + Right('0' + RTrim(Cast(Abs([Saldo])%60 As Char)),2) End As Saldo"
        strAux = strAux & " FROM (" & strTodasInfo & ") As ControloExtras"

        ' Concatenating with "" turns a Nothing result into an empty string.
        Return FastExecScalar(strAux) & ""
ErrorHandler:
    End Function


End Module
