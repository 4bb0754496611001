Imports WelnoLia.LordaVex.DAL.OLEDB
Imports CadastrosWS
Imports System.Net

Namespace LordaVex
Public Module FuncoesWeb

    Public Const OBJ_PESSOAL = 40

    ''' <summary>
    ''' TipoData value that CriaObjecto passes to RegistaDataObjecto, so each object's creation
    ''' timestamp lands in ObjectosDatas under this type.
    ''' </summary>
    Public Const DATA_CRIACAO = 0

    Private Declare Function GetComputerNameA Lib "kernel32" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Returns the elapsed time between the two dates as a clock time on dtData2's calendar day.
    ''' For example, 2010-01-01 08:00 to 2010-01-01 17:30 gives a span of 09:30:00, which is placed
    ''' on the first ten characters of dtData2's text. The last eight characters of the TimeSpan
    ''' text are used, so whole days and the minus sign are dropped. A span carrying fractions of a
    ''' second does not yield hh:mm:ss, so conversion fails and the default Date is returned.
    ''' </summary>
    Public Function DateTimeDif(ByVal dtData1 As Date, ByVal dtData2 As Date) As Date
        Dim dtIntervalo As TimeSpan
        dtIntervalo = (DirectCast(dtData2 - dtData1, TimeSpan))
        On Error GoTo ErrorHandler
        ' Right(…, 8) keeps only "hh:mm:ss"; "1.02:00:00" becomes "02:00:00", losing the day.
        Dim strSTR As String = Microsoft.VisualBasic.Right(dtIntervalo.ToString, 8)
        Dim strDData As String = Microsoft.VisualBasic.Left(dtData2.ToString, 10)

        ' The date part comes from dtData2.ToString, so the string handed to CDate follows the
        ' current culture's date layout.
        DateTimeDif = CDate("#" & strDData & " " & strSTR & "#")
        Exit Function
ErrorHandler:
    End Function
    ''' <summary>
    ''' Returns the hh:mm:ss of the span between the two dates as an offset from the 1899-12-30
    ''' midnight base, the form strSomaHoras turns into "h:mm". For example, 08:00 to 17:30 yields
    ''' 1899-12-30 09:30, which strSomaHoras prints as "9:30". As in DateTimeDif, days and sign are
    ''' cut off. Any conversion error is shown in a message box, and the default Date is returned.
    ''' </summary>
    Public Function DateTimeDif2(ByVal dtData1 As Date, ByVal dtData2 As Date) As Date
        Dim dtIntervalo As TimeSpan
        Dim strZero As String
        dtIntervalo = (DirectCast(dtData2 - dtData1, TimeSpan))
        strZero = "1899-12-30 " & CDate(#12:00:00 AM#)
        On Error GoTo ErrorHandler
        Dim strSTR As String = Microsoft.VisualBasic.Right(dtIntervalo.ToString, 8)
        Dim dtTime As Date = CDate("1899-12-30 " & strSTR)
        Dim strDData As String = Microsoft.VisualBasic.Left(dtData1.ToString, 10)
        Dim dtData As Date = CDate(strDData & " " & strSTR)

        Dim dt2 As Date = CDate(strDData & " " & CDate(#12:00:00 AM#))
        ' SomaDataHora adds only the hour, minute and second parts of dtData to the base, so the
        ' date part built above does not reach the result.
        DateTimeDif2 = SomaDataHora(CDate(strZero), dtData, 1)
        Exit Function
ErrorHandler:
        Call MsgBox("Função DateTimeDif2" & vbCr & Err.Description, vbCritical)
    End Function


    ''' <summary>
    ''' Returns the magnitude of dtData1 - dtData2 as a time of day and reports the direction
    ''' through intSinal. For example, 08:00 minus 09:15 gives "-01:15:00", which is cut to
    ''' "01:15:00", and intSinal is set to -1. A non-negative span sets intSinal to 1.
    ''' </summary>
    Public Function TimeDif(ByVal dtData1 As Date, ByVal dtData2 As Date, ByRef intSinal As Integer) As Date
        Dim dtIntervalo As TimeSpan
        dtIntervalo = (DirectCast(dtData1 - dtData2, TimeSpan))
        On Error GoTo ErrorHandler
        Dim strSTR As String = Microsoft.VisualBasic.Right(dtIntervalo.ToString, 8)
        ' The sign is read from the TimeSpan text before Right() strips it, which is the only
        ' place the direction survives.
        intSinal = IIf(Microsoft.VisualBasic.Left(dtIntervalo.ToString, 1) = "-", -1, 1)
        TimeDif = CDate("#" & strSTR & "#")
        Exit Function
ErrorHandler:
    End Function

    '8-9-2010
    Public Function SomaDataHora(ByVal dtData1 As Date, ByVal dtData2 As Date, ByVal Operador As Integer) As Date
        Dim dtIntervalo As TimeSpan
        Dim Hours, Minutes, Seconds As Integer
        dtIntervalo = (DirectCast(dtData1 - dtData2, TimeSpan))
        On Error GoTo ErrorHandler
        Hours = DateAndTime.Hour(dtData2) * Operador
        Minutes = DateAndTime.Minute(dtData2) * Operador
        Seconds = DateAndTime.Second(dtData2) * Operador
        Dim dtSoma As Date
        ' Hours, minutes and seconds are added in three separate DateAdd steps, so each component
        ' can overflow into the next unit on its own.
        dtSoma = DateAdd(DateInterval.Hour, Hours, dtData1)
        dtSoma = DateAdd(DateInterval.Minute, Minutes, dtSoma)
        dtSoma = DateAdd(DateInterval.Second, Seconds, dtSoma)
        SomaDataHora = dtSoma
        Exit Function
ErrorHandler:
        Exit Function
    End Function

    ''' <summary>
    ''' Same arithmetic as SomaDataHora but refuses subtraction that would go below dtHora1. It
    ''' returns Nothing (the default Date) when Operador is -1 and dtHora1 is earlier than dtHora2,
    ''' and also on any error.
    ''' </summary>
    Public Function SomaHoras(ByVal dtHora1 As Date, ByVal dtHora2 As Date, ByVal Operador As Integer) As Date
        On Error GoTo ErrorHandler
        Dim Hours, Minutes, Seconds As Integer
        SomaHoras = Nothing
        ' Guard compares whole Date values, including the date part, not just the clock times.
        If Operador = -1 And dtHora1 < dtHora2 Then Exit Function
        Hours = DateAndTime.Hour(dtHora2) * Operador
        Minutes = DateAndTime.Minute(dtHora2) * Operador
        Seconds = DateAndTime.Second(dtHora2) * Operador

        SomaHoras = DateAdd(DateInterval.Hour, Hours, dtHora1)
        SomaHoras = DateAdd(DateInterval.Minute, Minutes, SomaHoras)
        SomaHoras = DateAdd(DateInterval.Second, Seconds, SomaHoras)
        Exit Function
ErrorHandler:
        Exit Function
    End Function

    '23-3-2009
    'Coloca hora no formado h:mm
    'exemplo 1:05
    Public Function strSomaHoras(ByVal Horas As Date) As String
        Dim dttp As Date
        dttp = CDate("1899-12-30 " & CDate(#12:00:00 AM#))
        Dim IncHoras As Date
        IncHoras = Horas
        Dim Negativo As Date
        ' dttp + (dttp - Horas) reflects a negative offset to the same distance after the base, so
        ' the hour and minute calculations below can treat both signs alike.
        If Horas < dttp Then IncHoras = dttp.Add(dttp - Horas) : Negativo = IncHoras
        Dim Mnt As String
        Dim Hr As String
        Mnt = ""
        strSomaHoras = ""
        ' Minutes are padded to two digits by hand, because CStr(Minute) gives "5" rather than
        ' "05".
        If DateAndTime.Minute(IncHoras) < 10 Then
            Mnt = "0"
        Else
            Mnt = ""
        End If

        If Horas < dttp Then
            strSomaHoras = (DateDiff("h", dttp, Negativo) & ":" & Mnt & CStr(DateAndTime.Minute(IncHoras)))
            strSomaHoras = "-" & strSomaHoras
        ElseIf Horas <> CDate(#12:00:00 AM#) Then
            strSomaHoras = (DateDiff("h", dttp, IncHoras) & ":" & Mnt & CStr(DateAndTime.Minute(IncHoras)))
        End If
        Return (strSomaHoras)
    End Function
    ''' <summary>
    ''' Returns the duration from start to end. When the two dates are more than one calendar day
    ''' apart, only the end's clock time is kept: it is placed on the start day, or the day after if
    ''' it falls before the start, so the result stays under 24 h. For example, 2010-01-01 22:00 to
    ''' 2010-01-05 06:30 is treated as 22:00 to 06:30 the next day, giving 8:30. If start is not
    ''' before the end, the default Date is returned.
    ''' </summary>
    Public Function NumeroHoras(ByVal dtDataHoraInicio As Date, ByVal dtDataHoraFim As Date) As Date
        Dim TmpHora, HoraZero, tmpHoras As Date
        Dim Horas As Integer
        Dim Minutos As Double
        Minutos = Nothing
        tmpHoras = Nothing
        TmpHora = dtDataHoraFim


        If DateAndTime.DateDiff(DateInterval.Day, dtDataHoraInicio, dtDataHoraFim) > 1 Then
            ' The rebuilt value is text assigned to a Date, so it is parsed by the current
            ' culture, which must read dd-MM-yyyy.
            TmpHora = CStr(Format(dtDataHoraInicio, "dd-MM-yyyy")) & " " & CStr(Format(dtDataHoraFim, "HH:mm"))
            If TmpHora < dtDataHoraInicio Then
                TmpHora = DateAdd(DateInterval.Day, 1, TmpHora)
            End If
        End If
        If dtDataHoraInicio < TmpHora Then
            Minutos = DateDiff(DateInterval.Minute, dtDataHoraInicio, TmpHora)

            Horas = Int(Minutos / 60)
            ' Only reachable when the dates are at most one calendar day apart, such as 26 h. In
            ' that case the minutes are added to the 1899-12-30 base instead, since a plain time
            ' literal cannot hold more than 23 hours.
            If Horas > 23 Then
                HoraZero = CDate("1899-12-30 " & CDate(#12:00:00 AM#))
                tmpHoras = DateAdd(DateInterval.Minute, Minutos, HoraZero)
                Return tmpHoras
            Else
                ' Under 24 h the result is a time-only value built from "#h:m#". For example, 510
                ' minutes gives "#8:30#".
                Return CDate("#" & CStr(Int(Minutos / 60)) & ":" & CStr(Int(Minutos Mod 60)) & "#")
            End If

        End If
        Return tmpHoras
    End Function
    'espera direfença
    Public Function NumeroHoras2(ByVal dtDataHoraInicio As Date, ByVal dtDataHoraFim As Date) As Date
        Dim TmpHora, HoraZero, tmpHoras As Date
        Dim Horas As Integer
        Dim Minutos As Double
        Minutos = Nothing
        tmpHoras = Nothing
        TmpHora = dtDataHoraFim

        If DateAndTime.DateDiff(DateInterval.Day, dtDataHoraInicio, dtDataHoraFim) > 1 Then
            TmpHora = CStr(Format(dtDataHoraInicio, "dd-MM-yyyy")) & " " & CStr(Format(dtDataHoraFim, "HH:mm"))
            If TmpHora < dtDataHoraInicio Then
                TmpHora = DateAdd(DateInterval.Day, 1, TmpHora)
            End If
        End If
        If dtDataHoraInicio < TmpHora Then
            Minutos = DateDiff(DateInterval.Minute, dtDataHoraInicio, TmpHora)
            Horas = Int(Minutos / 60)
            HoraZero = CDate("1899-12-30 " & CDate(#12:00:00 AM#))
            tmpHoras = DateAdd(DateInterval.Minute, Minutos, HoraZero)
        End If
        Return tmpHoras
    End Function


    ''' <summary>
    ''' Adds the clock time of the second fixed tick value to the first through SomaHoras, so the
    ''' result depends only on those two constants; errors leave the default Date.
    ''' </summary>
    Public Function DateTimeSum2() As Date
        On Error GoTo ErrorHandler
        Dim d()
        Dim d1 As New Date(635559588000000000)
        Dim d2 As New Date(635559984000000000)
        DateTimeSum2 = SomaHoras(d1, d2, 1)
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Uses the DNS host name of the local machine; EliminarPontosRepetidos writes it into its
    ''' action log entry.
    ''' </summary>
    Public Function NomeComputador() As String
        Dim strNome As String

        strNome = Dns.GetHostName

        Return strNome
    End Function

    ''' <summary>
    ''' Reads the first column of the first row of sisConfiguracaoGeral; both an empty table and any
    ''' exception yield "".
    ''' </summary>
    Public Function NomeEmpresa() As String
        Dim strSQL, Nome As String
        Dim rsTemp As DataTable

        Nome = ""
        rsTemp = New DataTable

        Try
            strSQL = "SELECT NomeEmpresa FROM sisConfiguracaoGeral"
            rsTemp = LigacaoFastOLEDB.FastExecReader(strSQL)

            If rsTemp.Rows.Count = 0 Then
                Nome = ""
            Else
                Nome = rsTemp.Rows(0)(0)
            End If

        Catch ex As Exception

        End Try

        NomeEmpresa = Nome
    End Function

    'Ler campo de tabela
    'Condição só com o campos Where
    Public Function LerCampoTabela(ByVal Tabela As String, ByVal Campo As String, ByVal Condicao As String, ByVal ValorDefeito As Object) As Object
        Dim strSQL As String
        Dim StrRet As String
        Dim rsTemp As New DataTable

        StrRet = ""
        rsTemp = New DataTable

        On Error GoTo ErrorHandler
        strSQL = "SELECT " & Campo & " FROM " & Tabela
        If Condicao <> "" Then
            strSQL = strSQL & " Where " & Condicao
        End If

        rsTemp = LigacaoFastOLEDB.FastExecReader(strSQL)
        If (rsTemp.Rows.Count = 0) Then
            StrRet = ValorDefeito
        Else
            ' Only the first returned row is read; any further matches are ignored.
            StrRet = CStr(IIf(IsDBNull(rsTemp.Rows(0)(0)), ValorDefeito, rsTemp.Rows(0)(0)))
        End If
        rsTemp.Clear()
        ' Return exits before the label, so only a failure reaches the logging below.
        Return StrRet
ErrorHandler:
        GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " LerCampoTabela(" & strSQL & "), Erro: " & Err.Description)
    End Function

    '30-12-2009 RegistaPonto
    Public Function InserirRegistoPonto(ByVal lngNumeroEmpregado As Long, ByVal strDataHora As String, ByVal NumRelogio As Integer, ByVal IntFuncao As Integer) As String
        Dim strSQL As String
        Try

            ' DataHora and DataHoraHorario both start as the same raw text; quotes are doubled so
            ' the value stays inside the SQL literal.
            strSQL = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio, Funcao) VALUES (" _
                      & lngNumeroEmpregado & ", '" & Replace(Microsoft.VisualBasic.Left(strDataHora, 10), "'", "''") & "', " _
                       & "'" & Replace(strDataHora, "'", "''") & "', '" & Replace(strDataHora, "'", "''") & "', " & NumRelogio & ", " _
                        & IntFuncao & ")"
            LigacaoFastOLEDB.FastExecNonQuery(strSQL)

            strSQL = "INSERT INTO DiasProcEmpregado (NumeroEmpregado, Inicio) VALUES (" _
                           & lngNumeroEmpregado & ", '" & Replace(Microsoft.VisualBasic.Left(strDataHora, 10), "'", "''") & "')"
            LigacaoFastOLEDB.FastExecNonQuery(strSQL)


            ' DateValue parses strDataHora with the current culture, and the time part is
            ' discarded before OrdemEntrada runs.
            OrdemEntrada(lngNumeroEmpregado, lngNumeroEmpregado, DateValue(strDataHora), DateValue(strDataHora), 0, "")
            InserirRegistoPonto = "Ok"

        Catch ex As Exception
            InserirRegistoPonto = ex.Message
        End Try
    End Function


    '30-12-2009
    'devolve o numero correcto do empregado
    'com o numero do cartão
    'parametros entrada, nºempregado ou n cartão ponto
    'parametros saida, true - prox numero, false - p/  
    Public Function NumeroCartaoEmpregado(ByRef lngNumeroEmpregado As Long, ByVal blnVisitante As Boolean) As Boolean
        Dim rs1 As New DataTable
        Dim lngTmp As Long
        Dim intIndex As Integer
        Dim blnOK As Boolean = True
        lngTmp = lngNumeroEmpregado
        Dim strSQL As String

        strSQL = " SELECT ConversaoNumCartaoNumEmp.NumeroCartaoPonto,ConversaoNumCartaoNumEmp.NumeroEmpregado,ConversaoNumCartaoNumEmp.Visitante,ConversaoNumCartaoNumEmp.CodigoCartao FROM ConversaoNumCartaoNumEmp WHERE ConversaoNumCartaoNumEmp.NumeroEmpregado = " & lngNumeroEmpregado & " Or ConversaoNumCartaoNumEmp.NumeroCartaoPonto = " & lngNumeroEmpregado
        rs1 = LigacaoFastOLEDB.FastExecReader(strSQL)

        intIndex = 1
        While intIndex <= rs1.Rows.Count
            ' The lngNumeroEmpregado = lngTmp test lets only the first matching card row remap the
            ' number; later rows then go through the other branches.
            If lngNumeroEmpregado = rs1.Rows(intIndex - 1)(0) And lngNumeroEmpregado = lngTmp And rs1.Rows(intIndex - 1)(1) & "" <> "" Then
                lngNumeroEmpregado = rs1.Rows(intIndex - 1)(1)
                'PROCURA MAIS
            ElseIf rs1.Rows(intIndex - 1)(3) & "" <> "" Or lngTmp = rs1.Rows(intIndex - 1)(1) Then

            Else
                'PROCURA MAIS
                blnOK = False 'não é um numero valido
            End If
            If rs1.Rows(intIndex - 1)(2) Then blnVisitante = True
            intIndex = intIndex + 1
        End While

        ' Any successful remapping overrides a False set by other rows, so a resolved card always
        ' counts as valid.
        If lngNumeroEmpregado <> lngTmp Then blnOK = True
        Return blnOK
    End Function
    

    '16-12-2009
    'Conveter Cor Windows Rgb(System) para HTML 
    Public Function ConverterCorRGB(ByVal Valor As Long) As String
        Dim R, G, B As Byte
        B = CByte(Valor Mod 256)
        G = CByte(Int(Valor / 256) Mod 256)
        R = CByte(Int(Valor / 256 / 256) Mod 256)

        Return "#" & rshift(Hex(B), "0", 2) & rshift(Hex(G), "0", 2) & rshift(Hex(R), "0", 2)

    End Function
    '---------------------------------------------------------------------
    Public Function CriaFiltro(ByVal Filtro As Integer, ByVal strValores() As String) As String
        Dim strWhere As String
        Dim rs As New DataTable
        Dim rs1 As DataTable
        Dim strSQL As String
        Dim intCont As Integer
        Dim Numero As Integer
        Numero = 1
        rs1 = New DataTable
        strWhere = ""
        strSQL = "SELECT Parenteses1, OpcoesCampos.Descricao, OpcoesFiltrosLinhas.Campo, Tipo, Operador, FixaFiltrosOperadores.Descricao AS DescricaoOperador, Valor, Parenteses2, FixaFiltrosCondicoes.Conjuncao, Contador, ValorAnterior FROM OpcoesCampos INNER JOIN (FixaFiltrosOperadores INNER JOIN (FixaFiltrosCondicoes RIGHT JOIN OpcoesFiltrosLinhas ON FixaFiltrosCondicoes.Codigo = OpcoesFiltrosLinhas.Conjuncao) ON FixaFiltrosOperadores.Codigo = OpcoesFiltrosLinhas.Condicao) ON (OpcoesCampos.Campo = OpcoesFiltrosLinhas.Campo) AND (OpcoesCampos.Opcao = OpcoesFiltrosLinhas.Opcao)"
        Dim strSQl1 As String
        strSQl1 = strSQL & " WHERE OpcoesFiltrosLinhas.Filtro=" & Filtro & " ORDER BY Contador;"
        rs = LigacaoFastOLEDB.FastExecReader(strSQl1)
        strWhere = ""

        If (rs.Rows.Count = 0) Then Return strWhere
        Dim strAux As String
        Dim strValorAnt As String
        Dim Tmp As Object
        strAux = ""
        strValorAnt = ""
        intCont = 0
        Numero = 1
        While Numero <= rs.Rows.Count
            intCont += 1
            ' Lines whose Valor is "?" take their value from strValores at the line's 1-based
            ' position among all lines, not among "?" lines only. The caller's array must
            ' therefore have one slot per line, with index 0 unused.
            If rs.Rows(Numero - 1)("Valor") = "?" Then
                strValorAnt = strValores(Numero)
                ' "*" wildcards are turned into "%" before saving and quoting.
                strValorAnt = Replace(strValorAnt, "*", "%")
                If strValorAnt <> "" Then
                    ' The supplied value is written back to ValorAnterior so the next run can
                    ' offer it again; an empty value stores Null.
                    strSQl1 = "Update OpcoesFiltrosLinhas Set ValorAnterior='" & Replace(strValorAnt, "'", "''") & "'"
                Else
                    strSQl1 = "Update OpcoesFiltrosLinhas Set ValorAnterior=Null"
                End If
                strSQl1 = strSQl1 & " WHERE OpcoesFiltrosLinhas.Filtro=" & Filtro & " And OpcoesFiltrosLinhas.Campo = '" & rs.Rows(Numero - 1)("Campo") & "'" & " And OpcoesFiltrosLinhas.Contador = " & rs.Rows(Numero - 1)("Contador")
                rs1 = LigacaoFastOLEDB.FastExecReader(strSQl1)
            Else
                strValorAnt = rs.Rows(Numero - 1)("Valor")
            End If
            If strValorAnt <> "" Then
                Tmp = rs.Rows(Numero - 1)("Tipo")
                Select Case Tmp
                    Case 0 'char
                        ' Type 0 is text and is quoted unless it already starts with a quote. Type
                        ' 1 is quoted only when it holds a wildcard, otherwise it is left as a
                        ' bare number.
                        If Left(strValorAnt, 1) <> "'" Then strValorAnt = "'" & Replace(strValorAnt, "'", "''") & "'"
                    Case 1 '*
                        If InStr(strValorAnt, "*") > 0 Or InStr(strValorAnt, "%") > 0 Then strValorAnt = "'" & Replace(strValorAnt, "'", "''") & "'"
                    Case 2 'date
                        ' A date value starting with "=" is replaced by calcularValor. Other dates
                        ' are reformatted as #MM-dd-yyyy HH:mm:ss#, with "Null" left as is.
                        If Left(strValorAnt, 1) = "=" Then
                            strValorAnt = calcularValor(strValorAnt)
                        End If
                        If Trim(strValorAnt) <> "" And strValorAnt <> "Null" Then
                            strValorAnt = "#" & Format(CDate(strValorAnt), "MM-dd-yyyy HH:mm:ss") & "#"
                        End If
                End Select
                ' Empty values and a quoted single space skip the line entirely, including its
                ' parentheses and its conjunction.
                If Trim(strValorAnt) <> "" And Trim(strValorAnt) <> "' '" Then
                    strWhere = strWhere & strAux & rs.Rows(Numero - 1)("Parenteses1") & " " & rs.Rows(Numero - 1)("Campo") & " "
                    ' Equality with Null becomes "Is Null", and "<>" with a wildcard becomes "Not
                    ' Like"; every other case uses the stored operator directly.
                    If strValorAnt = "Null" And rs.Rows(Numero - 1)("Operador") = "=" Then
                        strWhere = strWhere & " Is " & strValorAnt
                    ElseIf (InStr(strValorAnt, "*") <> 0 Or InStr(strValorAnt, "%") <> 0) And rs.Rows(Numero - 1)("Operador") = "<>" Then
                        strWhere = strWhere & " Not Like  (" & strValorAnt & ")"
                    Else
                        strWhere = strWhere & rs.Rows(Numero - 1)("Operador") & " (" & strValorAnt & ")"
                    End If
                    strWhere = strWhere & rs.Rows(Numero - 1)("Parenteses2")
                    ' The conjunction is stored for the next kept line, so the last line's
                    ' conjunction never appears.
                    strAux = " " & rs.Rows(Numero - 1)("Conjuncao") & " "
                End If
            End If
            Numero = Numero + 1
        End While
        Return strWhere
    End Function

    '16-1-2010 Para funcionar em html
    Public Function calcularValor(ByVal strValor As String) As String
        Dim rs As New DataTable
        Dim NumChar As Integer
        NumChar = Len(strValor)
        strValor = Microsoft.VisualBasic.Right(strValor, NumChar - 1)
        rs = LigacaoFastOLEDB.FastExecReader("select DateSerial(Year(Date()),Month(Date()),1) As strValor From sisConfiguracaoGeral Where Codigo=1")
        If (rs.Rows.Count = 0) Then
            calcularValor = ""
        Else
            calcularValor = rs.Rows(0)(0)
        End If
        'CriaFiltro
    End Function

    '16-1-2011  Funcao para DB Cronos Empresa
    Public Function Encriptar(ByVal strInput As String) As String
        ' Strings to hold the 'secret key' and input
        Dim strKey, strOutPut As String

        ' Integers to use as looping counters
        Dim incInput, incKey As Long
        ' Temporary strings for use during encryption
        Dim strCharacter As String

        On Error GoTo ErrorHandler
        ' This 'key' is used to encrypt the inputted string
        ' You can change it if you wish, but both the encrypt
        ' and decrypt MUST have the same key to work
        strKey = "KEY_SECRETA"

        ' Cycle through the input string
        For incInput = 1 To Len(strInput)

            ' Get the character at this position in the input string
            strCharacter = Chr(Asc(Mid(strInput, incInput, 1)) Xor Asc(Mid(strKey, incKey + 1, 1)))

            ' If the character is an Ascii 0 (null character) then
            ' change it to "?" so that the decrypt string terminates
            ' at the correct place
            If Asc(strCharacter) = 0 Then
                strCharacter = "?"
            End If

            ' Build the output string character by character
            Mid(strInput, incInput, 1) = strCharacter

            ' Increment the 'key' counter and if higher than the length
            ' of the key then loop back to the start
            incKey = (incKey + 1) Mod Len(strKey)
        Next
        'Cria erro na DB oracle
        strInput = strInput.Replace("'", "?")

        'Substitui n alguns caracteres pela letra (L) com erro na DB Firebird
        strInput = strInput.Replace("l", "-")

        ' Return the encrypted string
        Encriptar = strInput
        Exit Function
ErrorHandler:
    End Function
    '-----------------------------------------------------------------------------------
    Public Function CriaObjecto(ByVal intTipoObjecto As Integer, ByVal strDescricao As String, ByVal strTabela As String, ByVal strCriteria As String, Optional ByVal strDescricaoData As String = "", Optional ByVal lngCriadoPor As Object = 0, Optional ByVal alterarIdObjecto As Boolean = False) As Long
        On Error GoTo ErrorHandler
        Dim strSQL As String
        Dim rsTemp As New DataTable
        Dim blnOK As Boolean
        Dim lngIdObjecto As Long = 0
        rsTemp = LigacaoFastOLEDB.FastExecReader("SELECT IdObjecto FROM " & strTabela & " WHERE " & strCriteria)
        If rsTemp.Rows.Count <> 0 Then
            blnOK = (IsDBNull(rsTemp.Rows(0)(0)))
            If blnOK = False Then blnOK = rsTemp.Rows(0)(0) = 0
            If blnOK = False And IsDBNull(rsTemp.Rows(0)(0)) = False Then
                ' A non-zero id still gets a new object when Objectos has no row with it;
                ' LerCampoTabela's default of 0 marks that case.
                blnOK = LerCampoTabela("Objectos", "IdObjecto", CStr("IdObjecto=" & rsTemp.Rows(0)(0)), 0) = 0
            End If
            If blnOK Then
                lngIdObjecto = ProximoNumero("IdObjecto", "Objectos", 1, , , 1)
                strSQL = "Insert into Objectos(IdObjecto, TipoObjecto, Descricao) values(" & lngIdObjecto & "," & intTipoObjecto & ",'" & Replace(Microsoft.VisualBasic.Left(strDescricao, 50), "'", "''") & "')"

                LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                ' Without alterarIdObjecto the source row keeps its old value, so a later call
                ' with the same criteria goes down the creation path again.
                If alterarIdObjecto Then
                    strSQL = "Update " & strTabela & " Set IdObjecto = " & lngIdObjecto & " Where " & strCriteria
                    LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                End If
                ' NovoRegisto is passed as False, so an existing creation row for the same object,
                ' type and creator is updated rather than duplicated.
                blnOK = RegistaDataObjecto(lngIdObjecto, DATA_CRIACAO, Now, strDescricaoData, lngCriadoPor, False)
            Else
                If IsDBNull(rsTemp.Rows(0)(0)) = False Then
                    lngIdObjecto = rsTemp.Rows(0)(0)
                End If
                blnOK = True
            End If
        Else
            blnOK = True
        End If
        Return lngIdObjecto

ErrorHandler:
        GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " CriaObjecto(), Erro: " & Err.Description)
    End Function
    '-----------------------------------------------------------------------------------
    Public Function RegistaDataObjecto(ByVal IdObjecto As Long, ByVal TipoData As Integer, ByVal dtData As Date, ByVal strDescricao As String, ByVal lngCriadoPor As Long, ByVal NovoRegisto As Boolean) As Boolean
        On Error GoTo ErrorHandler
        Dim strSQL As String
        Dim rs As New DataTable
        Dim lngTmp As Long
        Dim dtTmp As Date
        Dim StrWhere As String

        If NovoRegisto = False Then
            StrWhere = " Where IdObjecto=" & IdObjecto & " And TipoData=" & TipoData & " And NumeroEmpregado=" & lngCriadoPor
        Else
            StrWhere = ""
        End If

        ' With NovoRegisto True the query has no filter and reads the whole table, but its rows
        ' only matter in the update branch.
        rs = LigacaoFastOLEDB.FastExecReader("Select IdObjecto, TipoData, NumeroEmpregado, Data, Descricao From ObjectosDatas" & StrWhere)
        If dtData <> CDate(Nothing) Then
            dtTmp = dtData
        Else
            dtTmp = Now
        End If
        If NovoRegisto Or rs.Rows.Count = 0 Then
            If lngCriadoPor = 0 Then
                lngTmp = 0
            Else
                lngTmp = lngCriadoPor
            End If
            strSQL = "Insert into ObjectosDatas(IdObjecto, TipoData, NumeroEmpregado, Descricao, Data) values(" & IdObjecto & "," & TipoData & "," & lngTmp & ",'" & Replace(Microsoft.VisualBasic.Left(strDescricao, 50), "'", "''") & "', " & FormataStrData(CStr(dtTmp), "#") & ")"
            LigacaoFastOLEDB.FastExecNonQuery(strSQL)
        Else
            If rs.Rows.Count <> 0 Then
                strSQL = "Update ObjectosDatas Set Descricao = '" & Replace(Microsoft.VisualBasic.Left(strDescricao, 50), "'", "''") & "', Data=" & FormataStrData(CStr(dtTmp), "#") & StrWhere
                LigacaoFastOLEDB.FastExecNonQuery(strSQL)
            End If
        End If
        rs.Clear()
        Return True
ErrorHandler:
        Return False
    End Function



    'Formata uma data em string para inserir na base dados
    'Aceita formatos ainda não testados com dia - mes - ano  por causa dos users windows - portugal
    Public Function FormataStrData(ByVal strDataHora As String, ByVal strSimbolo As String) As String
        Dim strFormato As String
        ' Only "/" and "-" are recognised as separators; any other text is wrapped as is by the
        ' final Else.
        If InStr(strDataHora, "/") <> 0 Then
            strFormato = "/"
        Else
            strFormato = "-"
        End If
        Dim DiaStr, MesStr, AnoStr, HoraStr As String
        DiaStr = ""
        MesStr = ""
        AnoStr = ""
        HoraStr = ""
        If InStr(strDataHora, strFormato) <> 0 Then
            If Microsoft.VisualBasic.Left(CStr(DateAndTime.DateSerial(DateAndTime.Year(Now), 1, 31)), 1) = "3" Then
                If strDataHora.Split(strFormato).Length > 0 Then _
                    DiaStr = strDataHora.Split(strFormato)(0)
                If strDataHora.Split(strFormato).Length > 1 Then _
                    MesStr = strDataHora.Split(strFormato)(1)
                If strDataHora.Split(strFormato).Length > 2 Then _
                    AnoStr = Microsoft.VisualBasic.Left(strDataHora.Split(strFormato)(2), 4)
            ElseIf Microsoft.VisualBasic.Left(CStr(DateAndTime.DateSerial(DateAndTime.Year(Now), 1, 31)), 1) = "1" Then
                'If formato inglês 
                If strFormato = "-" Then
                    If strDataHora.Split(strFormato).Length > 0 Then _
                        DiaStr = strDataHora.Split(strFormato)(0)
                    If strDataHora.Split(strFormato).Length > 1 Then _
                        MesStr = strDataHora.Split(strFormato)(1)
                    If strDataHora.Split(strFormato).Length > 2 Then _
                        AnoStr = Microsoft.VisualBasic.Left(strDataHora.Split(strFormato)(2), 4)
                Else    'ordem americano
                    If strDataHora.Split(strFormato).Length > 0 Then _
                        MesStr = strDataHora.Split(strFormato)(0)
                    If strDataHora.Split(strFormato).Length > 1 Then _
                        DiaStr = strDataHora.Split(strFormato)(1)
                    If strDataHora.Split(strFormato).Length > 2 Then _
                        AnoStr = Microsoft.VisualBasic.Left(strDataHora.Split(strFormato)(2), 4)
                End If
            Else
                'tipo yyyy-mm-dd
                If strDataHora.Split(strFormato).Length > 0 Then _
                    AnoStr = strDataHora.Split(strFormato)(0)
                If strDataHora.Split(strFormato).Length > 1 Then _
                    MesStr = strDataHora.Split(strFormato)(1)
                If strDataHora.Split(strFormato).Length > 2 Then _
                    DiaStr = Microsoft.VisualBasic.Left(strDataHora.Split(strFormato)(2), 2)
            End If

            ' Everything after the first space is carried over unchanged as the time.
            If InStr(strDataHora, " ") <> 0 Then HoraStr = " " & Microsoft.VisualBasic.Mid(strDataHora, InStr(strDataHora, " ") + 1)
            'os meses e os dias são feitos para poderem ser difíceis o ano é completado com o ano corrente
            If AnoStr = "" Then AnoStr = CStr(DateAndTime.Year(Now))
            'Formata Strings
            Return strSimbolo & AnoStr & "-" & MesStr & "-" & DiaStr & HoraStr & strSimbolo
        Else
            Return strSimbolo & strDataHora & strSimbolo
        End If
    End Function
    'retorna o proximo numero de uma sequencia para uma tabela (MAXIMO)
    'retorna o proximo numero de uma sequencia para uma tabela (MINIMO)
    'true - Maximo
    'False - Minimo
    '14-11-2006
    Public Function ProximoNumero(ByVal strCampo As String, ByVal strTabela As String, Optional ByVal intTipo As Integer = 1, _
                    Optional ByVal Criteria As String = "", Optional ByVal Inicio As Long = 0, _
                    Optional ByVal PrimeiroNumero As Long = 1) As Long
        On Error GoTo ErrorHandler
        Dim rsTemp As DataTable
        Dim strSQL As String


        rsTemp = New DataTable

        If intTipo = 1 Then
            strSQL = "SELECT Max(" & strCampo & ") AS Ultimo FROM " & strTabela
        Else
            strSQL = "SELECT Min(" & strCampo & ") AS Ultimo FROM " & strTabela
        End If

        If Criteria > "" Then
            strSQL = strSQL & " WHERE " & Criteria
        End If


        rsTemp = LigacaoFastOLEDB.FastExecReader(strSQL)


        If intTipo = 1 Then
            If IsDBNull(rsTemp.Rows(0)("Ultimo")) Then
                ProximoNumero = 1
            Else
                ' PrimeiroNumero only matters when the current max is exactly 0; the default 1
                ' always yields max+1.
                ProximoNumero = CLng(rsTemp.Rows(0)("Ultimo")) + IIf(CLng(rsTemp.Rows(0)("Ultimo")) = 0 And PrimeiroNumero = 0, 0, 1)
            End If
        Else
            If IsDBNull(rsTemp.Rows(0)("Ultimo")) Then
                ProximoNumero = -1
            Else
                If CLng(rsTemp.Rows(0)("Ultimo")) > 0 Then
                    ProximoNumero = -1
                Else
                    ProximoNumero = CLng(rsTemp.Rows(0)("Ultimo")) - 1
                End If
            End If

        End If

        If Inicio <> 0 Then
            If ProximoNumero < Inicio Then
                ProximoNumero = Inicio
            End If
        End If
Saida:
        Exit Function
ErrorHandler:
        ProximoNumero = 0
        Resume Saida
    End Function
    '-----------------------------------------------------------
    'Altera campos de tabela em geral
    Public Function AlteraCampoTabela(ByVal Tabela As String, ByVal NomeCampo As String, ByVal valorCampo As Object, ByVal Condicao As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim AffectedRows As Long
        Dim strSQL As String
        AlteraCampoTabela = False
        strSQL = "Update " & Tabela & " Set " & NomeCampo & "=" & valorCampo & " WHERE " & Condicao
        AffectedRows = LigacaoFastOLEDB.FastExecNonQuery(strSQL)
        AlteraCampoTabela = True
        Exit Function
ErrorHandler:
        'Violação de Primary Key
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Return False
        ElseIf MsgOk = False Then
            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " AlteraCampoTabela(). ")
        Else
            Call MsgBox(Err.Description)
        End If
    End Function
    '-------------------------------------------------------------------------------------
    'Grava erros devividos a ligação às bases de dados quando está disponivel
    Public Function GravaLinha(ByVal strFicheiro As String, ByVal strLinha As String) As Boolean
        On Error GoTo ErrorHandler
        Dim intFichLog As Integer
        GravaLinha = True
        intFichLog = FreeFile()
        FileOpen(intFichLog, strFicheiro, OpenMode.Append)
        Print(intFichLog, strLinha & vbCr & vbLf)
        FileClose(intFichLog)
        Exit Function
ErrorHandler:
        Resume Next
    End Function

    '14-9-2010
    Public Function StrTran(ByVal strOrigem As String, ByVal strBusca As String, ByVal strSubstituicao As String, ByVal ColunaIni As Integer, ByVal Digitos As Integer) As String
        On Error GoTo ErrorHandler
        Dim intPos, intNumChar As Integer
        StrTran = ""

        If Not IsDBNull(strOrigem) Then StrTran = strOrigem

        If ColunaIni = 0 Then
            intPos = InStr(StrTran, strBusca)
            intNumChar = Len(strBusca)
        Else
            If Len(strSubstituicao) < Digitos Then
                strSubstituicao = strSubstituicao & _
                    Space(Digitos - Len(strSubstituicao))
            End If
            intPos = ColunaIni
            intNumChar = Digitos
        End If
        If intPos > 0 Then
            While intPos > 0
                StrTran = Left(StrTran, intPos - 1) & _
                    strSubstituicao & Mid(StrTran, intPos + intNumChar)
                If InStr(strSubstituicao, strBusca) = 0 And ColunaIni = 0 Then
                    intPos = InStr(StrTran, strBusca)
                Else
                    intPos = 0
                End If
                ' After the first pass intNumChar switches to Len(strBusca), so column mode stops
                ' after one overwrite and search mode keeps the search length.
                intNumChar = Len(strBusca)
            End While
        Else
            If Trim(strOrigem) = "" And strSubstituicao <> "" Then
                StrTran = strSubstituicao
            End If
        End If
Saida:
        Exit Function
ErrorHandler:
        If MsgOk = False Then
        Else
            Call MsgBox(Err.Description)
        End If
        Resume Saida
    End Function

    '-------------------------------------------------------------------------------------
    Public Function rshift(ByVal Variavel As String, ByVal strChar As String, ByVal Comp As Integer) As String
        Variavel = Trim(Variavel)
        If Len(Variavel) < Comp Then Variavel = StrDup(Comp - Len(Variavel), " ") & Variavel

        rshift = StrDup(Len(Variavel) - Len(Trim(Variavel)), strChar) & Trim((Variavel))
    End Function
    ' recebe String e coloca valores em Array
    Public Function ConverteString(ByVal xString As String, ByVal xarray() As String, ByVal Separador As String) As Object
        On Error GoTo ErrorHandler
        Dim intContI, intPos, intNoChS, numEle As Integer
        Dim strResto As String

        xString = xString.Replace("Maior=", ">=")
        xString = xString.Replace("Menor=", "<=")

        ConverteString = ""
        ' Every slot is cleared first, so slots past the number of pieces end up as "".
        For intContI = 0 To UBound(xarray)
            xarray(intContI) = ""
        Next

        If IsDBNull(Separador) = True Or Separador = "" Then Separador = ";"


        intPos = InStr(xString, Separador)

        intContI = 0
        If intPos > 0 Then
            strResto = xString
            While intPos > 0 And intContI < UBound(xarray)
                xarray(intContI) = Microsoft.VisualBasic.Left(strResto, intPos - 1)
                intNoChS = Len(strResto)
                strResto = Microsoft.VisualBasic.Mid(strResto, intPos + 1)
                intPos = InStr(strResto, Separador)
                intContI = intContI + 1
            End While
            xarray(intContI) = strResto
        Else
            xarray(intContI) = xString
        End If
Saida:
        Exit Function
ErrorHandler:
        If MsgOk = False Then
        Else
            Call MsgBox(Err.Description)
        End If
        Resume Saida
    End Function
    'na passagem de mês, dá o ultimo dia do mês
    Public Function UltimoDiaMes(ByVal varData As Date) As Date
        On Error Resume Next
        Dim tmp = DateAdd("m", 1, DateSerial(Year(varData), Month(varData), 1))
        UltimoDiaMes = DateAdd("d", -1, tmp)
    End Function

    ' 16-12-2010 RegistoPonto
    Public Sub GravaTabelaPonto(ByVal strCodigoCartao As String, ByVal dtDatahora As Date, ByVal Num_Relogio As Byte, _
            ByVal lngFuncao As Long, ByVal lntTipoPonto As Integer, ByVal LerNumerosNaoIdentificados As Boolean, ByVal Leitura_Online As Boolean)
        On Error GoTo ErrorHandler
        Dim StrTmp(6, 6), strHora, strAux As String
        Dim lngTmtp As Long

        lngTmtp = strCodigoCartao

        If NumeroCartaoEmpregado(lngTmtp, False) Then
            ' The quote character for the duplicate check depends on whether BaseSqlCronos is set;
            ' the INSERT always uses single quotes.
            If BaseSqlCronos <> "" Then
                strAux = "'"
            Else
                strAux = "#"
            End If

            ' Punches are kept to the minute, so two readings within the same minute count as one.
            strHora = Format(dtDatahora, "yyyy-MM-dd HH:mm")
            Dim strSQL As String
            strSQL = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio, Funcao, Manual) VALUES (" _
                       & lngTmtp & ", '" & Microsoft.VisualBasic.Left(strHora, 10) & "', " _
                        & "'" & strHora & "', '" & strHora & "', " & Num_Relogio & ", " _
                         & lngFuncao & ", " & lntTipoPonto & ")"
            Dim tmp = LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From Ponto Where NumeroEmpregado = " & lngTmtp & " And DataHora = " & strAux & strHora & strAux)
            If tmp = Nothing Then
                LigacaoFastOLEDB.FastExecNonQuery(strSQL)
            End If
            If Leitura_Online Then
                OrdemEntrada(lngTmtp, lngTmtp, dtDatahora, dtDatahora, 0, "")
            End If
        Else
            Call GravaLinha(".\Backup.txt", strCodigoCartao & " " & Format(dtDatahora, "yyyy-MM-dd HH:mm") & " Número Cartão deconhecido.")
        End If

        Exit Sub
ErrorHandler:
        Call GravaLinha(".\Backup.txt", strCodigoCartao & " " & dtDatahora & " Erro a gravar na tabela Ponto: " & Err.Description)
        Exit Sub
    End Sub

    'Inserir novo registo 
    'Qd inserido sem campos marcar "Null" no array   
    Public Function InserirNovoRegisto(ByVal strTabela As String, ByRef strCampos As Object, ByVal LerNumerosNaoIdentificados As Boolean, ByVal DevolveErro As Boolean) As Long
        On Error GoTo ErrorHandler
        Dim strSQL, strFrIns, strVrIns, strNumeroEmpregado As String
        Dim Nome(4, 4), strInsert, fn As String
        Dim rs As New DataTable
        Dim intI, intNumOperacao As Integer
        Dim LngNumRegAfectados As Long
        strFrIns = ""
        strVrIns = ""
        Nome(0, 0) = "NumeroEmpregado" : Nome(0, 1) = strNumeroEmpregado
        Nome(1, 0) = "Nome" : Nome(1, 1) = LTrim(strNumeroEmpregado) & " N/Definido"

        strNumeroEmpregado = ""
        strVrIns = ""

        intNumOperacao = 1
        For intI = 0 To UBound(strCampos)
            If strCampos(intI, 0) <> "" And strCampos(intI, 1) <> "" Then
                If strCampos(intI, 0) = "NumeroEmpregado" Then strNumeroEmpregado = strCampos(intI, 1)
                strFrIns = strFrIns & IIf(strFrIns <> "", ", ", "") & strCampos(intI, 0)
                strVrIns = strVrIns & IIf(strVrIns <> "", ",", "") & strCampos(intI, 1)
                strCampos(intI, 0) = ""
                strCampos(intI, 1) = ""
            End If
        Next

        intNumOperacao = 2
        strSQL = "Insert Into " & strTabela & "(" & strFrIns & ") Values(" & strVrIns & ")"

        intNumOperacao = 3
        LngNumRegAfectados = LigacaoFastOLEDB.FastExecNonQuery(strSQL)
        InserirNovoRegisto = LngNumRegAfectados


        Exit Function
' intNumOperacao records which step failed and is written into the 3022 log line.
ErrorHandler:
        InserirNovoRegisto = Err.Number
        If Err.Number = 3022 Then
            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " InserirNovoRegisto(" & intNumOperacao & ") " & Err.Description)
            If DevolveErro Then
                Exit Function
            Else
                ' Resume Next continues after the failing insert, so the function still returns
                ' the error number.
                Resume Next
            End If
        ElseIf Err.Number = 3146 Then
            Call GravaLinha(".\Backup.txt", strSQL & " Falta registo relacionado.")
            Exit Function
        ElseIf Err.Number = 3201 Then
            ' On error 3201 mentioning 'Pessoal', a placeholder Pessoal row "<number> N/Definido"
            ' is inserted through a recursive call. When that call reports one row added, the
            ' original insert is retried with Resume.
            If LerNumerosNaoIdentificados And InStr(1, Err.Description, "'Pessoal'") <> 0 Then
                Nome(0, 0) = "NumeroEmpregado" : Nome(0, 1) = strNumeroEmpregado
                Nome(1, 0) = "Nome" : Nome(1, 1) = "'" & LTrim(strNumeroEmpregado) & " N/Definido'"
                fn = InserirNovoRegisto("Pessoal", Nome, LerNumerosNaoIdentificados, False)
                If fn = "1" Then
                    Resume
                End If
            Else
                Resume Next
            End If
        Else
            Call GravaLinha(".\Backup.txt", strSQL & " " & Err.Description)
        End If
    End Function

    'valida mes abertura e fecho (True - pode inserir alterar, falso - ruptura no processamento)
    'Data ref. data do documento
    'Data anterior (Opt.) - O registo é alterado e foi retirasdo uma data com mes anterior do que é passado em datahora.
    'strMsg : Msg para aparecer qd o mes não ea aberto; por omissão - ''
    Public Function ValidaData(ByVal DataHora As Date, ByVal DataAnterior As Date, ByVal strMsg As String, ByVal dblAbrirMes As Boolean) As Integer
        On Error GoTo ErrorHandler
        Dim strSQL, strJunMaiAgo, strParen, strMsgJu As String    'string de processo
        Dim rsTab, rs As New DataTable
        Dim strFrIns(4, 4), strNumRel, strMdEnt, strVrIns As String
        Dim Prompt, Title, message, fn As Object
        Dim blnSeguir As Boolean
        Dim strSQLEx As String
        strParen = "'"
        If BaseSqlCronos <> "" Then strParen = "'" Else strParen = "#"
        If DataAnterior <> Nothing Then
            strSQL = "SELECT Situacao FROM MesesAberturaFecho WHERE " & strParen & Format(DataAnterior, "yyyy-MM-dd") _
                & strParen & " >= DataInicio And " & strParen & Format(DataAnterior, "yyyy-MM-dd") _
                & strParen & " <= DataFim"
            rs = LigacaoFastOLEDB.FastExecReader(strSQL)
            If rs.Rows.Count = 0 Then
                rs.Clear()
                rs = LigacaoFastOLEDB.FastExecReader("SELECT Situacao FROM MesesAberturaFecho WHERE Ano=" & Year(DataHora) _
                    & " And Mes=" & Month(DataHora))
            End If

        Else
            strSQL = "SELECT Situacao FROM MesesAberturaFecho WHERE " & strParen & Format(DataHora, "yyyy-MM-dd") _
                & strParen & " >= DataInicio And " & strParen & Format(DataHora, "yyyy-MM-dd") _
                & strParen & " <= DataFim"
            rs = LigacaoFastOLEDB.FastExecReader(strSQL)
        End If

        If rs.Rows.Count = 0 Then

            ' For a missing period the prompt only appears when strMsg is non-empty; with an empty
            ' strMsg the month is opened without asking.
            If dblAbrirMes = True Then
                blnSeguir = True
                If strMsg <> "" Then
                    blnSeguir = MsgBox("O mês não se encontra aberto. Pretende abrir agora ?", vbYesNo, "Atenção") = MsgBoxResult.Yes
                End If
                If blnSeguir Then
                    abrirMes(DataHora)
                    ValidaData = True
                Else
                    ValidaData = False
                End If
            Else
                If strMsg <> "" Then Call MsgBox("O mês não se encontra aberto. " & strMsg, vbInformation, "Atenção")
                ValidaData = False
            End If

        ElseIf dblAbrirMes = True And rs.Rows(0)("Situacao") = 0 Then
            If MsgBox("O mês não se encontra aberto. Pretende abrir agora ?", vbYesNo, "Atenção") = MsgBoxResult.Yes Then
                ' Reopening sets Situacao to 1 on the row matched by DataHora's year and month,
                ' whichever date found the period.
                AlteraCampoTabela("MesesAberturaFecho", "Situacao", 1, "Ano=" & Year(DataHora) _
                 & " And Mes=" & Month(DataHora))
                ValidaData = True

            Else
                ValidaData = False
            End If
        ElseIf dblAbrirMes = True And rs.Rows(0)("Situacao") = 2 Then
            If IsDBNull(strMsg) Then
                ValidaData = False
            Else
                ValidaData = False
            End If
        Else
            If rs.Rows(0)("Situacao") = 1 Then
                ValidaData = True
            Else
                If strMsg <> "" Then Call MsgBox("O mês não se encontra aberto. " & strMsg, vbInformation, "Atenção")
                ValidaData = False
            End If
        End If


        Exit Function
ErrorHandler:
        If MsgOk = False Then
            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " ValidaData() " & Err.Description)
        Else
            Call MsgBox(Err.Description)
        End If
    End Function
    'abre mes processado
    Public Function abrirMes(ByVal DataHora As Date) As Boolean
        On Error GoTo ErrorHandler
        Dim rsTmp As New DataTable
        Dim dataAux As Date
        Dim rs As New DataTable
        Dim dataInicio As Date
        Dim Msg(4, 4) As String
        Dim fn As Object
        abrirMes = True
        dataInicio = DateSerial(Year(DataHora), Month(DataHora), 1)
        dataAux = UltimoDiaMes(DateSerial(Year(DataHora), Month(DataHora), 1))

        ' Sorting is by Ano ascending and then Mes descending, so Top 1 is the highest month of
        ' the earliest year from DataHora's year onwards.
        rsTmp = LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DataInicio, DataFim FROM MesesAberturaFecho" _
            & " Where Ano >= " & Year(dataInicio) _
            & " Order By Ano, Mes Desc")

        If rsTmp.Rows.Count <> 0 Then
            If Not IsDBNull(rsTmp.Rows(0)("DataInicio")) And Not IsDBNull(rsTmp.Rows(0)("DataFim")) Then
                If dataInicio < (DateAdd(DateInterval.Day, 1, rsTmp.Rows(0)("DataFim"))) Or dataInicio > (DateAdd(DateInterval.Day, 1, rsTmp.Rows(0)("DataFim"))) Then
                    dataInicio = DateAdd(DateInterval.Day, 1, rsTmp.Rows(0)("DataFim"))
                    dataAux = DateAdd(DateInterval.Day, 28, rsTmp.Rows(0)("DataFim"))
                    ' dataAux is advanced one day at a time only while its month differs from
                    ' DataHora's and its day matches DataFim's day. The check against dataInicio's
                    ' day stops it there, and the step below pulls it back one day.
                    While (Month(DataHora) <> Month(dataAux) And (DatePart(DateInterval.Day, rsTmp.Rows(0)("DataFim")) = DatePart(DateInterval.Day, dataAux))) And (DatePart(DateInterval.Day, dataAux) <> DatePart(DateInterval.Day, dataInicio))
                        dataAux = DateAdd(DateInterval.Day, 1, dataAux)
                    End While
                    If DatePart(DateInterval.Day, dataInicio) = DatePart(DateInterval.Day, dataAux) Then
                        dataAux = DateAdd(DateInterval.Day, -1, dataAux)
                    End If
                End If
            End If
        End If
        rsTmp.Clear()
        rsTmp = LigacaoFastOLEDB.FastExecReader("Delete From MesesAberturaFecho Where Ano=" & Year(dataAux) _
            & " And Mes=" & Month(dataAux))

        ' Slot 2 stays empty, so InserirNovoRegisto skips it and the row is inserted without
        ' Situacao.
        Msg(0, 0) = "Ano" : Msg(0, 1) = Year(dataAux)
        Msg(1, 0) = "Mes" : Msg(1, 1) = Month(dataAux)
        Msg(3, 0) = "DataInicio" : Msg(3, 1) = "'" & Format(dataInicio, "yyyy-MM-dd") & "'"
        Msg(4, 0) = "DataFim" : Msg(4, 1) = "'" & Format(dataAux, "yyyy-MM-dd") & "'"

        fn = InserirNovoRegisto("MesesAberturaFecho", Msg, False, False)

        Exit Function
ErrorHandler:
        If MsgOk = False Then
            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " AbrirMes() " & Err.Description)
        Else
            Call MsgBox(Err.Description)
        End If

    End Function
    '26-11-2011 guarda mudanças na tabela ações
    'a partir da versão 18/11/2011 guarda accões de utilizadores
    Public Sub RegistaAccao(ByVal Mensagem As String)
        On Error GoTo ErrorHandler
        Dim lngProx, lngFim As Long
        Dim StrTmp As Object

        StrTmp = StrTran(Mensagem, "'", "", 0, 0)
        lngProx = ProximoNumero("Contador", "sisLogAccoes", 1, , , 1)

        lngFim = LigacaoFastOLEDB.FastExecNonQuery("Insert Into sisLogAccoes(Contador,NumeroEmpregado,Mensagem) Values(" & lngProx & _
                                                            "," & lngUtilizadorActual & ", '" & StrTmp & "')")
        Exit Sub
ErrorHandler:
    End Sub


    'elimina tempos repetidos num intervalo de tempo. Assume-se que os pontos foram descarregados para o WSCRONOS diarios
    'De momento assume-se que quem insere manualmante os pontos não registou minutos (00:01)
    'Não está considerado dividir o processo por data.
    Public Sub EliminarPontosRepetidos(ByVal DataIni As Date, ByVal IntervaloPontosRepetidos As Date)
        Dim rs As New DataTable
        On Error GoTo ErrorHandler
        Dim strSQL, strFimOrigem, Mensagem As String
        Dim dtTmp1, dtTmp2, dtIni As Date
        Dim i As Integer
        Dim lngNemp, lgnTmpEmp As Long
        Dim blnAnulado As Boolean
        Dim StrAspas As String
        dtIni = Now
      

        If BaseSqlCronos <> "" Then StrAspas = "'" Else StrAspas = "#"
        Call RegistaAccao("WelnoLia, Início eliminação pontos repetidos Efectuado por (" & lngUtilizadorActual _
            & ") Local: " & NomeComputador() & " a partir de " & DataIni)

        strSQL = "SELECT Ponto.NumeroEmpregado, Ponto.DataHora, Ponto.DataHoraHorario" _
            & " FROM Ponto" _
            & " WHERE Ponto.Manual<>-3 And Ponto.Anulado=0 And Ponto.DataHora >= " _
            & StrAspas & Format(DataIni, "yyyy-MM-dd") & StrAspas _
            & " ORDER BY Ponto.NumeroEmpregado, Ponto.DataHora"

        rs = LigacaoFastOLEDB.FastExecReader(strSQL)

        lgnTmpEmp = 0
        dtTmp1 = CDate(Nothing)
        dtTmp2 = CDate(Nothing)
        For i = 0 To rs.Rows.Count - 1
            ' A negative gap on DataHoraHorario is also below the interval, so it annuls the punch
            ' too.
            If lgnTmpEmp = rs.Rows(i)("NumeroEmpregado") And (DateAndTime.DateDiff(DateInterval.Minute, dtTmp1, CDate(rs.Rows(i)("DataHora"))) < Hour(IntervaloPontosRepetidos) * 60 + Minute(IntervaloPontosRepetidos) Or DateAndTime.DateDiff(DateInterval.Minute, dtTmp2, CDate(rs.Rows(i)("DataHoraHorario"))) < Hour(IntervaloPontosRepetidos) * 60 + Minute(IntervaloPontosRepetidos)) Then
                lngNemp = LigacaoFastOLEDB.FastExecNonQuery("Update Ponto Set Ponto.Anulado=-1 " & _
                    "WHERE Ponto.NumeroEmpregado = " & rs.Rows(i)("NumeroEmpregado") & _
                    " And Ponto.DataHora = " & StrAspas & Format(rs.Rows(i)("DataHora"), "yyyy-MM-dd HH:mm:ss") & StrAspas)
                blnAnulado = True
            End If
            ' Only kept punches become the reference; this is why the window is measured from the
            ' kept punch and not chained through annulled ones.
            If blnAnulado = False Then
                lgnTmpEmp = rs.Rows(i)("NumeroEmpregado")
                dtTmp1 = rs.Rows(i)("DataHora")
                dtTmp2 = rs.Rows(i)("DataHoraHorario")
            End If
            blnAnulado = False
        Next i
        rs.Clear()

        Call RegistaAccao("WelnoLia, Fim eliminação pontos repetidos efectuado por (" & lngUtilizadorActual _
            & ")  Duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtIni, Now)))

        Exit Sub
ErrorHandler:
        ' An error stops the whole pass; rows annulled before it stay annulled, and the employee
        ' and reference time are written to Backup.txt.
        Call GravaLinha(".\Backup.txt", lgnTmpEmp & " " & dtTmp1 & " Erro ao eliminar pontos repetidos: " & Err.Description)
        Exit Sub
    End Sub

    '13-06-2012
    'regista log
    'Em qualquer altura bastar 1 acesso simultaneo ao comando para logica do sisEventos não se comportar bem.
    'Hora fim são horas de inicio e as situações que ficam a zeros podem nunca terminar. (4 decimais: 0.0001 <> zero)
    Public Sub sisEventosLog(ByVal lngContador As Long, ByVal lngNumeroEmpregado As Long, ByVal lngTotalRegistos As Long, ByVal lngExecutados As Long, ByVal dtHoraInicio As Date, ByVal strSituacao As String)
        Dim rs As New DataTable
        On Error GoTo ErrorHandler
        If lngContador = 0 Then
            rs = LigacaoFastOLEDB.FastExecReader("select Top 1 Contador From sisEventos Where sisEventos.TipoEvento <> 14 And sisEventos.TipoEvento <> 18 Order By Contador")
            If rs.Rows.Count <> 0 Then
                lngContador = rs.Rows(0)("Contador")
            End If
            rs.Clear()
        End If
        If lngContador = 0 Then Exit Sub

        Dim strMensagem As String
        If lngNumeroEmpregado = 0 Then
            strMensagem = strSituacao
        Else
            strMensagem = strSituacao & " empregado: " & lngNumeroEmpregado & ", executados: " & lngExecutados & " de " & lngTotalRegistos
        End If

        LigacaoFastOLEDB.FastExecNonQuery("Update sisEventos Set Situacao='" & Replace(strMensagem, "'", "''") & "' Where Contador = " & lngContador)
        Exit Sub
ErrorHandler:
    End Sub

    '14-05-2013
    'Funcao copiada de Modulo Ponto
    'Busca valor campos na tabela HorarioEmpregado para empregado, se o valor é reflectelo para a tabela Horario
    Public Function LerHorarioEmpregadoData(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal strCampo As String, ByVal ValorDefeito As Object) As Object
        Dim rs As New DataTable
        Dim strSQL As String
        Dim strValor As Object
        Dim intHorario As Long
        Dim intTurno As Integer
        Dim blnOK As Boolean = False
        strValor = ValorDefeito
        strSQL = "SELECT HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" _
            & " From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado _
            & " And HorarioEmpregado.DataVigor=(Select Max(HorarioEmpregado.DataVigor) From HorarioEmpregado" _
            & " Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado _
            & " And HorarioEmpregado.DataVigor<='" & Format(dtData, "yyyy-MM-dd") & "')"
        rs = LigacaoFastOLEDB.FastExecReader(strSQL)
        If rs.Rows.Count <> 0 Then
            If Not IsDBNull(rs.Rows(0)("Horario")) Then intHorario = rs.Rows(0)("Horario")
            If Not IsDBNull(rs.Rows(0)("Turno")) Then intTurno = rs.Rows(0)("Turno")
            ' Membership is a substring test against the column list, and a listed but Null field
            ' still counts as found, so the Horarios lookup is skipped.
            If InStr(1, "DataVigor Horario Turno Emissor OrdemTrabalho Oficina", strCampo) <> 0 Then
                If Not IsDBNull(rs.Rows(0)(strCampo)) Then strValor = rs.Rows(0)(strCampo)
                blnOK = True
            End If
        End If
        rs.Clear()

        If blnOK = False Then
            If intHorario > 0 Then
                strSQL = "SELECT Horarios.Horario, Horarios.HoraInicioFimDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, Horarios.AnularTemposExtras" _
                    & ", Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.CreditoMensal" _
                    & ", Horarios.CreditoAnual, Horarios.ExportarInicioFimDiaPonto" _
                    & " FROM Horarios Where Horarios.Horario=" & intHorario
                rs = LigacaoFastOLEDB.FastExecReader(strSQL)
                If rs.Rows.Count <> 0 Then
                    If Not IsDBNull(rs.Rows(0)(strCampo)) Then strValor = rs.Rows(0)(strCampo)
                End If
                rs.Clear()
            End If
        End If


        Return strValor
    End Function

    '28-05-2013
    'obtem dia util - nao é utilizada
    Public Function DiaUtil(ByVal dtData As Date, ByVal strZonaTerritorial As String, ByVal intAnteriorSeguinte As Integer) As Date
        On Error GoTo ErrorHandler
        Dim dtDiaUtil As Date
        dtDiaUtil = dtData
        While Weekday(dtDiaUtil) = vbSunday Or Weekday(dtDiaUtil) = vbSaturday Or DiaFeriado(dtDiaUtil, strZonaTerritorial)
            dtDiaUtil = DateAdd(DateInterval.Day, intAnteriorSeguinte, dtDiaUtil)
        End While
        Return dtDiaUtil
ErrorHandler:
        Return dtData
    End Function
    '2-12-2010
    Public Function DiaDaSemana(ByVal intDia As Integer) As String
        Dim strDia As String = ""
        Select Case intDia
            Case 1
                strDia = "Dom."
            Case 2
                strDia = "Seg."
            Case 3
                strDia = "Ter."
            Case 4
                strDia = "Qua."
            Case 5
                strDia = "Qui."
            Case 6
                strDia = "Sex."
            Case 7
                strDia = "Sáb."
        End Select
        Return strDia

    End Function
    '---------------------------------------------------------------
    'retorna o ultimo dia util de um mês passado como parametro
    '14-11-2006
    Public Function UltimoDiaMesUtil(ByVal varData As Date) As Date
        On Error Resume Next
        Dim strZonaTerritorial As String
        Dim dtDataUltimo As Date
        strZonaTerritorial = ""
        strZonaTerritorial = "*"
        dtDataUltimo = UltimoDiaMes(varData)
        While Weekday(dtDataUltimo) = vbSunday Or Weekday(dtDataUltimo) = vbSaturday Or DiaFeriado(dtDataUltimo, strZonaTerritorial)
            dtDataUltimo = DateAdd(DateInterval.Day, -1, dtDataUltimo)
        End While
        Return dtDataUltimo
    End Function
    '----------------------------------------------------------------
    Public Function diasUteis(ByVal DataInicial As Date, ByVal DataFinal As Date) As Integer
        Dim rs As New DataTable
        Dim IntDiasNaoUteis As Integer
        Dim strSQL As String
        Dim I As Integer
        Dim intNumDias As Integer
        intNumDias = DiasSemanaEntreDatas(DataInicial, DataFinal)

        strSQL = " SELECT Data" _
            & " FROM FeriadosNacionais" _
            & " WHERE Data >= " & "'" & Format(DataInicial, "yyyy-MM-dd") _
            & "' AND Data <= " & "'" & Format(DataFinal, "yyyy-MM-dd") & "'"
        rs = LigacaoFastOLEDB.FastExecReader(strSQL)


        IntDiasNaoUteis = 0
        I = 0

        While I <= rs.Rows.Count - 1
            'Se o feriado é ao fds não contabiliza
            If Weekday(CDate(rs.Rows(I)("Data"))) >= 2 And Weekday(CDate(rs.Rows(I)("Data"))) <= 6 Then
                IntDiasNaoUteis = IntDiasNaoUteis + 1
            End If
            I = I + 1
        End While
        Return intNumDias - IntDiasNaoUteis
    End Function

    '14-05-2013 não encontrei "DateTimediff"
    'Conta apenas semanas 
    Public Function DiasSemanaEntreDatas(ByVal DataInicial As Date, ByVal DataFinal As Date) As Integer
        Dim dtDataTmp As Date
        Dim dtDataAux As Date
        Dim intNumDias As Integer
        Dim intTmpI As Integer
        Dim intACIJ As Integer
        Dim intACIJFinal As Integer
        Dim I As Integer
        intNumDias = DateAndTime.DateDiff("d", DataInicial, DataFinal) + 1
        intACIJ = intNumDias \ 7
        intACIJFinal = intACIJ * 5
        dtDataAux = DateAdd("d", intACIJ * 7, DataInicial)
        intTmpI = (intNumDias - (intACIJ * 7))
        For I = 0 To intTmpI - 1
            dtDataTmp = DateAdd("d", I, dtDataAux)
            If Weekday(dtDataTmp) <> vbSaturday And Weekday(dtDataTmp) <> vbSunday Then
                intACIJFinal = intACIJFinal + 1
            End If
        Next I
        Return intACIJFinal
    End Function

    '12-8-2010
    'Temfalta
    Public Function temFalta(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal HorasFalta As Date, ByRef temfaltaJustificada As Boolean, ByVal strUnidadeTempo As String) As Boolean
        Dim rs As New DataTable
        Dim I As Integer
        Dim strSQL, strf As String
        Dim blnResultado As Boolean
        Dim strASPAS As String
        On Error GoTo ErrorHandler
        blnResultado = False
        If DataHoraIni = CDate(Nothing) Then Return blnResultado
        If BaseSqlCronos <> "" Then strASPAS = "'" Else strASPAS = "#"
        'temos falta Justificada a partir duma hora do dia
        If DateAndTime.Hour(DataHoraIni) = 0 Then
            strSQL = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora " _
            & " FROM HorasEmpregado " _
            & " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) _
            & " AND (" & strASPAS & Format(DataHoraIni, "yyyy-MM-dd") & strASPAS & " Between HorasEmpregado.DataInicio " _
            & " AND HorasEmpregado.DataFim Or (HorasEmpregado.Data = " & strASPAS & Format(DataHoraIni, "yyyy-MM-dd") & strASPAS & ")) " _
            & "ORDER BY HorasEmpregado.DataInicio"
        Else
            strSQL = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora " _
            & " FROM HorasEmpregado " _
            & " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) _
            & " AND " & strASPAS & Format(DataHoraIni, "yyyy-MM-dd HH:mm") & strASPAS _
            & " Between HorasEmpregado.DataInicio " _
            & " AND HorasEmpregado.DataFim " _
            & "ORDER BY HorasEmpregado.DataInicio"


        End If

        rs = LigacaoFastOLEDB.FastExecReader(strSQL)


        blnResultado = False
        I = 0
        While I < rs.Rows.Count
            'temos validade
            If DateAndTime.DateDiff(DateInterval.Day, CDate(rs.Rows(I)("DataInicio")), CDate(rs.Rows(I)("DataFim"))) >= 1 Then
                'ver as horas
                If Format((rs.Rows(I)("Horas")), "HH:mm") < Format(HorasFalta, "HH:mm") And (DateAndTime.DatePart(DateInterval.Day, CDate(rs.Rows(I)("Data"))) = DateAndTime.DatePart(DateInterval.Day, DataHoraIni) Or DateAndTime.DatePart(DateInterval.Day, CDate(rs.Rows(I)("Data"))) = DateAndTime.DatePart(DateInterval.Day, CDate(rs.Rows(I)("DataFim")))) And strUnidadeTempo <> "2" Then
                    'falta menor que temos de ocupar  a partir desta data hora
                    DataHoraIni = SomaDataHora(CDate(rs.Rows(I)("DataInicio")), CDate(rs.Rows(I)("Horas")), 1)
                    HorasFalta = DateTimeDif(CDate(rs.Rows(I)("Horas")), HorasFalta)
                    blnResultado = True
                Else
                    'falta maior que todas as nossas
                    'ver se tem tudo.
                    If Format(DataHoraIni, "yyyy-MM-dd HH:mm") = Format(rs.Rows(I)("DataInicio"), "yyyy-MM-dd HH:mm") Then
                        blnResultado = True
                    Else
                        ' The absence counts as covered when start plus missing hours runs past
                        ' the record's DataFim, again compared as formatted text.
                        If Format(SomaDataHora(DataHoraIni, HorasFalta, 1), "yyyy-MM-dd HH:mm") > Format(rs.Rows(I)("DataFim"), "yyyy-MM-dd HH:mm") Then
                            HorasFalta = DateTimeDif(CDate(rs.Rows(I)("Horas")), HorasFalta)
                            blnResultado = True

                        Else
                            blnResultado = False
                        End If
                    End If
                End If

            End If
            ' The first matching record decides, and the loop stops there.
            If blnResultado Then Exit While
            I = I + 1
        End While

        '18-2-2008 efectuado calculo completo 
        temfaltaJustificada = blnResultado

        rs.Clear()
Saida:
        Return blnResultado
ErrorHandler:
        If MsgOk = False Then
            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemFalta() " & Err.Description)
        Else
            Call MsgBox(Err.Description)
        End If
        Resume Saida
    End Function

End Module
End Namespace
