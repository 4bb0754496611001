Namespace LordaVex

''' <summary>
''' Shared helpers used across the application: clock-time arithmetic on DateTime values, date text
''' normalised into SQL literals, SQL built as strings and run through
''' LordaVex.DAL.OLEDB.LigacaoFastOLEDB, punch and work-order recording, month open/close checks,
''' and calls to a SOAP service. Most failures end up as text lines written by GravaLinha, either to
''' ErrosWS.txt under Principal.DirectoriaAplicacao or to .\Backup.txt. Some are shown with MsgBox
''' instead, depending on Principal.MsgOk.
''' </summary>
Public Module FuncoesWeb

    Public Const OBJ_PESSOAL As Integer = 40
    ''' <summary>
    ''' CriaObjecto passes this as the TipoData value when RegistaDataObjecto records the creation
    ''' date of a new object.
    ''' </summary>
    Public Const DATA_CRIACAO As Integer = 0

    Private Declare Function GetComputerNameA Lib "kernel32" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Returns the difference dtData2 - dtData1 as a clock time, prefixed with the date part of
    ''' dtData2. The time is the last eight characters of TimeSpan.ToString, which is the hh:mm:ss
    ''' part when the span has no fractional seconds. Any day count is dropped, so 1 day 2 hours
    ''' gives 02:00:00. The result is built as "#date time#" text and returned through the DateTime
    ''' return type. Any error returns Nothing, the default DateTime.
    ''' </summary>
    Public Function DateTimeDif(dtData1 As DateTime, dtData2 As DateTime) As DateTime
        Dim tsDiff As TimeSpan = dtData2 - dtData1
        Dim TimeComputed As String
        Dim DataComputed As String
        Dim DateText As String()

        On Error GoTo Erro
        TimeComputed = Right(tsDiff.ToString(), 8)

        DataComputed = dtData2.ToString()
        DateText = DataComputed.Split(New Char() {" "c})
        DataComputed = DateText(0)
        ' ToString follows the current culture, and only a date token of exactly 10 characters
        ' (for example dd/MM/yyyy) is kept. Any other length leaves the time alone in the result.
        If Len(DataComputed) = 10 Then
            Return ("#" & DataComputed & " " & TimeComputed & "#")
        Else
            Return ("#" & TimeComputed & "#")
        End If
Erro:
        Return Nothing
    End Function


    ''' <summary>
    ''' Like DateTimeDif, but computes dtData1 - dtData2, returns only the hh:mm:ss magnitude and
    ''' reports the sign separately in intSinal. Example: dtData1 07:45 and dtData2 08:00 give
    ''' "-00:15:00". The result text is then "00:15:00" and intSinal becomes -1.
    ''' </summary>
    Public Function TimeDif(dtData1 As DateTime, dtData2 As DateTime, ByRef intSinal As Integer) As DateTime
        Dim tsDiff As TimeSpan = dtData1 - dtData2
        Dim TimeComputed As String

        On Error GoTo Erro
        TimeComputed = Right(tsDiff.ToString(), 8)
        ' TimeSpan text starts with '-' only for a negative span, so a zero difference counts as
        ' positive and sets 1.
        intSinal = CInt(IIf(Left(tsDiff.ToString(), 1) = "-", -1, 1))
        Return ("#" & TimeComputed & "#")
Erro:
    End Function

    ''' <summary>
    ''' Adds (Operador 1) or subtracts (Operador -1) the hours, minutes and seconds of dtData2 to or
    ''' from dtData1. The date part of dtData2 is ignored, so it acts as a duration. Example:
    ''' dtData1 09:00 and dtData2 01:30:00 give 10:30 on dtData1's date with Operador 1, and 07:30
    ''' with -1. On an error the partly built value is returned.
    ''' </summary>
    Public Function SomaDataHora(dtData1 As DateTime, dtData2 As DateTime, ByVal Operador As Integer) As DateTime
        Dim tsDiff As TimeSpan = dtData1 - dtData2
        Dim resultado As DateTime

        On Error GoTo Erro
        resultado = DateAdd(DateInterval.Hour, Hour(dtData2) * Operador, dtData1)
        resultado = DateAdd(DateInterval.Minute, Minute(dtData2) * Operador, resultado)
        resultado = DateAdd(DateInterval.Second, Second(dtData2) * Operador, resultado)
        Return resultado
Erro:
        Return resultado
    End Function

    ''' <summary>
    ''' Same clock arithmetic as SomaDataHora, but a subtraction never goes below zero. When
    ''' Operador is -1 and dtHora1 is earlier than dtHora2, the result is CDate("00:00:00"),
    ''' midnight of DateTime's first day. Example: 02:00 minus 03:00 returns 00:00:00, while 05:00
    ''' minus 03:15 returns 01:45.
    ''' </summary>
    Public Function SomaHoras(dtHora1 As DateTime, dtHora2 As DateTime, ByVal Operador As Integer) As DateTime
        Dim resultado As DateTime

        On Error GoTo Erro
        resultado = CDate("00:00:00")
        If Operador = -1 And dtHora1 < dtHora2 Then
            Return resultado
        End If
        resultado = DateAdd(DateInterval.Hour, Hour(dtHora2) * Operador, dtHora1)
        resultado = DateAdd(DateInterval.Minute, Minute(dtHora2) * Operador, resultado)
        resultado = DateAdd(DateInterval.Second, Second(dtHora2) * Operador, resultado)
        Return resultado
Erro:
        Return resultado
    End Function

    ''' <summary>
    ''' Formats a duration stored as a DateTime offset from the OLE base date 1899-12-30 as total
    ''' hours and minutes, "H:mm". Values before the base are mirrored onto the positive side and
    ''' prefixed with '-'. Example: base plus 1 day 2 h 5 min gives "26:05". Base minus 1 h 30 min
    ''' gives DTotal1 = base plus 1 h 30 min and the text "-1:30".
    ''' </summary>
    Public Function strSomaHoras(ByVal Horas As DateTime) As String
        Dim ddData1 As Date
        ' The concatenated text is converted back to a Date, so ddData2 is midnight of 1899-12-30,
        ' the zero point of the OLE automation dates that DateTime.FromOADate uses elsewhere in
        ' this module.
        Dim ddData2 As Date = "1899-12-30 " & CDate("00:00:00")
        Dim DTotal1 As Date
        Dim DTotal As Date = Horas
        Dim DTotalTrabalhado As Date
        Dim STotalTrabalhado As String = ""
        Dim SMinutos As String

        If Horas < ddData2 Then DTotal1 = ddData2.Add(ddData2 - Horas) : DTotal = DTotal1
        ' Minutes under 10 get a leading zero; hours are never padded.
        If Minute(DTotal) < 10 Then
            SMinutos = "0"
        Else
            SMinutos = ""
        End If
        If Horas < ddData2 Then
            ' DateDiff "h" counts hour boundaries crossed from midnight of the base, which equals
            ' the whole hours elapsed; seconds are dropped.
            STotalTrabalhado = DateDiff("h", ddData2, DTotal1) & ":" & SMinutos & Minute(DTotal)
            STotalTrabalhado = "-" & STotalTrabalhado
        ElseIf Horas <> CDate("00:00:00") Then
            STotalTrabalhado = DateDiff("h", ddData2, DTotal) & ":" & SMinutos & Minute(DTotal)
        End If
        strSomaHoras = STotalTrabalhado
    End Function

    ''' <summary>
    ''' Parses hours text such as "8", "8:30", "8.30" or "-2:15" into a DateTime offset from the OLE
    ''' base date 1899-12-30, the form strSomaHoras reads back. The hour part is divided by 24 and
    ''' passed to DateTime.FromOADate, then the minute part is added. So "8.30" gives 1899-12-30
    ''' 08:30 and "26:15" gives 1899-12-31 02:15. The parameter is untyped, so Split and Trim on it
    ''' are late-bound calls. The text "0" returns CDate("00:00:00") unchanged.
    ''' </summary>
    Function ConverteHorasData(ByVal strHoras) As DateTime
        Dim data As DateTime
        Dim diferencaMinutos As Double
        Dim dat As DateTime
        Dim sinalHorarioNoturno As Integer

        data = CDate("00:00:00")
        If strHoras = "0" Then GoTo Erro
        If InStr(strHoras, "-") <> 0 Then
            sinalHorarioNoturno = -1
        Else
            sinalHorarioNoturno = 1
        End If
        ' Every minus sign is removed before parsing; the sign was already captured in
        ' sinalHorarioNoturno.
        strHoras = StrTran(strHoras, "-", "", 0, 0)
        If InStr(strHoras, ".") <> 0 Then
            dat = DateTime.FromOADate(Val(strHoras.Split(".")(0).trim) / 24)
            dat = DateAdd(DateInterval.Minute, Val(strHoras.Split(".")(1).trim), dat)
        ElseIf InStr(strHoras, ":") <> 0 Then
            dat = DateTime.FromOADate(Val(strHoras.Split(":")(0).trim) / 24)
            dat = DateAdd(DateInterval.Minute, Val(strHoras.Split(":")(1).trim), dat)
        Else
            dat = DateTime.FromOADate(Val(strHoras.trim) / 24)
        End If
        ' Formatting to "yyyy-MM-dd HH:mm" and converting back truncates the value to whole
        ' minutes.
        data = CDate(Format(dat, "yyyy-MM-dd HH:mm"))
        ' A negative value is mirrored around the base date by subtracting twice its distance in
        ' minutes. Example: "8:30" is 510 minutes after the base, so "-8:30" moves back 1020
        ' minutes to 1899-12-29 15:30, which is 510 minutes before the base.
        If sinalHorarioNoturno = -1 Then data = DateAdd(DateInterval.Minute, -2 * DateDiff(DateInterval.Minute, DateTime.FromOADate(0), data), data)
        diferencaMinutos = DatePart(DateInterval.Day, data) * 24 + Minute(data) * 60
Erro:
        Return data
    End Function

    ''' <summary>
    ''' Returns the time elapsed from dtDataHoraInicio to dtDataHoraFim as a DateTime. When the two
    ''' are more than one calendar day apart, only the end's clock time is used, placed on the start
    ''' date or the day after, so the span never exceeds one day. Spans of 24 hours or more
    ''' (possible when the dates are exactly one day apart) come back as an offset from 1899-12-30.
    ''' Shorter spans are built as "#H:M#" text and converted with CDate. An end at or before the
    ''' start returns CDate("00:00:00").
    ''' </summary>
    Function NumeroHoras(dtDataHoraInicio As DateTime, dtDataHoraFim As DateTime) As DateTime
        Dim dataAux As DateTime
        Dim nHorasAux As Integer
        Dim horasTrabalhadas As DateTime
        Dim nHoras As Double
        Dim dataInic As DateTime

        horasTrabalhadas = CDate("00:00:00")
        nHoras = 0
        dataAux = dtDataHoraFim
        If DateDiff(DateInterval.Day, dtDataHoraInicio, dtDataHoraFim) > 1 Then
            ' Example: a start on day 1 at 22:00 and an end on day 4 at 06:00 give day 1 06:00.
            ' That is before the start, so it moves to day 2 06:00, and the span is 480 minutes, 8
            ' hours.
            dataAux = CDate(Format(dtDataHoraInicio, "dd-MM-yyyy") & " " & Format(dtDataHoraFim, "HH:mm"))
            If dataAux < dtDataHoraInicio Then
                dataAux = DateAdd(DateInterval.Day, 1, dataAux)
            End If
        End If
        If dtDataHoraInicio < dataAux Then
            nHoras = DateDiff(DateInterval.Minute, dtDataHoraInicio, dataAux)
            nHorasAux = CInt(Int(nHoras / 60))
            ' Example: 08:00 to 10:00 on the next day is 1560 minutes, 26 whole hours, so the
            ' result is 1899-12-31 02:00 rather than a clock time.
            If nHorasAux > 23 Then
                dataInic = CDate("1899-12-30 " & CDate("00:00:00"))
                horasTrabalhadas = DateAdd(DateInterval.Minute, nHoras, dataInic)
            Else
                horasTrabalhadas = CDate(String.Concat("#", CStr(Int(nHoras / 60)), ":", CStr(Int(nHoras Mod 60)), "#"))
            End If
        End If

        Return horasTrabalhadas
    End Function

    ''' <summary>
    ''' Uses the same day folding as NumeroHoras, but every positive span is returned as an offset
    ''' from 1899-12-30. So 8 hours gives 1899-12-30 08:00 and 26 hours gives 1899-12-31 02:00,
    ''' which is what strSomaHoras formats.
    ''' </summary>
    Function NumeroHoras2(dtDataHoraInicio As DateTime, dtDataHoraFim As DateTime) As DateTime
        Dim dataAux As DateTime
        Dim nHorasAux As Integer
        Dim horasTrabalhadas As DateTime
        Dim nHoras As Double
        Dim dataInic As DateTime

        horasTrabalhadas = CDate("00:00:00")
        nHoras = 0
        dataAux = dtDataHoraFim
        If DateDiff(DateInterval.Day, dtDataHoraInicio, dtDataHoraFim) > 1 Then
            dataAux = CDate(Format(dtDataHoraInicio, "dd-MM-yyyy") & " " & Format(dtDataHoraFim, "HH:mm"))
            If dataAux < dtDataHoraInicio Then
                dataAux = DateAdd(DateInterval.Day, 1, dataAux)
            End If
        End If
        If dtDataHoraInicio < dataAux Then
            nHoras = DateDiff(DateInterval.Minute, dtDataHoraInicio, dataAux)
            nHorasAux = CInt(Int(nHoras / 60))
            dataInic = CDate("1899-12-30 " & CDate("00:00:00"))
            horasTrabalhadas = DateAdd(DateInterval.Minute, nHoras, dataInic)
        End If

        Return horasTrabalhadas
    End Function

    ''' <summary>
    ''' Adds the clock part of two fixed instants built from tick counts, through SomaHoras with
    ''' Operador 1; an error returns Nothing, the default DateTime.
    ''' </summary>
    Function DateTimeSum2() As DateTime
        Dim dta1 As DateTime = New DateTime(635559588000000000L)
        Dim dta2 As DateTime = New DateTime(635559984000000000L)

        On Error GoTo Erro
        Return SomaHoras(dta1, dta2, 1)
Erro:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the local host name as reported by System.Net.Dns.
    ''' </summary>
    Public Function NomeComputador() As String
        Dim strComputador As String

        strComputador = System.Net.Dns.GetHostName
        Return strComputador
    End Function

    ''' <summary>
    ''' Reads NomeEmpresa from the first row of sisConfiguracaoGeral. No rows, a null value that
    ''' cannot be assigned to the String, or any other failure all yield an empty string, since the
    ''' exception is caught and discarded.
    ''' </summary>
    Public Function NomeEmpresa() As String
        Dim strNome As String = ""
        Dim rsT As New DataTable
        Dim strSql As String

        Try
            strSql = "SELECT NomeEmpresa FROM sisConfiguracaoGeral"
            rsT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            If rsT.Rows.Count = 0 Then
                strNome = ""
            Else
                strNome = rsT.Rows(0)(0)
            End If
        Catch Exc As Exception
        End Try
        Return strNome

    End Function

    ''' <summary>
    ''' Returns, as text, the first column of the first row of SELECT Campo FROM Tabela, with WHERE
    ''' Condicao added only for a non-empty Condicao. No row or a null value gives
    ''' CStr(ValorDefeito). The String is returned inside an Object, so callers such as CriaObjecto
    ''' and InserirRegistoPontoObra compare it with 0 through late-bound conversion. On an error the
    ''' SQL and message are appended to ErrosWS.txt, and the function returns Nothing.
    ''' </summary>
    Public Function LerCampoTabela(Tabela As String, Campo As String, Condicao As String, ValorDefeito As Object) As Object
        Dim strValor As String = ""
        Dim rsT As New DataTable
        Dim strSql As String

        On Error GoTo TrataErro
        strSql = "SELECT " & Campo & " FROM " & Tabela
        If Condicao <> "" Then strSql = strSql & " Where " & Condicao
        rsT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If rsT.Rows.Count = 0 Then
            strValor = CStr(ValorDefeito)
        Else
            strValor = CStr(IIf(IsDBNull(rsT.Rows(0)(0)), ValorDefeito, rsT.Rows(0)(0)))
        End If
        rsT.Clear()
        Return strValor
TrataErro:
        GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " LerCampoTabela(" & strSql & "), Erro: " & Err.Description)
    End Function

    ''' <summary>
    ''' Converts a color packed as red in the low byte, green in the next and blue in the third into
    ''' "#RRGGBB" text. Example: 255 gives "#FF0000", 65280 gives "#00FF00" and 16711680 gives
    ''' "#0000FF". Each byte is left-padded to two hex digits by rshift, so 4 becomes "04".
    ''' </summary>
    Public Function ConverterCorRGB(ByVal Valor As Long) As String
        Dim Azul As Byte, Verde As Byte, Vermelho As Byte

        Vermelho = CByte(Valor Mod 256)
        Verde = CByte(Int(Valor / 256) Mod 256)
        Azul = CByte(Int(Valor / 256 / 256) Mod 256)

        ConverterCorRGB = "#" & rshift(Hex(Vermelho), "0", 2) & rshift(Hex(Verde), "0", 2) & rshift(Hex(Azul), "0", 2)
    End Function

    ''' <summary>
    ''' Builds the text of a WHERE clause, without the keyword, from the OpcoesFiltrosLinhas rows of
    ''' filter Filtro in Contador order. Rows whose Valor is "?" take their value from strValores at
    ''' the row's 1-based position, so strValores(0) is never read and the array needs one element
    ''' per row after it. That value is also saved back as ValorAnterior. Rows whose final value is
    ''' empty add nothing, and a filter with no rows returns "".
    ''' </summary>
    Public Function CriaFiltro(Filtro As Integer, strValores() As String) As String
        Dim strFiltro As String
        Dim rs As New DataTable
        Dim strSql As String
        Dim intTotalLinhas As Integer
        Dim i As Integer = 1
        Dim rsT As New DataTable
        Dim NovoValor As String

        strSql = "SELECT Parenteses1, OpcoesCampos.Descricao, OpcoesFiltrosLinhas.Campo, Tipo," &
            " Operador, FixaFiltrosOperadores.Descricao AS DescricaoOperador, Valor, Parenteses2," &
            " FixaFiltrosCondicoes.Conjuncao, Contador, ValorAnterior" &
            " FROM OpcoesCampos INNER JOIN (FixaFiltrosOperadores INNER JOIN" &
            " (FixaFiltrosCondicoes RIGHT JOIN OpcoesFiltrosLinhas ON FixaFiltrosCondicoes.Codigo = OpcoesFiltrosLinhas.Conjuncao)" &
            " ON FixaFiltrosOperadores.Codigo = OpcoesFiltrosLinhas.Condicao)" &
            " ON (OpcoesCampos.Campo = OpcoesFiltrosLinhas.Campo) AND (OpcoesCampos.Opcao = OpcoesFiltrosLinhas.Opcao)"

        Dim strSqlFiltro = strSql & " WHERE OpcoesFiltrosLinhas.Filtro=" & Filtro & " ORDER BY Contador;"

        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlFiltro)
        strFiltro = ""
        If rs.Rows.Count = 0 Then Return strFiltro
        Dim strParenteses1 As String
        Dim strParenteses2 As String
        Dim strConjuncao As String
        Dim strOperador As String
        Dim strSql1 As String
        Dim strValor As String
        Dim rsT1 As DataTable
        Dim strTipo As Object

        strParenteses1 = ""
        strParenteses2 = ""
        intTotalLinhas = 0
        i = 1
        While i <= rs.Rows.Count
            intTotalLinhas += 1
            ' In a "?" value, '*' is turned into the SQL wildcard '%'. An empty value stores Null
            ' as ValorAnterior and is then left out of the clause.
            If rs.Rows(i - 1)("Valor") = "?" Then
                strValor = strValores(i)
                strValor = Replace(strValor, "*", "%")
                If strValor <> "" Then
                    strSql1 = "Update OpcoesFiltrosLinhas Set ValorAnterior='" & Replace(strValor, "'", "''") & "'"
                Else
                    strSql1 = "Update OpcoesFiltrosLinhas Set ValorAnterior=Null"
                End If
                strSql1 = strSql1 & " WHERE OpcoesFiltrosLinhas.Filtro=" & Filtro & " And OpcoesFiltrosLinhas.Campo = '" & rs.Rows(i - 1)("Campo") & "'" & " And OpcoesFiltrosLinhas.Contador = " & rs.Rows(i - 1)("Contador")
                rsT1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql1)
            Else
                strValor = CStr(rs.Rows(i - 1)("Valor"))
            End If
            If strValor <> "" Then
                strTipo = rs.Rows(i - 1)("Tipo")
                ' Tipo selects the literal form. Tipo 0 is text: always quoted, with inner
                ' apostrophes doubled, unless it already starts with an apostrophe. Tipo 1 is
                ' quoted only when it holds a wildcard, so plain numbers stay bare. Tipo 2 is a
                ' date: it is first resolved by calcularValor when it starts with '=', then
                ' written as #MM-dd-yyyy HH:mm:ss#, while "Null" is left as it is.
                If strTipo = 0 Then
                    If Left(strValor, 1) <> "'" Then
                        strValor = "'" & Replace(strValor, "'", "''") & "'"
                    End If
                Else
                    If strTipo = 1 Then
                        If InStr(strValor, "*") > 0 Or InStr(strValor, "%") > 0 Then
                            strValor = "'" & Replace(strValor, "'", "''") & "'"
                        End If
                    Else
                        If strTipo = 2 Then
                            If Left(strValor, 1) = "=" Then
                                strValor = calcularValor(strValor)
                            End If
                            If Trim(strValor) <> "" And strValor <> "Null" Then
                                NovoValor = "#" & Format(CDate(strValor), "MM-dd-yyyy HH:mm:ss") & "#"
                                strValor = NovoValor
                            End If
                        End If
                    End If
                End If
                ' A quoted single space counts as empty. Example: Campo Descricao, Operador
                ' "Like", Tipo 0 and strValores(1) = "A*" add " Descricao Like ('A%')", surrounded
                ' by that row's Parenteses1 and Parenteses2.
                If Trim(strValor) <> "" And Trim(strValor) <> "' '" Then
                    strFiltro = strFiltro & strParenteses1 & rs.Rows(i - 1)("Parenteses1") & " " & rs.Rows(i - 1)("Campo") & " "
                    ' "Null" with "=" becomes Is Null, and a wildcard with "<>" becomes Not Like.
                    ' Everything else uses the stored operator with the value in parentheses.
                    If strValor = "Null" And rs.Rows(i - 1)("Operador") = "=" Then
                        strFiltro = strFiltro & " Is " & strValor
                    ElseIf (InStr(strValor, "*") <> 0 Or InStr(strValor, "%") <> 0) And rs.Rows(i - 1)("Operador") = "<>" Then
                        strFiltro = strFiltro & " Not Like  " & "(" & strValor & ")"
                    Else
                        strFiltro = strFiltro & rs.Rows(i - 1)("Operador") & " " & "(" & strValor & ")"
                    End If
                    strFiltro = strFiltro & rs.Rows(i - 1)("Parenteses2")
                    ' The conjunction of the row just written is placed before the next written
                    ' row. So the first condition has no leading conjunction, and the last row's
                    ' conjunction is never written.
                    strParenteses1 = " " & rs.Rows(i - 1)("Conjuncao") & " "
                End If
            End If
            i += 1
        End While
        Return strFiltro

    End Function

    ''' <summary>
    ''' Removes the leading '=' and returns the first day of the current month as computed by the
    ''' database, read through sisConfiguracaoGeral row Codigo=1. The text after '=' does not change
    ''' the query. Without that row the result is "", which makes CriaFiltro drop the condition.
    ''' </summary>
    Public Function calcularValor(strValor As String) As String
        Dim NCar As Integer
        Dim rs As New DataTable

        NCar = Len(strValor)
        strValor = Right(strValor, NCar - 1)
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("select DateSerial(Year(Date()),Month(Date()),1) As strValor From sisConfiguracaoGeral Where Codigo=1")
        If rs.Rows.Count = 0 Then
            Return ""
        End If
        Return rs.Rows(0).Item(0)
    End Function

    ''' <summary>
    ''' XORs each character of strInput with the key character at position lPos + 1, with lPos
    ''' starting at 0 and wrapping by Mod so the key repeats. A character whose code becomes 0 is
    ''' written as "?". After the loop, apostrophes become "?" and lowercase "l" becomes "-", so the
    ''' output holds no apostrophe that would end a quoted SQL text. An empty input returns "", and
    ''' an error returns Nothing.
    ''' </summary>
    Public Function Encriptar(strInput As String) As String
        Dim lAscii As Long
        Dim sChar As String
        Dim lLoop As Long
        Const KEY_SECRETA As String = "KEY_SECRETA"
        Dim lPos As Long

        ' Loop através da string de entrada
        On Error GoTo Erro
        For lLoop = 1 To Len(strInput)
            sChar = Chr(Asc(Mid(strInput, CInt(lLoop), 1)) Xor Asc(Mid(KEY_SECRETA, CInt(lPos + 1), 1)))
            If Asc(sChar) = 0 Then
                sChar = "?"
            End If
            Mid(strInput, CInt(lLoop), 1) = sChar
            lPos = (lPos + 1) Mod Len(KEY_SECRETA)
        Next
        strInput = strInput.Replace("'", "?")
        strInput = strInput.Replace("l", "-")
        Return strInput
Erro:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the IdObjecto of the row in strTabela matching strCriteria. An entry is created in
    ''' Objectos when that id is null, zero or not present there. The new id comes from
    ''' ProximoNumero and the description is cut to 50 characters. The id is written back to
    ''' strTabela only when alterarIdObjecto is True, and the creation date is recorded as
    ''' DATA_CRIACAO. No matching row returns 0; an error is logged and returns Nothing, which is 0
    ''' as Long.
    ''' </summary>
    Public Function CriaObjecto(intTipoObjecto As Integer, strDescricao As String, strTabela As String,
            strCriteria As String, Optional strDescricaoData As String = "", Optional lngCriadoPor As Object = 0, Optional alterarIdObjecto As Boolean = False) As Long

        Dim rsT As New DataTable
        Dim blnOk As Boolean
        Dim lngIdObjecto As Long = 0

        On Error GoTo TrataErro
        rsT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT IdObjecto FROM " & strTabela & " WHERE " _
                & strCriteria)
        If rsT.Rows.Count Then
            ' AndAlso binds tighter than OrElse, so this reads: null, or zero, or (not null and
            ' missing from Objectos). OrElse stops at the first true test, which keeps a DBNull
            ' value out of the comparison with 0 and out of the Objectos lookup.
            If (IsDBNull(rsT.Rows(0)(0)) = True) OrElse (rsT.Rows(0)(0) = 0) OrElse Not IsDBNull(rsT.Rows(0)(0)) _
                    AndAlso LerCampoTabela("Objectos", "IdObjecto", "IdObjecto=" & rsT.Rows(0)(0), 0) = 0 Then

                lngIdObjecto = ProximoNumero("IdObjecto", "Objectos")
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Insert into Objectos(IdObjecto, TipoObjecto, Descricao)" _
                        & " values(" & lngIdObjecto & "," & intTipoObjecto & ",'" _
                        & Left(strDescricao, 50) & "')")
                If alterarIdObjecto = True Then
                    LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update " & strTabela & " Set IdObjecto = " _
                            & lngIdObjecto & " Where " & strCriteria)
                End If
                blnOk = RegistaDataObjecto(lngIdObjecto, DATA_CRIACAO, Now(), strDescricaoData, lngCriadoPor, False)
            Else
                If Not IsDBNull(rsT.Rows(0)(0)) Then lngIdObjecto = CLng(rsT.Rows(0)(0))
                blnOk = True
            End If
        Else
            blnOk = True
        End If
        Return lngIdObjecto
TrataErro:
        GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " CriaObjecto() " & Err.Description)
        Return Nothing
    End Function

    ''' <summary>
    ''' With NovoRegisto False, updates the ObjectosDatas row for the same IdObjecto, TipoData and
    ''' NumeroEmpregado, or inserts one when none exists. With NovoRegisto True the SELECT has no
    ''' WHERE, and a row is always inserted. A dtData equal to CDate("00:00:00") is replaced by Now,
    ''' and the description is cut to 50 characters. The date is written as the #-delimited literal
    ''' from FormataStrData. An error returns Nothing, which is False.
    ''' </summary>
    Public Function RegistaDataObjecto(IdObjecto As Long, TipoData As Integer, dtData As DateTime, _
        strDescricao As String, lngCriadoPor As Long, NovoRegisto As Boolean) As Boolean
        Dim rs As New DataTable
        Dim dtDataRegisto As DateTime
        Dim lngCriador As Long
        Dim strCondicao As String

        On Error GoTo Erro
        If Not NovoRegisto Then
            strCondicao = " Where IdObjecto=" & IdObjecto & " And TipoData=" & TipoData & _
                " And NumeroEmpregado=" & lngCriadoPor
        Else
            strCondicao = ""
        End If
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select IdObjecto, TipoData, NumeroEmpregado, Data," _
                    & " Descricao From ObjectosDatas" & strCondicao)
        If dtData <> CDate("00:00:00") Then dtDataRegisto = dtData Else dtDataRegisto = Now()
        If NovoRegisto = True Or rs.Rows.Count = 0 Then
            If lngCriadoPor = 0 Then lngCriador = 0 Else lngCriador = lngCriadoPor
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Insert into ObjectosDatas(IdObjecto, TipoData, NumeroEmpregado, Descricao, Data)" _
                    & " values(" & IdObjecto & "," & TipoData & "," _
                    & lngCriador & ",'" & Left(strDescricao, 50) & "', " & FormataStrData(CStr(dtDataRegisto), "#") & ")")
            Return True
        ElseIf rs.Rows.Count Then
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update ObjectosDatas Set Descricao = '" & Left(strDescricao, 50) & "', Data=" & FormataStrData(CStr(dtDataRegisto), "#") & strCondicao)

        End If
        rs.Clear()
        Return True
Erro:
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns date/time text into "yyyy-MM-dd[ time]" wrapped in strSimbolo, for use as a SQL
    ''' literal. Any '#' is removed first, and the date separator is taken as '/', else '.', else
    ''' '-'. The culture's order comes from CStr of 31 January of the current year: a leading "31"
    ''' means day first, and "01" or "1/" means month first. Anything else uses day-or-year position
    ''' rules. Text whose first word has ':' or no separator is treated as a pure time.
    ''' </summary>
    Public Function FormataStrData(strDataHora As String, strSimbolo As String) As String
        Dim dataFinal As String = ""
        Dim strHora As String = ""
        Dim strDia As String = ""
        Dim strMes As String = ""
        Dim strAno As String = ""
        Dim strSeparador As String
        Dim DefFormatoData As String

        On Error GoTo Erro
        strDataHora = strDataHora.Replace("#", "")
        strDataHora = Trim(strDataHora)
        If InStr(strDataHora, "/") <> 0 Then
            strSeparador = "/"
        Else
            If InStr(strDataHora, ".") <> 0 Then
                strSeparador = "."
            Else
                strSeparador = "-"
            End If
        End If
        DefFormatoData = CStr(DateSerial(Year(Now), 1, 31))
        DefFormatoData = DefFormatoData.Replace("31", "")
        DefFormatoData = DefFormatoData.Replace("1", "")
        DefFormatoData = DefFormatoData.Replace(CStr(Year(Now)), "")
        Dim strSeparadorFormato As String
        strSeparadorFormato = Left(DefFormatoData, 1)
        Dim strData As String
        Dim strHoras As String
        strData = ""

        strHoras = ""
        Dim strData1 As String
        Dim strTemp As String
        strData1 = ""
        ' Only the first space-separated word is parsed as the date; the rest is appended
        ' afterwards as the time.
        If InStr(strDataHora, " ") <> 0 Then
            strData1 = strDataHora.Split(New Char() {" "c})(0)
        Else
            strData1 = Trim(strDataHora)
        End If
        If InStr(strData1, strSeparador) <> 0 And InStr(strData1, ":") = 0 Then
            ' Day first: a four-digit first or third part is the year, and a shorter one is the
            ' day. A two-digit year gets the first two digits of the current year prepended.
            If Left(CStr(DateSerial(Year(Now), 1, 31)), 2) = "31" Then
                If strData1.Split(CChar(strSeparador)).Length > 0 Then
                    If strData1.Split(CChar(strSeparador))(0).Length = 4 Then
                        strAno = strData1.Split(CChar(strSeparador))(0)
                    Else
                        strDia = strData1.Split(CChar(strSeparador))(0)
                    End If
                End If
                If strData1.Split(CChar(strSeparador)).Length > 1 Then
                    strMes = strData1.Split(CChar(strSeparador))(1)
                End If
                If strData1.Split(CChar(strSeparador)).Length > 2 Then
                    If strData1.Split(CChar(strSeparador))(2).Length = 4 Then
                        strAno = strData1.Split(CChar(strSeparador))(2)
                    Else
                        strDia = strData1.Split(CChar(strSeparador))(2)
                    End If
                End If
                If strAno.Split(New Char() {" "c}).Length > 1 Then
                    strAno = strAno.Split(New Char() {" "c})(0)
                End If
                If Len(strAno) = 2 Then
                    strAno = Left(CStr(Year(Now)), 2) & strAno
                End If
                ' If the day part came out four digits long, day and year are exchanged.
                If Len(strDia) = 4 Then
                    strTemp = strDia
                    strDia = strAno
                    strAno = strTemp
                End If
            ElseIf Left(CStr(DateSerial(Year(Now), 1, 31)), 2) = "01" Or Left(CStr(DateSerial(Year(Now), 1, 31)), 2) = "1/" Then
                ' Month first: with '-' and a four-digit first part the text is read as
                ' year-month-day, and with '-' otherwise as day-month-year. With '/' or '.' it is
                ' read as month-day-year. Left(…, 4) keeps at most four characters of the last
                ' part.
                If strSeparador = "-" Then
                    If Len(strData1.Split(CChar(strSeparador))(0)) = 4 Then
                        If strData1.Split(CChar(strSeparador)).Length > 0 Then
                            strAno = strData1.Split(CChar(strSeparador))(0)
                        End If
                        If strData1.Split(CChar(strSeparador)).Length > 1 Then
                            strMes = strData1.Split(CChar(strSeparador))(1)
                        End If
                        If strData1.Split(CChar(strSeparador)).Length > 2 Then
                            strDia = Left(strData1.Split(CChar(strSeparador))(2), 4)
                        End If
                    Else
                        If strData1.Split(CChar(strSeparador)).Length > 0 Then
                            strDia = strData1.Split(CChar(strSeparador))(0)
                        End If
                        If strData1.Split(CChar(strSeparador)).Length > 1 Then
                            strMes = strData1.Split(CChar(strSeparador))(1)
                        End If
                        If strData1.Split(CChar(strSeparador)).Length > 2 Then
                            strAno = Left(strData1.Split(CChar(strSeparador))(2), 4)
                        End If
                    End If
                Else
                    If strData1.Split(CChar(strSeparador)).Length > 0 Then
                        strMes = strData1.Split(CChar(strSeparador))(0)
                    End If
                    If strData1.Split(CChar(strSeparador)).Length > 1 Then
                        strDia = strData1.Split(CChar(strSeparador))(1)
                    End If
                    If strData1.Split(CChar(strSeparador)).Length > 2 Then
                        strAno = Left(strData1.Split(CChar(strSeparador))(2), 4)
                    End If
                End If
            Else
                If strData1.Split(CChar(strSeparador)).Length > 0 Then
                    If strData1.Split(CChar(strSeparador))(0).Length = 4 Then
                        strAno = strData1.Split(CChar(strSeparador))(0)
                    Else
                        strDia = strData1.Split(CChar(strSeparador))(0)
                    End If
                End If
                If strData1.Split(CChar(strSeparador)).Length > 1 Then
                    strMes = strData1.Split(CChar(strSeparador))(1)
                End If
                If strData1.Split(CChar(strSeparador)).Length > 2 Then
                    If strData1.Split(CChar(strSeparador))(2).Length = 4 Then
                        strAno = strData1.Split(CChar(strSeparador))(2)
                    Else
                        strDia = strData1.Split(CChar(strSeparador))(2)
                    End If
                End If
                If strAno = "" Then strAno = CStr(Year(Now))
            End If
            If InStr(strDataHora, " ") <> 0 Then
                strHoras = " " & Mid(strDataHora, InStr(strDataHora, " ") + 1)
            End If
            If strAno = "" Then strAno = CStr(Year(Now))
            ' Month and day are padded to two digits; splitting on the separator keeps the length
            ' check on the part before any further separator.
            If strMes.Split(CChar(strSeparador))(0).Length = 1 Then
                strMes = "0" & strMes
            End If
            If strDia.Split(CChar(strSeparador))(0).Length = 1 Then
                strDia = "0" & strDia
            End If
            ' The full date is returned only when both month and day are nonzero. Otherwise, text
            ' of up to five characters containing '.' is read as a time on 1899-12-30, with '.'
            ' turned into ':'.
            If Val(strMes) <> 0 And Val(strDia) <> 0 Then
                Return strSimbolo & strAno & "-" & strMes & "-" & strDia & strHoras & strSimbolo
            ElseIf InStr(strDataHora, ".") > 0 And Len(strDataHora) <= 5 Then
                Return strSimbolo & "1899-12-30 " & strDataHora.Replace(".", ":") & strSimbolo
            End If
        ElseIf strDataHora <> "" And strDataHora <> "00:00:00" Then
            Return strSimbolo & "1899-12-30 " & validaHorasMinutos(strDataHora) & strSimbolo

        ElseIf strDataHora <> "" Then
            Return strSimbolo & strDataHora & strSimbolo

        End If
        Return dataFinal
Erro:
        ' Errors are recorded through RegistaAccao, and the function returns "".
        RegistaAccao("Web - FormataStrData() Erro: " & Err.Description)
        Return dataFinal
    End Function

    ''' <summary>
    ''' Normalises hours text to a clock time: '.' and ',' become ':', the hour is the part before
    ''' the first ':', and the minutes are the first two characters after it, defaulting to "00".
    ''' Examples: "8.5" gives TimeValue("8:5"), which is 08:05; "8,30" gives 08:30; "7" gives 07:00.
    ''' The result is CStr of a Date, so its text follows the current culture's time format.
    ''' </summary>
    Public Function validaHorasMinutos(strHora As String) As String
        Dim strResultado As String
        Dim strHoras As String
        Dim strMinutos As String
        Dim res As String

        Dim aux As String
        Dim aux1 As String

        On Error GoTo Erro
        aux = StrTran(strHora, ".", ":", 0, 0)
        aux1 = StrTran(aux, ",", ":", 0, 0)
        strHoras = aux1.Split(New Char() {":"c})(0)
        strMinutos = "00"
        If InStr(aux1, ":") > 0 Then
            strMinutos = Mid(aux1.Split(New Char() {":"c})(1), 1, 2)
        End If
        res = CStr(TimeValue(strHoras & ":" & strMinutos))
        Return res
' On an error res becomes midnight, and Resume Next continues after the failing statement. When
' TimeValue is the one that fails, that next statement is Return res, so unreadable text yields
' midnight.
Erro:
        res = CStr(TimeValue("00:00"))
        Resume Next
    End Function

    ''' <summary>
    ''' Writes a DateTime as "yyyy-MM-dd HH:mm:ss" by padding each component to two digits, whatever
    ''' the culture. A value equal to 00:00:00 on DateTime's first day is instead returned as its
    ''' culture text, through the String return type.
    ''' </summary>
    Public Function DataInglesaString(Data As DateTime) As String
        Dim Ano As String
        Dim Dia As String
        Dim Mes As String
        Dim Hor As String
        Dim Min As String
        Dim Seg As String

        If Data = "00:00:00" Then Return Data
        Ano = Data.Year
        Mes = Data.Month
        Dia = Data.Day
        Hor = Data.Hour
        Min = Data.Minute
        Seg = Data.Second
        If Mes.Length = 1 Then
            Mes = "0" & Mes
        End If
        If Dia.Length = 1 Then
            Dia = "0" & Dia
        End If
        If Hor.Length = 1 Then
            Hor = "0" & Hor
        End If
        If Min.Length = 1 Then
            Min = "0" & Min
        End If
        If Seg.Length = 1 Then
            Seg = "0" & Seg
        End If
        Return Ano & "-" & Mes & "-" & Dia & " " & Hor & ":" & Min & ":" & Seg
    End Function

    ''' <summary>
    ''' Returns the next key for strCampo in strTabela, optionally limited by Criteria. intTipo 1
    ''' reads Max and adds 1: an empty table gives 1, and a maximum of 0 with PrimeiroNumero 0 stays
    ''' 0. Any other intTipo reads Min and counts down: a minimum of -5 gives -6, while an empty
    ''' table or a positive minimum gives -1. A nonzero Inicio raises any smaller result to Inicio.
    ''' Any error returns 0.
    ''' </summary>
    Public Function ProximoNumero(strCampo As String, strTabela As String, Optional intTipo As Integer = 1, _
            Optional Criteria As String = "", Optional Inicio As Long = 0, Optional PrimeiroNumero As Long = 1) As Long
        Dim rsT As New DataTable
        Dim resultado As Long
        Dim strSql As String

        On Error GoTo TrataErro
        If intTipo = 1 Then
            strSql = "SELECT Max(" & strCampo & ") AS Ultimo FROM " & strTabela
        Else
            strSql = "SELECT Min(" & strCampo & ") AS Ultimo FROM " & strTabela
        End If
        ' Criteria > "" is a string comparison that is true for any non-empty text.
        If Criteria > "" Then strSql = strSql & " WHERE " & Criteria
        rsT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If intTipo = 1 Then
            If IsDBNull(rsT.Rows(0)("Ultimo")) Then
                resultado = 1
            Else
                ' Example: a maximum of 41 gives 42, and a maximum of 0 with the default
                ' PrimeiroNumero 1 gives 1.
                resultado = CLng(rsT.Rows(0)("Ultimo")) + IIf((CLng(rsT.Rows(0)("Ultimo")) = 0) And (PrimeiroNumero = 0), 0, 1)
            End If
        Else
            If IsDBNull(rsT.Rows(0)("Ultimo")) Then
                resultado = -1
            Else
                If CLng(rsT.Rows(0)("Ultimo")) > 0 Then
                    resultado = -1
                Else
                    resultado = CLng(rsT.Rows(0)("Ultimo")) - 1
                End If
            End If
        End If
        If Inicio <> 0 Then
            If resultado < Inicio Then
                resultado = Inicio
            End If
        End If
CONTINUA:
        Return resultado
TrataErro:
        resultado = 0
        Resume CONTINUA
    End Function

    ''' <summary>
    ''' Runs UPDATE Tabela SET NomeCampo=valorCampo WHERE Condicao, inserting valorCampo as written,
    ''' so text values must already carry their quotes. Returns True when the statement runs. Errors
    ''' 3022 and 3146 return False without a message. Other errors are logged to ErrosWS.txt when
    ''' Principal.MsgOk is 0, or shown with MsgBox otherwise, and the function then returns False.
    ''' </summary>
    Public Function AlteraCampoTabela(Tabela As String, NomeCampo As String, valorCampo As Object, Condicao As Object) As Boolean
        Dim strSql As String
        Dim lngRegistosAfectados As Long
        Dim blnOk As Boolean = False

        On Error GoTo TrataErro

        strSql = "Update " & Tabela & " Set " & NomeCampo & "=" & valorCampo & " WHERE " & Condicao
        lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
        blnOk = True

        Return blnOk
TrataErro:
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Return False
        Else
            If Principal.MsgOk = 0 Then
                GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " AlteraCampoTabela(). ")
            Else
                MsgBox(Err.Description)
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends strLinha plus CR LF to strFicheiro through a free file number from FreeFile.
    ''' OpenMode.Append creates the file when it is missing. Print adds no line ending of its own,
    ''' hence the explicit Chr(13) &amp; Chr(10). Every error is skipped with Resume Next, so the
    ''' function always reports True.
    ''' </summary>
    Public Function GravaLinha(strFicheiro As String, strLinha As String) As Boolean
        Dim intFicheiro As Integer
        Dim strErro As String

        On Error GoTo TrataErro
        GravaLinha = True
        intFicheiro = FreeFile()
        FileOpen(intFicheiro, strFicheiro, OpenMode.Append)
        Print(intFicheiro, CStr(strLinha & Chr(13) & Chr(10)))
        FileClose(intFicheiro)
        Exit Function
TrataErro:
        Resume Next
    End Function

    ''' <summary>
    ''' Has two modes. With ColunaIni 0 it replaces every occurrence of strBusca, so ("12:30", ":",
    ''' ".") gives "12.30". With ColunaIni above 0 it overwrites Digitos characters at ColunaIni
    ''' once, padding the replacement with spaces to Digitos. So ("ABCDEF", "", "XY", 3, 4) gives
    ''' "AB" &amp; "XY  " &amp; "", which is "ABXY  ". When nothing is found and strOrigem is blank,
    ''' the replacement alone is returned.
    ''' </summary>
    Public Function StrTran(strOrigem As String, strBusca As String, strSubstituicao As String, _
            Optional ColunaIni As Integer = 0, Optional Digitos As Integer = 0) As String
        Dim strResultado As String
        Dim k As Integer
        Dim intPosicaoBusca As Integer

        On Error GoTo TrataErro
        strResultado = ""
        If Not IsDBNull(strOrigem) Then
            strResultado = strOrigem
        End If
        If (ColunaIni = 0) Then
            intPosicaoBusca = InStr(strResultado, strBusca)
            k = Len(strBusca)
        Else
            If (Len(strSubstituicao) < Digitos) Then
                strSubstituicao = strSubstituicao & Space(Digitos - Len(strSubstituicao))
            End If
            intPosicaoBusca = ColunaIni
            k = Digitos
        End If
        If intPosicaoBusca > 0 Then
            While (intPosicaoBusca > 0) ' Localiza strBusca e substitui pela strSubstituicao
                strResultado = Left(strResultado, intPosicaoBusca - 1) & strSubstituicao & Mid(strResultado, intPosicaoBusca + k)
                ' Verifica se ha mais strBusca para substituir, apenas quando nao esta a usar os digitos
                If (InStr(strSubstituicao, strBusca) = 0) And (ColunaIni = 0) Then
                    intPosicaoBusca = InStr(strResultado, strBusca)
                Else
                    intPosicaoBusca = 0
                End If
                k = Len(strBusca)
            End While
        Else
            ' Tratamento de erro (strOrigem vazia)
            If Trim(strOrigem) = "" And strSubstituicao <> "" Then
                strResultado = strSubstituicao
            End If
        End If
Continua:
        Return strResultado
TrataErro:
        ' The error text is shown only when Principal.MsgOk is nonzero; the text built so far is
        ' returned either way.
        If Principal.MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        Resume Continua
    End Function

    ''' <summary>
    ''' Right-aligns Variavel to at least Comp characters by left-padding with strChar. Surrounding
    ''' spaces are trimmed first, and longer text comes back unchanged. Example: ("A", "0", 2)
    ''' becomes " A", then its one leading space is replaced by "0", giving "0A".
    ''' </summary>
    Public Function rshift(Variavel As String, strChar As String, Comp As Integer) As String
        Variavel = Trim(Variavel)
        If Len(Variavel) < Comp Then Variavel = StrDup(Comp - Len(Variavel), " ") & Variavel
        Return StrDup(Len(Variavel) - Len(Trim(Variavel)), strChar) & Trim(Variavel)
    End Function

    ''' <summary>
    ''' Splits xString on Separador (";" when empty) into the caller's array, clearing every element
    ''' first; arrays are references, so the caller sees the pieces. "Maior=" and "Menor=" are
    ''' rewritten as "&gt;=" and "&lt;=" before splitting. When there are more pieces than slots,
    ''' the last slot takes the rest, separators included. Example: "a;b;c" into an array with
    ''' UBound 1 gives "a" and "b;c". The function's own value is set to "".
    ''' </summary>
    Public Function ConverteString(xString As String, xarray() As String, Separador As String) As Object
        Dim i As Integer
        Dim Funcao, Valor As String
        Dim lastpos As Integer
        Dim pos As Integer

        On Error GoTo TrataErro
        xString = xString.Replace("Maior=", ">=")
        xString = xString.Replace("Menor=", "<=")

        ConverteString = ""

        For i = 0 To UBound(xarray)
            xarray(i) = ""
        Next i

        If IsDBNull(Separador) Or Separador = "" Then
            Separador = ";"
        End If
        pos = InStr(xString, Separador)
        Dim Indice = 0
        If pos > 0 Then
            Valor = xString
            Do While pos > 0 And Indice < UBound(xarray)
                xarray(Indice) = Left(Valor, pos - 1)
                lastpos = Len(Valor)
                Valor = Mid(Valor, pos + 1)
                pos = InStr(Valor, Separador)
                Indice += 1
            Loop
            xarray(Indice) = Valor
        Else
            xarray(Indice) = xString
        End If
Continua:
        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        Resume Continua
    End Function

    ''' <summary>
    ''' Returns the last day of varData's month by taking the first of the next month and going back
    ''' one day, so February of a leap year gives day 29. The time of day is dropped.
    ''' </summary>
    Public Function UltimoDiaMes(ByVal varData As Date) As Date
        On Error Resume Next
        Dim varUltimoDia = DateAdd("m", 1, DateSerial(Year(varData), Month(varData), 1))
        UltimoDiaMes = DateAdd("d", -1, varUltimoDia)
    End Function

    ''' <summary>
    ''' Builds and runs INSERT INTO strTabela from a two-column array, where (i, 0) is a field name
    ''' and (i, 1) a value already written as a SQL literal. Pairs with an empty name or value are
    ''' skipped, and each used pair is blanked, so the caller's array comes back emptied. Returns
    ''' the rows affected, or the error number for most failures. intLinha tracks how far the method
    ''' got and appears in the log line.
    ''' </summary>
    Public Function InserirNovoRegisto(strTabela As String, ByRef strCampos As Object, _
                LerNumerosNaoIdentificados As Boolean, DevolveErro As Boolean) As Long
        Dim lngIdNovoRegisto As Long
        Dim rs As New DataTable
        Dim intFuncao As Integer
        Dim intSaida As Integer
        Dim lngAnoEfectivo As Long
        Dim lngAnoCivil As Long
        Dim Condicao As String
        Dim strRef As String = ""
        Dim strValores As String = ""
        Dim strSqlAccess As String
        Dim strCampoNome As String
        Dim i As Integer
        Dim SQLStatus As Long
        Dim RegistosAfectados As Long
        Dim intLinha As Integer
        Dim assunto As String
        Dim conteudo As String
        Dim tabelaAux(,) As String


        On Error GoTo TrataErro
        strRef = ""
        strValores = ""
        intLinha = 1
        tabelaAux = New String(4, 4) {}
        For i = 0 To UBound(strCampos)
            If strCampos(i, 0) <> "" And strCampos(i, 1) <> "" Then
                If strCampos(i, 0) = "NumeroEmpregado" Then strCampoNome = CStr(strCampos(i, 1))
                strRef = strRef & IIf(strRef <> "", ", ", "") & strCampos(i, 0)
                strValores = strValores & IIf(strValores <> "", ",", "") & CStr(strCampos(i, 1))
                strCampos(i, 0) = ""
                strCampos(i, 1) = ""
            End If
        Next
        intLinha = 2
        strSqlAccess = "Insert Into " & strTabela & "(" & strRef & ") Values(" & strValores & ")"
        intLinha = 3
        RegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlAccess)
        InserirNovoRegisto = RegistosAfectados
        Exit Function
' For error 3022 the line is logged. DevolveErro True returns 3022; otherwise Resume Next
' continues after the failing statement, so the result is the 0 rows affected. Error 3146 and
' unlisted errors write the SQL to .\Backup.txt and return the error number.
TrataErro:
        InserirNovoRegisto = Err.Number
        If Err.Number = 3022 Then
            ' Campo já existente
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " InserirNovoRegisto(" & intLinha & ") " & Err.Description)
            If DevolveErro Then
                Exit Function
            End If
            Resume Next
        ElseIf Err.Number = 3146 Then
            ' Registo em tabela relacionada E.MP.-> Pessoal
            GravaLinha(".\Backup.txt", strSqlAccess & " Falta registo relacionado.")
        ElseIf Err.Number = 3201 Then
            ' This applies to error 3201 when the description names 'Pessoal' and
            ' LerNumerosNaoIdentificados is True. A placeholder Pessoal row, with the remembered
            ' NumeroEmpregado and the name "<number> N/Definido", is inserted by a recursive call.
            ' If that adds exactly one row, Resume runs the failed INSERT again, using the
            ' statement text built before the fields were blanked.
            If LerNumerosNaoIdentificados = True And (InStr(1, Err.Description, "'Pessoal'") <> 0) Then
                ' Numero não existente
                tabelaAux(0, 0) = "NumeroEmpregado"
                tabelaAux(0, 1) = strCampoNome
                tabelaAux(1, 0) = "Nome"
                tabelaAux(1, 1) = "'" & LTrim(strCampoNome) & " N/Definido'"

                ' If the placeholder insert does not add one row, the handler ends and 3201 is
                ' returned.
                If strCampoNome <> "" AndAlso InserirNovoRegisto("Pessoal", tabelaAux, LerNumerosNaoIdentificados, False) = 1 Then
                    ' Repete instrução inicial.
                    Resume
                End If
            Else
                ' With the flag off, or another table named, Resume Next continues and the result
                ' is 0.
                Resume Next
            End If
        Else
            GravaLinha(".\Backup.txt", strSqlAccess & " " & Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Checks whether a date's month is open in MesesAberturaFecho. Returns -1 (the Integer value
    ''' of True) when open and 0 otherwise. A set DataAnterior chooses the period containing it,
    ''' falling back to DataHora's Ano and Mes; otherwise the period containing DataHora is used.
    ''' With dblAbrirMes True, a missing or closed month can be opened on request, and a non-empty
    ''' strMsg enables the messages. Dates are quoted with ' when Principal.BaseSqlCronos is set,
    ''' otherwise with #.
    ''' </summary>
    Public Function ValidaData(DataHora As DateTime, DataAnterior As DateTime, strMsg As String, dblAbrirMes As Boolean) As Integer
        Dim tabela(,) As String
        Dim rs As New DataTable
        Dim rsT As New DataTable
        Dim resp As Boolean
        Dim strAuxData As String

        On Error GoTo TrataErro
        tabela = New String(4, 4) {}
        If Principal.BaseSqlCronos <> "" Then
            strAuxData = "'"
        Else
            strAuxData = "#"
        End If
        If DataAnterior <> CDate("00:00:00") Then
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Situacao FROM MesesAberturaFecho WHERE " & strAuxData & Format(DataAnterior, "yyyy-MM-dd") & strAuxData & " >= DataInicio And " & strAuxData & Format(DataAnterior, "yyyy-MM-dd") & strAuxData & " <= DataFim")
            If rs.Rows.Count = 0 Then
                ' Data anterior não encontrada
                rs.Clear()
                rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Situacao FROM MesesAberturaFecho WHERE Ano=" & Year(DataHora) & " And Mes=" & Month(DataHora))
            End If
        Else
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Situacao FROM MesesAberturaFecho WHERE " & strAuxData & Format(DataHora, "yyyy-MM-dd") & strAuxData & " >= DataInicio And " & strAuxData & Format(DataHora, "yyyy-MM-dd") & strAuxData & " <= DataFim")
        End If
        If rs.Rows.Count = 0 Then
            ' With no period row and dblAbrirMes set, abrirMes creates the month. A yes/no
            ' question is asked first only when strMsg is non-empty, and answering No returns 0.
            If dblAbrirMes = True Then
                ' Abre o mes a abrir (nulo)
                resp = True
                If strMsg <> "" Then resp = (MsgBox("O mês não se encontra aberto. Pretende abrir agora ?", vbYesNo, "Atenção") = vbYes)
                If resp Then
                    abrirMes(DataHora)
                    Return True
                Else
                    ValidaData = 0
                    Exit Function
                End If
            Else
                If strMsg <> "" Then MsgBox("O mês não se encontra aberto. " & strMsg, vbInformation, "Atenção")
                ValidaData = 0
            End If
        Else
            ' Situacao 0 with dblAbrirMes always asks, even with an empty strMsg, and on Yes sets
            ' Situacao 1 for DataHora's year and month. Situacao 2 with dblAbrirMes returns 0 with
            ' no message. Situacao 1 returns -1 whatever dblAbrirMes is. Any other combination
            ' shows strMsg when given and returns 0.
            If dblAbrirMes And rs.Rows(0)("Situacao") = 0 Then
                ' Fechado. Pede para abrir
                If MsgBox("O mês não se encontra aberto. Pretende abrir agora ?", vbYesNo, "Atenção") = vbYes Then
                    AlteraCampoTabela("MesesAberturaFecho", "Situacao", 1, "Ano=" & Year(DataHora) & " And Mes=" & Month(DataHora))
                    Return True
                Else
                    Return 0
                End If

            ElseIf dblAbrirMes And rs.Rows(0)("Situacao") = 2 Then
                ' Fechado. Ultimos tratamentos
                If IsDBNull(strMsg) = True Then
                    Return 0
                ElseIf strMsg <> "" Then

                End If
                Return 0
            ElseIf rs.Rows(0)("Situacao") = 1 Then
                ' Mês existente na tabela de calendários (aberto ou fechado)
                Return True
            Else
                If strMsg <> "" Then MsgBox("O mês não se encontra aberto. " & strMsg, vbInformation, "Atenção")
                ValidaData = 0
            End If
        End If
Erro:
        Exit Function
TrataErro:
        ' An error is logged or shown according to Principal.MsgOk, and the function returns 0.
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " ValidaData() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Creates the MesesAberturaFecho row for DataHora's month; by default the period is the
    ''' calendar month. The Top 1 query picks the lowest Ano from DataHora's year on, and the
    ''' highest Mes within it. If that row has both dates and DataInicio is not the day after its
    ''' DataFim, the period starts on that day after and ends on DataFim's day of the month. Any row
    ''' for the resulting year and month is deleted before the insert, so opening twice replaces it.
    ''' The function reports True, also after a logged error.
    ''' </summary>
    Public Function abrirMes(DataHora As DateTime) As Boolean
        Dim rs As New DataTable
        Dim tabela(,) As String
        Dim rs1 As New DataTable
        Dim UltDia As DateTime
        Dim DataInicio As DateTime

        On Error GoTo TrataErro
        abrirMes = True
        tabela = New String(4, 4) {}

        DataInicio = DateSerial(Year(DataHora), Month(DataHora), 1)
        UltDia = UltimoDiaMes(DateSerial(Year(DataHora), Month(DataHora), 1))

        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DataInicio, DataFim FROM MesesAberturaFecho Where Ano >= " & Year(DataInicio) & " Order By Ano, Mes Desc")
        If rs.Rows.Count Then
            If Not IsDBNull(rs.Rows(0)("DataInicio")) And Not IsDBNull(rs.Rows(0)("DataFim")) Then
                ' The two tests together are true whenever DataInicio differs from the day after
                ' DataFim.
                If DataInicio < DateAdd(DateInterval.Day, 1, rs.Rows(0)("DataFim")) Or _
                        DataInicio > DateAdd(DateInterval.Day, 1, rs.Rows(0)("DataFim")) Then
                    DataInicio = DateAdd(DateInterval.Day, 1, rs.Rows(0)("DataFim"))
                    UltDia = DateAdd(DateInterval.Day, 28, rs.Rows(0)("DataFim"))
                    ' Example: a previous DataFim on day 20 of a 30-day month gives a start on day
                    ' 21. UltDia begins 28 days after DataFim, on day 18 of the next month, and
                    ' advances to day 20 there when DataHora falls in that month. The loop also
                    ' stops on the start's day of the month, and the next step then backs off one
                    ' day.
                    While (Month(DataHora) <> Month(UltDia) Or _
                            DatePart(DateInterval.Day, rs.Rows(0)("DataFim")) <> DatePart(DateInterval.Day, UltDia)) _
                            And DatePart(DateInterval.Day, UltDia) <> DatePart(DateInterval.Day, DataInicio)
                        UltDia = DateAdd(DateInterval.Day, 1, UltDia)
                    End While
                    If DatePart(DateInterval.Day, DataInicio) = DatePart(DateInterval.Day, UltDia) Then
                        UltDia = DateAdd(DateInterval.Day, -1, UltDia)
                    End If
                End If
            End If
        End If

        rs.Clear()
        ' The delete goes through FastExecReader. The year and month come from UltDia, which can
        ' differ from DataHora's when the period is shifted.
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Delete From MesesAberturaFecho Where Ano=" & Year(UltDia) & " And Mes=" & Month(UltDia))
        tabela(0, 0) = "Ano"
        tabela(0, 1) = CStr(Year(UltDia))
        tabela(1, 0) = "Mes"
        tabela(1, 1) = CStr(Month(UltDia))
        ' Row 2 of tabela stays empty, so InserirNovoRegisto skips it; Situacao is not part of
        ' this insert.
        tabela(3, 0) = "DataInicio"
        tabela(3, 1) = "'" & Format(DataInicio, "yyyy-MM-dd") & "'"
        tabela(4, 0) = "DataFim"
        tabela(4, 1) = "'" & Format(UltDia, "yyyy-MM-dd") & "'"

        InserirNovoRegisto("MesesAberturaFecho", tabela, False, False)

Erro:
        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " AbrirMes() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Appends Mensagem to sisLogAccoes, using the next Contador from ProximoNumero and
    ''' Principal.lngUtilizadorActual as the employee. All errors are ignored.
    ''' </summary>
    Public Sub RegistaAccao(Mensagem As String)
        Dim accao As String
        Dim ID As Long
        Dim intResultado As Long

        On Error GoTo TrataErro
        accao = StrTran(Mensagem, "'", "", 0, 0) ' O apostrofe e um metacaracter de acesso
        ID = ProximoNumero("Contador", "sisLogAccoes")
        intResultado = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Insert Into sisLogAccoes(Contador,NumeroEmpregado,Mensagem) Values(" & ID & "," & Principal.lngUtilizadorActual & ", '" & accao & "')")
        Exit Sub
TrataErro:
    End Sub

    ''' <summary>
    ''' Sets Anulado=-1 on Ponto punches from DataIni on that repeat an earlier punch of the same
    ''' employee within IntervaloPontosRepetidos, whose hour and minute give the window in minutes.
    ''' Only punches not yet cancelled, with NumeroEmpregado of at least 1 and Manual other than -3,
    ''' are read, ordered by employee and time. The start, the end and the duration are logged
    ''' through RegistaAccao. An error writes the employee and the last reference time to
    ''' .\Backup.txt and stops the pass.
    ''' </summary>
    Public Sub EliminarPontosRepetidos(DataIni As DateTime, IntervaloPontosRepetidos As DateTime)
        Dim rs As New DataTable
        Dim Anulado As Boolean
        Dim intPonto As Integer
        Dim DataHoraAnterior As DateTime
        Dim DataANHoraHorarioAnterior As DateTime
        Dim strAuxData As String
        Dim NEmp As Long
        Dim HInicio As DateTime
        Dim sql As String
        Dim SQLStatus As Long
        Dim RegistosAfectados As Long

        On Error GoTo TrataErro
        If Principal.BaseSqlCronos <> "" Then
            strAuxData = "'"
        Else
            strAuxData = "#"
        End If
        HInicio = Now
        RegistaAccao("WelnoLia, Início eliminação pontos repetidos Efectuado por (" & Principal.lngUtilizadorActual & ") Local: " & NomeComputador() & " a partir de " & DataIni)
        sql = "SELECT Ponto.NumeroEmpregado, Ponto.DataHora, Ponto.DataHoraHorario" _
        & " FROM Ponto" _
        & " WHERE Ponto.NumeroEmpregado>=1 And Ponto.Manual<>-3 And Ponto.Anulado=0 And Ponto.DataHora >= " _
        & strAuxData & Format(DataIni, "yyyy-MM-dd") & strAuxData _
        & " ORDER BY Ponto.NumeroEmpregado, Ponto.DataHora"
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sql)
        NEmp = 0
        DataHoraAnterior = Nothing
        DataANHoraHorarioAnterior = Nothing
        For intPonto = 0 To rs.Rows.Count - 1
            ' A row repeats when it belongs to the same employee as the last kept punch and either
            ' its DataHora or its DataHoraHorario is less than the window after the kept one. NEmp
            ' starts at 0 while the query returns only numbers from 1, so the first row is always
            ' kept.
            If NEmp = rs.Rows(intPonto)("NumeroEmpregado") And (DateDiff(DateInterval.Minute, DataHoraAnterior, CDate(rs.Rows(intPonto)("DataHora"))) < (Hour(IntervaloPontosRepetidos) * 60 + Minute(IntervaloPontosRepetidos)) Or DateDiff(DateInterval.Minute, DataANHoraHorarioAnterior, CDate(rs.Rows(intPonto)("DataHoraHorario"))) < (Hour(IntervaloPontosRepetidos) * 60 + Minute(IntervaloPontosRepetidos))) Then
                SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update Ponto Set Ponto.Anulado=-1 WHERE Ponto.NumeroEmpregado = " & rs.Rows(intPonto)("NumeroEmpregado") & " And Ponto.DataHora = " & strAuxData & Format(rs.Rows(intPonto)("DataHora"), "yyyy-MM-dd HH:mm:ss") & strAuxData)
                Anulado = True
            End If
            ' Only kept punches become the reference, so each row is compared with the last kept
            ' punch, not the previous row. Example with a 2-minute window: 08:00 is kept and 08:01
            ' is cancelled. 08:03 is then measured from 08:00, 3 minutes, and is kept unless its
            ' DataHoraHorario is closer.
            If Anulado = False Then
                NEmp = CLng(rs.Rows(intPonto)("NumeroEmpregado"))
                DataHoraAnterior = rs.Rows(intPonto)("DataHora")
                DataANHoraHorarioAnterior = CDate(rs.Rows(intPonto)("DataHoraHorario"))
            End If
            Anulado = False
        Next
        rs.Clear()

        RegistaAccao("WelnoLia, Fim eliminação pontos repetidos efectuado por (" & Principal.lngUtilizadorActual & ")  Duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, HInicio, Now)))
        Exit Sub
TrataErro:
        GravaLinha(".\Backup.txt", NEmp & " " & DataANHoraHorarioAnterior & " Erro ao eliminar pontos repetidos: " & Err.Description)
    End Sub

    ''' <summary>
    ''' Writes a progress text into sisEventos.Situacao. With lngContador 0, the event with the
    ''' lowest Contador whose TipoEvento is neither 14 nor 18 is used, and nothing is written when
    ''' there is none. An employee number of 0 writes strSituacao alone; otherwise the employee and
    ''' "executados: x de y" are added. Errors are ignored.
    ''' </summary>
    Public Sub sisEventosLog(lngContador As Long, lngNumeroEmpregado As Long, _
            lngTotalRegistos As Long, lngExecutados As Long, dtHoraInicio As DateTime, strSituacao As String)
        Dim rs As New DataTable
        Dim Mensagem As String

        On Error GoTo TrataErro
        If lngContador = 0 Then
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("select Top 1 Contador From sisEventos Where sisEventos.TipoEvento <> 14 And sisEventos.TipoEvento <> 18 Order By Contador")
            If rs.Rows.Count Then
                lngContador = rs.Rows(0)("Contador")
            End If
            rs.Clear()
        End If
        If lngContador = 0 Then Exit Sub
        If lngNumeroEmpregado = 0 Then
            Mensagem = strSituacao
        Else
            Mensagem = strSituacao & " empregado: " & lngNumeroEmpregado & ", executados: " & lngExecutados _
                        & " de " & lngTotalRegistos
        End If
        LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update sisEventos Set Situacao='" & Mensagem & "' Where Contador = " & lngContador)


        Exit Sub
TrataErro:
    End Sub

    ''' <summary>
    ''' Reads strCampo for the schedule assignment in force for the employee on dtData: the
    ''' HorarioEmpregado row with the latest DataVigor not after that date. If strCampo appears in
    ''' the list of assignment columns, that column's value is returned. Otherwise it is read from
    ''' the Horarios row for the assignment's Horario. ValorDefeito is returned when no row is found
    ''' or the value is null.
    ''' </summary>
    Public Function LerHorarioEmpregadoData(lngNumeroEmpregado As Long, dtData As DateTime, strCampo As String, ValorDefeito As Object) As Object
        'strCampo | Variável a ler (Horario/Turno/etc)
        Dim rs As New DataTable
        Dim intTurno As Integer
        Dim lngHorario As Long
        Dim blnAssumir As Boolean = False
        Dim valor As Object

        valor = ValorDefeito
        Dim s As String
        s = "SELECT HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.DataVigor, HorarioEmpregado.Horario," _
                & " HorarioEmpregado.Turno, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho," _
                & " HorarioEmpregado.Oficina From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" _
                & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor=(Select Max(HorarioEmpregado.DataVigor)" _
                & " From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado _
                & " And HorarioEmpregado.DataVigor<='" & Format(dtData, "yyyy-MM-dd") & "')"
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(s)
        If rs.Rows.Count <> 0 Then
            If Not IsDBNull(rs.Rows(0)("Horario")) Then lngHorario = rs.Rows(0)("Horario")
            If Not IsDBNull(rs.Rows(0)("Turno")) Then intTurno = rs.Rows(0)("Turno")
            ' InStr looks for strCampo as a substring of the column list, so any substring of it
            ' is treated as an assignment column.
            If (InStr(1, "DataVigor Horario Turno Emissor OrdemTrabalho Oficina", strCampo) <> 0) Then
                If Not IsDBNull(rs.Rows(0)(strCampo)) Then
                    valor = rs.Rows(0)(strCampo)
                End If
                blnAssumir = True
            End If
        End If
        rs.Clear()
        If Not blnAssumir Then
            ' The Horarios query runs only for a positive Horario taken from the assignment.
            If lngHorario > 0 Then
                ' Efectiva. Vai ao horário
                s = "SELECT Horarios.Horario, Horarios.HoraInicioFimDia, Horarios.HorasSemanais," _
                   & " Horarios.AnularTempDuranteRefeicao, Horarios.AnularTemposExtras," _
                   & " Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA," _
                   & " Horarios.CreditoMensal, Horarios.CreditoAnual, Horarios.ExportarInicioFimDiaPonto" _
                   & " FROM Horarios Where Horarios.Horario=" & lngHorario
                rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(s)
                If rs.Rows.Count <> 0 Then
                    If Not IsDBNull(rs.Rows(0)(strCampo)) Then valor = rs.Rows(0)(strCampo)
                End If
                rs.Clear()
            End If
        End If
        Return valor
    End Function

    ''' <summary>
    ''' Moves from dtData by intAnteriorSeguinte days (normally -1 or 1) until the day is neither
    ''' Saturday, Sunday nor a holiday for strZonaTerritorial according to Funcoes.DiaFeriado. A
    ''' working day is returned as it is, while a step of 0 on a non-working day never advances. An
    ''' error returns the last day reached.
    ''' </summary>
    Public Function DiaUtil(dtData As DateTime, strZonaTerritorial As String, intAnteriorSeguinte As Integer) As DateTime
        Dim dtDia As DateTime

        On Error GoTo Erro
        dtDia = dtData

        While Weekday(dtDia) = vbSunday Or Weekday(dtDia) = vbSaturday Or Funcoes.DiaFeriado(dtDia, strZonaTerritorial)

            dtDia = DateAdd(DateInterval.Day, intAnteriorSeguinte, dtDia)
        End While

        Return dtDia
Erro:
        Return dtDia
    End Function

    ''' <summary>
    ''' Maps a Weekday number, 1 for Sunday through 7 for Saturday, to a short day name. Each case
    ''' is written as the following day's constant minus 1, so vbMonday - 1 is 1, Sunday. Any other
    ''' number gives "".
    ''' </summary>
    Public Function DiaDaSemana(intDia As Integer) As String
        DiaDaSemana = ""
        Select Case intDia

            Case vbMonday - 1
                DiaDaSemana = "Dom."
            Case vbTuesday - 1
                DiaDaSemana = "Seg."
            Case vbWednesday - 1
                DiaDaSemana = "Ter."
            Case vbThursday - 1
                DiaDaSemana = "Qua."
            Case vbFriday - 1
                DiaDaSemana = "Qui."
            Case vbSaturday - 1
                DiaDaSemana = "Sex."
            Case vbSaturday
                DiaDaSemana = "Sáb."
        End Select

    End Function

    ''' <summary>
    ''' Returns the last day of varData's month, stepped back over Saturdays, Sundays and holidays
    ''' for zone "*" according to Funcoes.DiaFeriado.
    ''' </summary>
    Public Function UltimoDiaMesUtil(ByVal varData As Date) As Date
        On Error Resume Next
        Dim zona As String = "*"
        Dim data As DateTime

        data = UltimoDiaMes(varData)
        Do While Weekday(data) = vbSunday Or Weekday(data) = vbSaturday Or Funcoes.DiaFeriado(data, zona)
            data = DateAdd(DateInterval.Day, -1, data)
        Loop
        UltimoDiaMesUtil = data

    End Function

    ''' <summary>
    ''' Counts working days from DataInicial to DataFinal inclusive: the weekdays from
    ''' DiasSemanaEntreDatas, minus the FeriadosNacionais dates in the range that fall Monday to
    ''' Friday (Weekday 2 to 6). Weekend holidays are not subtracted because they were never
    ''' counted.
    ''' </summary>
    Public Function diasUteis(DataInicial As DateTime, DataFinal As DateTime) As Integer
        Dim DiasSemana As Integer
        Dim feriados, feriadosutil As Integer
        Dim rs As New DataTable
        Dim i As Integer
        Dim strCriterio As String

        DiasSemana = DiasSemanaEntreDatas(DataInicial, DataFinal)

        strCriterio = " SELECT Data FROM FeriadosNacionais WHERE Data >= '" & Format(DataInicial, "yyyy-MM-dd") & "' AND Data <= '" & Format(DataFinal, "yyyy-MM-dd") & "'"

        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strCriterio)
        feriadosutil = 0
        i = 0
        Do While i <= rs.Rows.Count - 1
            If Weekday(CDate(rs.Rows(i)("Data"))) >= 2 And Weekday(CDate(rs.Rows(i)("Data"))) <= 6 Then
                feriadosutil += 1
            End If
            i += 1
        Loop
        Return DiasSemana - feriadosutil
    End Function

    ''' <summary>
    ''' Counts Monday-to-Friday days in the inclusive range: each full week adds 5, and the days
    ''' left after those weeks are checked one by one. Example: a Monday to the next week's
    ''' Wednesday is 10 days; one full week gives 5, and the remaining Monday, Tuesday and Wednesday
    ''' bring it to 8. A DataFinal less than a week before DataInicial gives 0, since integer
    ''' division truncates toward zero and the loop does not run.
    ''' </summary>
    Public Function DiasSemanaEntreDatas(DataInicial As DateTime, DataFinal As DateTime) As Integer
        Dim Res, DiasCompTot, NumSemanasComp, NumDiasComp, i As Integer
        Dim Dat, DatCompleta As DateTime

        DiasCompTot = DateDiff("d", DataInicial, DataFinal) + 1 ' como contamos também o último dia, somamos 1 ao resultado. 
        NumSemanasComp = DiasCompTot \ 7
        Res = NumSemanasComp * 5
        DatCompleta = DateAdd("d", NumSemanasComp * 7, DataInicial)
        NumDiasComp = DiasCompTot - NumSemanasComp * 7
        For i = 0 To NumDiasComp - 1 ' i começa em Zero e vai só até NumDiasComp - 1
            Dat = DateAdd("d", i, DatCompleta)
            If Weekday(Dat) <> vbSunday And Weekday(Dat) <> vbSaturday Then
                Res = Res + 1 ' se não for fim-de-semana, conta. Caso contrário, é ignorado
            End If
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Tells whether the employee has an absence record (TipoHora 1 in HorasEmpregado) covering
    ''' DataHoraIni for HorasFalta, and copies the answer into temfaltaJustificada. A start at
    ''' midnight matches records by date. Any other start matches records whose period contains that
    ''' exact time, plus day-level matches for records without a Horario. The first record that
    ''' answers True ends the search. A DataHoraIni of CDate("00:00:00") returns False without
    ''' touching temfaltaJustificada.
    ''' </summary>
    Public Function temFalta(lngNumeroEmpregado As Long, ByVal DataHoraIni As DateTime, HorasFalta As DateTime,
        ByRef temfaltaJustificada As Boolean, strUnidadeTempo As String) As Boolean
        Dim rs As New DataTable
        Dim dataFim As DateTime
        Dim nFalta As DateTime
        Dim i As Integer
        Dim strDatas As String
        Dim strFiltroHora As String

        On Error GoTo TrataErro
        temFalta = False
        If DataHoraIni = CDate("00:00:00") Then Exit Function
        nFalta = CDate(Format(HorasFalta, "HH:mm"))
        If Principal.BaseSqlCronos <> "" Then
            strFiltroHora = "'"
        Else
            strFiltroHora = "#"
        End If
        If Hour(DataHoraIni) = 0 Then
            strDatas = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data," _
                & " HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas," _
                & " HorasEmpregado.TipoHora, HorasEmpregado.Horario FROM HorasEmpregado " _
                & " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) _
                & " AND (" & strFiltroHora & Format(DataHoraIni, "yyyy-MM-dd") & strFiltroHora & " Between HorasEmpregado.DataInicio " _
                & " AND HorasEmpregado.DataFim Or (HorasEmpregado.Data = " & strFiltroHora & Format(DataHoraIni, "yyyy-MM-dd") _
                & strFiltroHora & ")) ORDER BY HorasEmpregado.DataInicio"
        Else
            strDatas = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data," _
                & " HorasEmpregado.DataInicio,"
            strDatas = strDatas & " HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora," _
                & " HorasEmpregado.Horario"
            strDatas = strDatas & " FROM HorasEmpregado "
            strDatas = strDatas & " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " _
                & Str(lngNumeroEmpregado) & " AND (" & strFiltroHora & Format(DataHoraIni, "yyyy-MM-dd HH:mm") _
                & strFiltroHora & " Between HorasEmpregado.DataInicio AND HorasEmpregado.DataFim"
            strDatas = strDatas & " Or (" & strFiltroHora & Format(DataHoraIni, "yyyy-MM-dd") _
                & strFiltroHora & " Between HorasEmpregado.DataInicio AND HorasEmpregado.DataFim)" _
                & " And HorasEmpregado.Horario Is Null) "
            strDatas = strDatas & " ORDER BY HorasEmpregado.DataInicio"
        End If
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strDatas)

        temFalta = False
        i = 0
        While i < rs.Rows.Count
            dataFim = CDate(Format(rs.Rows(i)("Horas"), "HH:mm"))
            ' A record spanning at least one calendar day counts at once.
            If DateDiff(DateInterval.Day, rs.Rows(i)("DataInicio"), rs.Rows(i)("DataFim")) >= 1 Then
                temFalta = True
            Else
                ' "HH:mm" texts compare correctly as strings because both are zero-padded 24-hour
                ' values. The partial branch needs the record's Horas to be less than HorasFalta,
                ' its Data on DataHoraIni's or DataFim's day of month, and strUnidadeTempo other
                ' than "2". It then moves the start to DataInicio plus Horas and shrinks
                ' HorasFalta by Horas. Both are local copies, so the caller's values are
                ' unchanged.
                If Format(rs.Rows(i)("Horas"), "HH:mm") < Format(HorasFalta, "HH:mm") _
                    And (DatePart(DateInterval.Day, CDate(rs.Rows(i)("Data"))) = DatePart(DateInterval.Day, DataHoraIni) _
                    Or DatePart(DateInterval.Day, CDate(rs.Rows(i)("Data"))) = DatePart(DateInterval.Day, (CDate(rs.Rows(i)("DataFim"))))) _
                    And strUnidadeTempo <> "2" Then
                    DataHoraIni = SomaDataHora(CDate(rs.Rows(i)("DataInicio")), CDate(rs.Rows(i)("Horas")), 1)
                    HorasFalta = DateTimeDif(CDate(rs.Rows(i)("Horas")), HorasFalta)
                    temFalta = True
                ElseIf Format(DataHoraIni, "yyyy-MM-dd HH:mm") = Format(rs.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") Then
                    temFalta = True

                ElseIf Format(SomaDataHora(DataHoraIni, HorasFalta, 1), "yyyy-MM-dd HH:mm") <= Format(rs.Rows(i)("DataFim"), "yyyy-MM-dd HH:mm") Then
                    HorasFalta = DateTimeDif(CDate(rs.Rows(i)("Horas")), HorasFalta)
                    temFalta = True
                Else
                    If IsDBNull(rs.Rows(i)("Horario")) And (nFalta <= dataFim) Then
                        temFalta = True
                    Else
                        temFalta = False
                    End If
                End If
            End If
            If temFalta Then Exit While
            i += 1
        End While
        rs.Clear()
        temfaltaJustificada = temFalta
Continua:
        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemFalta() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Continua
    End Function

    ''' <summary>
    ''' Records a clock punch for a card. strCodigoCartao is converted to a number and translated to
    ''' an employee number by NumeroCartaoEmpregado. With LerNumerosNaoIdentificados set, a
    ''' placeholder Pessoal row is created for an unknown number. The punch is stored to the minute,
    ''' with its date taken as the first ten characters, and is skipped when the employee already
    ''' has one at that DataHora. Returns True only when a row was inserted; an unknown card or an
    ''' error writes a line to .\Backup.txt and returns False.
    ''' </summary>
    Public Function InserirRegistoPonto(strCodigoCartao As String, dtDatahora As DateTime, Num_Relogio As Byte, _
        lngFuncao As Long, lntTipoPonto As Integer, LerNumerosNaoIdentificados As Boolean, Leitura_Online As Boolean) As Boolean
        Dim strOrderBy As String
        Dim lngNumeropOnto As Long
        Dim lngNumeroCartao As Long
        Dim data(,) As String
        Dim lngRegistosAfectados As Long
        Dim strSql As String
        Dim strAuxData As String

        On Error GoTo Erro
        data = New String(6, 6) {}
        InserirRegistoPonto = False
        ' Card text that is not a number fails this conversion and goes to the error handler.
        lngNumeroCartao = strCodigoCartao
        If NumeroCartaoEmpregado(lngNumeroCartao, False) Then
            If LerNumerosNaoIdentificados = True Then
                If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & lngNumeroCartao) & "" = "" Then
                    ' Numero não existente
                    strSql = "Insert Into Pessoal(NumeroEmpregado, Nome) Values(" & lngNumeroCartao & ", '" & LTrim(Str(lngNumeroCartao)) & " N/Definido')"
                    lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)

                End If
            End If
            If Principal.BaseSqlCronos <> "" Then
                strAuxData = "'"
            Else
                strAuxData = "#"
            End If
            Dim dataaux1, dataaux As String
            dataaux1 = CStr(Format(dtDatahora, "yyyy-MM-dd HH:mm"))
            dataaux = Left(dataaux1, 10)
            ' The INSERT always uses single-quoted dates, while the duplicate check quotes with
            ' strAuxData, ' or # according to Principal.BaseSqlCronos.
            strSql = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio, Funcao, Manual)" _
                    & " VALUES (" & lngNumeroCartao & ", '" & dataaux & "', '" & dataaux1 & "', '" & dataaux1 _
                    & "', " & CStr(Num_Relogio) & ", " & CStr(lngFuncao) & ", " & CStr(lntTipoPonto) & ")"
            If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado" _
                & " From Ponto Where NumeroEmpregado = " & lngNumeroCartao & " And DataHora = " _
                & strAuxData & dataaux1 & strAuxData) = Nothing Then
                lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
            End If
            ' Processamento.OrdemEntrada is called for that employee and instant even when the
            ' insert was skipped as a duplicate.
            If Leitura_Online = True Then
                Processamento.OrdemEntrada(lngNumeroCartao, lngNumeroCartao, dtDatahora, dtDatahora, 0, "")
            End If
            Return lngRegistosAfectados > 0
        Else
            GravaLinha(".\Backup.txt", strCodigoCartao & " " & Format(dtDatahora, "yyyy-MM-dd HH:mm") & " Número Cartão deconhecido.")
            Return InserirRegistoPonto

        End If
Erro:
        GravaLinha(".\Backup.txt", strCodigoCartao & " " & dtDatahora & " Erro a gravar na tabela Ponto: " & Err.Description)
        Return InserirRegistoPonto
    End Function

    ''' <summary>
    ''' Records a work-order punch in PontoObras from a clock. The clock's sisConfiguracaoRelogios
    ''' row for intIdRelogio gives fixed values and "Sub" specs written as "start,length" that cut
    ''' pieces out of strOT. Missing emissor, oficina, fase, obra and employee rows are created as
    ''' "N/Definido"/"N/Definida" placeholders. Returns "Ok1" or "Ok2", a duplicate message, or
    ''' "Erro na linha:" with intPasso, the last step reached. On the normal path
    ''' Processamento.OrdemEntrada then runs for the employee and day with Principal.lngEvento.
    ''' </summary>
    Public Function InserirRegistoPontoObra(intIdRelogio As Integer, lngNumeroEmpregado As Long, strDataHoraInicio As String, _
            Num_Relogio As Integer, IntFuncao As Integer, strOT As String, strSimboloData As String, LerNumerosNaoIdentificados As Boolean) As String
        Dim MultiEmp As Boolean
        Dim rsX As New DataTable
        Dim dtDataHoraInicio, dtDataDiaAnterior, dtDataHoraInFim As DateTime
        Dim intEmissor, intFase As Integer
        Dim lngOrdemTrabalho As Long
        Dim strCodRelogio As String = ""
        Dim strEmissor As String = ""
        Dim strOrdensTrabalho As String = ""
        Dim strOficinaRelogio As String = ""
        Dim strFases As String = ""
        Dim strEmissorSub As String = ""
        Dim strOrdemTrabalhoSub As String = ""
        Dim strOficinaSub As String = ""
        Dim strFaseSub As String = ""
        Dim strOficina As String = "0"
        Dim strResultado As String = ""
        Dim intContadorLinhas As Integer
        Dim lngResultadoAux As Long
        Dim strCondicao As String
        Dim intPasso As Integer
        Dim SQLStatus As Long
        Dim ErrorSqlDescriptionEvent As String

        InserirRegistoPontoObra = ""
        Try
            ' Appending "" turns a null into text, so Val gives 0 and MultiEmp is False.
            MultiEmp = (Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select ActivarPontoObrasLinhas From SisConfiguracaoGeral Where Codigo=1") & "") <> 0)
            intPasso = 0
            rsX = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisConfiguracaoRelogios.NumeroRelogio," _
                                        & " sisConfiguracaoRelogios.Emissor, sisConfiguracaoRelogios.OrdemTrabalho," _
                                        & " sisConfiguracaoRelogios.Oficina, sisConfiguracaoRelogios.Fase" _
                                        & " From sisConfiguracaoRelogios Where sisConfiguracaoRelogios.TipoRelogio=" _
                                        & intIdRelogio)
            If rsX.Rows.Count > 0 Then
                If Not IsDBNull(rsX.Rows(0)("NumeroRelogio")) Then strCodRelogio = CStr(rsX.Rows(0)("NumeroRelogio"))
                If Not IsDBNull(rsX.Rows(0)("Emissor")) Then strEmissor = CStr(rsX.Rows(0)("Emissor"))
                If Not IsDBNull(rsX.Rows(0)("OrdemTrabalho")) Then strOrdensTrabalho = CStr(rsX.Rows(0)("OrdemTrabalho"))
                If Not IsDBNull(rsX.Rows(0)("Oficina")) Then strOficinaRelogio = CStr(rsX.Rows(0)("Oficina"))
                If Not IsDBNull(rsX.Rows(0)("Fase")) Then strFases = CStr(rsX.Rows(0)("Fase"))
            End If
            rsX.Clear()
            rsX = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisConfiguracaoRelogios.EmissorSub," _
                & " sisConfiguracaoRelogios.OrdemTrabalhoSub, sisConfiguracaoRelogios.OficinaSub," _
                & " sisConfiguracaoRelogios.FaseSub From sisConfiguracaoRelogios Where sisConfiguracaoRelogios.TipoRelogio=" & intIdRelogio)
            If rsX.Rows.Count > 0 Then
                If Not IsDBNull(rsX.Rows(0)("EmissorSub")) Then strEmissorSub = CStr(rsX.Rows(0)("EmissorSub"))
                If Not IsDBNull(rsX.Rows(0)("OrdemTrabalhoSub")) Then strOrdemTrabalhoSub = CStr(rsX.Rows(0)("OrdemTrabalhoSub"))
                If Not IsDBNull(rsX.Rows(0)("OficinaSub")) Then strOficinaSub = CStr(rsX.Rows(0)("OficinaSub"))
                If Not IsDBNull(rsX.Rows(0)("FaseSub")) Then strFaseSub = CStr(rsX.Rows(0)("FaseSub"))
            End If
            rsX.Clear()
            ' Without an EmissorSub spec the configured Emissor is used. Without an OficinaSub
            ' spec, the oficina becomes Num_Relogio only when the clock's NumeroRelogio equals its
            ' configured Oficina; otherwise it stays "0".
            If strEmissorSub = "" And strEmissor <> "" Then intEmissor = CInt(Val(strEmissor))
            If strOficinaSub = "" And strCodRelogio = strOficinaRelogio Then strOficina = CStr(Num_Relogio)
            intPasso = 1
            ' With apostrophe-delimited dates, the start text is first normalised by
            ' FormataStrData, without delimiters, into date-first form; Left(strDataHoraInicio,
            ' 10) further down takes the date from this text.
            If strSimboloData = "'" Then
                strDataHoraInicio = FormataStrData(strDataHoraInicio, "")
            End If
            dtDataHoraInicio = CDate(strDataHoraInicio)
            intPasso = 2

            InserirRegistoPontoObra = ""
            If InStr(strEmissorSub, ",") <> 0 Then
                ' Example: strOT "0123456789" with the spec "3,4" gives Mid(strOT, 3, 4) = "2345".
                ' The same cutting applies to the OrdemTrabalhoSub, OficinaSub and FaseSub specs.
                intEmissor = Mid(strOT, CInt(strEmissorSub.Split(New Char() {","c})(0)), CInt(strEmissorSub.Split(New Char() {","c})(1)))
                If LerCampoTabela("PlaneamentoObrasEmissores", "Emissor", "Emissor=" & intEmissor, 0) = 0 Then
                    'insere registo em emissores
                    ErrorSqlDescriptionEvent = "Insert Into PlaneamentoObrasEmissores(Emissor, Identificador, Nome) values(" & intEmissor & ", '" & intEmissor & "', '" & intEmissor & " N/Definido')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)

                End If
            End If
            intPasso = 3
            If InStr(strOrdemTrabalhoSub, ",") <> 0 Then
                lngOrdemTrabalho = CLng(Val(Mid(strOT, CInt(strOrdemTrabalhoSub.Split(New Char() {","c})(0)), CInt(strOrdemTrabalhoSub.Split(New Char() {","c})(1)))))
            Else
                lngOrdemTrabalho = CLng(Val(strOT))
            End If
            ' A work order of 0, which includes text Val cannot read, stops here with "Erro na
            ' linha:  3 OrdemTrabalho=0". Str adds a leading space, and Processamento.OrdemEntrada
            ' is not called.
            If lngOrdemTrabalho = 0 Then
                InserirRegistoPontoObra = "Erro na linha: " & Str(intPasso) & " OrdemTrabalho=0"
                Exit Function
            End If
            If InStr(strOficinaSub, ",") <> 0 Then
                strOficina = Mid(strOT, CInt(strOficinaSub.Split(New Char() {","c})(0)), CInt(strOficinaSub.Split(New Char() {","c})(1)))
            End If
            If strOficina <> "" Then
                ' LerCampoTabela returns the stored Oficina or "0", so an oficina that is not
                ' found gets a placeholder row.
                If LerCampoTabela("Oficinas", "Oficina", "Oficina='" & Replace(strOficina, "'", "''") & "'", "0") <> strOficina Then
                    'insere registo em oficinas
                    ErrorSqlDescriptionEvent = "Insert Into Oficinas(Oficina, Descricao) values('" & Replace(strOficina, "'", "''") & "', '" & Replace(strOficina, "'", "''") & " N/Definida')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)

                End If
            End If

            intPasso = 4

            ' Region Ler Fases
            If InStr(strFaseSub, ",") <> 0 Then
                intFase = CInt(Mid(strOT, CInt(strFaseSub.Split(New Char() {","c})(0)), CInt(strFaseSub.Split(New Char() {","c})(1))))
                If LerCampoTabela("Fases", "Fase", "Fase=" & intFase, 0) = 0 Then
                    'insere registo em fases
                    ErrorSqlDescriptionEvent = "Insert Into Fases(Fase, DescricaoFase) values(" & intFase & ", '" & intFase & "  N/Definida')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                End If
            End If
            intPasso = 5
            ' For an Integer, comparing with Nothing means comparing with 0, so only a nonzero
            ' phase goes through ConversaoFases.
            If intFase <> Nothing Then
                intFase = ConversaoFases(Num_Relogio, intFase)
            End If
            ' These branches fill in what is unknown from Obras. With no emissor and oficina "0",
            ' both come from the existing work order. With an oficina, the emissor comes from the
            ' row for that work order and oficina. With an emissor, the oficina comes from the row
            ' for both. When that row is missing, a placeholder Obras row is inserted instead.
            If intEmissor = 0 And strOficina = "0" And lngOrdemTrabalho > 0& Then
                'novo registo na tabela obras
                If LerCampoTabela("Obras", "OrdemTrabalho", "OrdemTrabalho=" & lngOrdemTrabalho, 0) = 0 Then
                    ' Inserir na tabela de obras
                    ErrorSqlDescriptionEvent = "Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao) values(" _
                        & intEmissor & ", " & lngOrdemTrabalho & ", '" & strOficina & "', '" & lngOrdemTrabalho _
                        & "  N/Definida')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                Else
                    intEmissor = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Obras.Emissor From Obras Where OrdemTrabalho=" & lngOrdemTrabalho) & "")
                    strOficina = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Obras.Oficina From Obras Where OrdemTrabalho=" & lngOrdemTrabalho) & ""
                End If
            ElseIf intEmissor = 0 And strOficina <> "0" And lngOrdemTrabalho > 0 Then
                'novo registo na tabela obras
                If LerCampoTabela("Obras", "OrdemTrabalho", "OrdemTrabalho=" & lngOrdemTrabalho & " And Oficina='" & Replace(strOficina, "'", "''") & "'", 0) = 0 Then
                    ' Insere também Oficina e Descrição
                    ' Inserir na tabela de obras
                    ErrorSqlDescriptionEvent = "Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao) values(" _
                        & intEmissor & ", " & lngOrdemTrabalho & ", '" & Replace(strOficina, "'", "''") & "', '" & lngOrdemTrabalho _
                        & "  N/Definida')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                Else
                    intEmissor = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Obras.Emissor From Obras Where OrdemTrabalho=" & lngOrdemTrabalho & " And Oficina='" & Replace(strOficina, "'", "''") & "'") & "")
                End If
            ElseIf intEmissor <> 0 And strOficina = "0" And lngOrdemTrabalho > 0 Then
                ' novo registo na tabela obras
                If LerCampoTabela("Obras", "OrdemTrabalho", "Emissor=" & intEmissor & " And OrdemTrabalho=" & lngOrdemTrabalho, 0) = 0 Then
                    ' Inserir na tabela de obras
                    ErrorSqlDescriptionEvent = "Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao) values(" _
                        & intEmissor & ", " & lngOrdemTrabalho & ", '" & strOficina & "', '" & lngOrdemTrabalho _
                        & "  N/Definida')"
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                Else
                    strOficina = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Obras.Oficina From Obras Where Emissor=" & intEmissor & " And OrdemTrabalho=" & lngOrdemTrabalho) & ""
                End If
            End If

            ' An emissor of -1 is replaced by the first positive emissor stored in Obras for this
            ' work order and oficina.
            If intEmissor = -1 Then
                'mudar o rs para obter os valores para o emmissor
                intEmissor = CInt(Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Obras.Emissor From Obras Where Obras.Emissor > 0 And OrdemTrabalho=" & lngOrdemTrabalho & " And Oficina='" & Replace(strOficina, "'", "''") & "'") & ""))
            End If

            ' Ensures an Obras row exists for the exact emissor, work order and oficina that the
            ' punch will reference.
            If LerCampoTabela("Obras", "OrdemTrabalho", "Emissor=" & intEmissor & " And OrdemTrabalho=" & lngOrdemTrabalho & " And Oficina='" & Replace(strOficina, "'", "''") & "'", 0) = 0 Then
                'inserir na tabela de obras
                ErrorSqlDescriptionEvent = "Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao) values(" _
                    & intEmissor & ", " & lngOrdemTrabalho & ", '" & Replace(strOficina, "'", "''") & "', '" & lngOrdemTrabalho _
                    & "  N/Definida')"
                SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
            End If

            intPasso = 6
            ' Região verificar registo (Mesmo funcionário, mesma data e horas iniciais)
            dtDataDiaAnterior = CDate(strDataHoraInicio)
            ' With MultiEmp, a PontoObras row for the employee starting within 2 minutes either
            ' side counts as the same punch. Without it, lngResultadoAux stays 0 and a new punch
            ' is always attempted.
            If MultiEmp Then
                strCondicao = "Select PontoObras.OrdemTrabalho From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObras.DataHoraInicio Between " & strSimboloData & Format(DateAdd(DateInterval.Minute, -2, dtDataDiaAnterior), "yyyy-MM-dd HH:mm") & strSimboloData & " And " & strSimboloData & Format(DateAdd(DateInterval.Minute, 2, dtDataDiaAnterior), "yyyy-MM-dd HH:mm") & strSimboloData
                lngResultadoAux = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strCondicao) & "")
            End If
            If lngResultadoAux = 0 Then
                intPasso = 7
                ' Numero de funcionário não existente
                If LerNumerosNaoIdentificados = True Then
                    If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & lngNumeroEmpregado) & "" = "" Then
                        ' Numero não existente
                        ErrorSqlDescriptionEvent = "Insert Into Pessoal(NumeroEmpregado, Nome) Values(" & lngNumeroEmpregado & ", '" & LTrim(Str(lngNumeroEmpregado)) & " N/Definido')"
                        SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                    End If
                End If
                strCondicao = "Insert Into PontoObras(NumeroEmpregado, Emissor, OrdemTrabalho, Oficina, Fase, Data, DataHoraInicio, Manual)" _
                    & " values(" & lngNumeroEmpregado & "," & intEmissor & "," & lngOrdemTrabalho _
                    & ",'" & Replace(strOficina, "'", "''") & "'," & intFase & ", " & strSimboloData & Left(strDataHoraInicio, 10) & strSimboloData _
                    & ", " & strSimboloData & strDataHoraInicio & strSimboloData & ", 1)"
                ' A punch with exactly the same start is not inserted again; the message is kept
                ' in strResultado instead.
                If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select PontoObras.NumeroEmpregado From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObras.DataHoraInicio=" & strSimboloData & strDataHoraInicio & strSimboloData) & "" = "" Then
                    SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strCondicao)
                Else
                    strResultado = "Erro Funcionário nº " & lngNumeroEmpregado & " DataHora: " & strDataHoraInicio & ", com ponto Obra já existente."
                End If
            Else

                ' When the nearby punch has another work order, a PontoObrasLinhas line is added
                ' under it, keyed by that punch's DataHoraInicio, with Contador one above the
                ' current maximum, or 1 when there are none. A nearby punch with the same work
                ' order adds nothing.
                If lngResultadoAux <> lngOrdemTrabalho Then
                    ' Já alguma vez foi registado no horário manual
                    Dim tmpData As String

                    tmpData = "Select PontoObras.DatahoraInicio From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado _
                        & " And PontoObras.DataHoraInicio Between " & strSimboloData _
                        & Format(DateAdd(DateInterval.Minute, -2, dtDataDiaAnterior), "yyyy-MM-dd HH:mm") & strSimboloData & " And " _
                        & strSimboloData & Format(DateAdd(DateInterval.Minute, 2, dtDataDiaAnterior), "yyyy-MM-dd HH:mm") & strSimboloData

                    dtDataHoraInFim = CDate(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(tmpData) & "")
                    dtDataHoraInicio = DateValue(CStr(dtDataHoraInFim))


                    intPasso = 8

                    If Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select PontoObras.OrdemTrabalho From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObras.DataHoraInicio=" & strSimboloData & Format(dtDataHoraInFim, "yyyy-MM-dd HH:mm:ss") & strSimboloData) & "") <> lngOrdemTrabalho Then
                        intPasso = 9
                        'Região obter o contador de linhas de ponto de obra
                        intContadorLinhas = CInt(Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Max(PontoObrasLinhas.Contador) As Contador From PontoObrasLinhas Where PontoObrasLinhas.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObrasLinhas.DataHoraInicio=" & strSimboloData & Format(dtDataHoraInFim, "yyyy-MM-dd HH:mm") & strSimboloData) & "") + 1)
                        strCondicao = "Insert Into PontoObrasLinhas(NumeroEmpregado, Emissor, OrdemTrabalho," _
                            & " Oficina, Data, DataHoraInicio, Contador) values(" & lngNumeroEmpregado _
                            & "," & intEmissor & "," & lngOrdemTrabalho & ",'" & Replace(strOficina, "'", "''") & "', '" & Format(dtDataHoraInicio, "yyyy-MM-dd") _
                            & "', '" & Format(dtDataHoraInFim, "yyyy-MM-dd HH:mm:ss") & "', " & intContadorLinhas & ")"
                        intPasso = 10
                        SQLStatus = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strCondicao)
                    End If
                End If
            End If

            If strResultado <> "" Then
                InserirRegistoPontoObra = strResultado
            Else
                InserirRegistoPontoObra = "Ok1"
            End If
            ' The day is added to DiasProcEmpregado when missing, and "Ok2" then replaces the
            ' earlier result text, including a duplicate message.
            If LerCampoTabela("DiasProcEmpregado", "NumeroEmpregado", "NumeroEmpregado=" & lngNumeroEmpregado & " And Inicio=" & strSimboloData & Format(DateValue(strDataHoraInicio), "yyyy-MM-dd") & strSimboloData, 0) = 0 Then
                intPasso = 11
                ErrorSqlDescriptionEvent = "INSERT INTO DiasProcEmpregado (NumeroEmpregado, Inicio) VALUES (" & lngNumeroEmpregado & ", '" & Left(strDataHoraInicio, 10) & "')"
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ErrorSqlDescriptionEvent)
                InserirRegistoPontoObra = "Ok2"

            End If
            intPasso = 13

            Processamento.OrdemEntrada(lngNumeroEmpregado, lngNumeroEmpregado, DateValue(strDataHoraInicio), DateValue(strDataHoraInicio), Principal.lngEvento, "")
        Catch ex As Exception
            InserirRegistoPontoObra = "Erro na linha: " & Str(intPasso) & " strData=" & strDataHoraInicio & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Maps a clock function code to a phase through the ConversaoFases table for the given clock.
    ''' Without a mapping, or on an error, the code comes back unchanged. Str puts a leading space
    ''' before each number, which the SQL text tolerates.
    ''' </summary>
    Public Function ConversaoFases(intRelogio As Integer, intFase As Integer) As Integer
        Dim rsX As New DataTable
        Dim strSql As String

        On Error GoTo Erro
        ConversaoFases = intFase
        strSql = " SELECT ConversaoFases.Fase FROM ConversaoFases WHERE ConversaoFases.NumeroRelogio = "
        strSql = strSql & Str(intRelogio) & " AND ConversaoFases.Funcao = " & Str(intFase)
        rsX = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If rsX.Rows.Count > 0 Then
            ConversaoFases = CInt(rsX.Rows(0)("Fase"))
        End If
        rsX.Clear()
        Exit Function
Erro:
    End Function

    ''' <summary>
    ''' Resolves a number that may be a card number or an employee number through
    ''' ConversaoNumCartaoNumEmp, changing lngNumeroEmpregado in place. A row whose card number
    ''' equals the input and that has an employee number replaces the input, once. Returns True when
    ''' no row matches or the number was translated. Otherwise it returns True only if every row has
    ''' a CodigoCartao or names the input as employee. Any exception returns False. Example: input
    ''' 500 with a row for card 500 and employee 12 becomes 12, returning True.
    ''' </summary>
    Public Function NumeroCartaoEmpregado(ByRef lngNumeroEmpregado As Long, blnVisitante As Boolean) As Boolean
        Dim rs As New DataTable
        Dim strCriterioPesquisaRel As String
        Dim lngNumeroEMp As Long
        Dim aux As Integer
        Dim resultado As Boolean

        Try
            resultado = True
            lngNumeroEMp = lngNumeroEmpregado
            strCriterioPesquisaRel = " SELECT ConversaoNumCartaoNumEmp.NumeroCartaoPonto,"
            strCriterioPesquisaRel = strCriterioPesquisaRel & "ConversaoNumCartaoNumEmp.NumeroEmpregado,"
            strCriterioPesquisaRel = strCriterioPesquisaRel & "ConversaoNumCartaoNumEmp.Visitante,"
            strCriterioPesquisaRel = strCriterioPesquisaRel & "ConversaoNumCartaoNumEmp.CodigoCartao"
            strCriterioPesquisaRel = strCriterioPesquisaRel & " FROM ConversaoNumCartaoNumEmp"
            strCriterioPesquisaRel = strCriterioPesquisaRel & " WHERE ConversaoNumCartaoNumEmp.NumeroEmpregado>=1"
            strCriterioPesquisaRel = strCriterioPesquisaRel & " And (ConversaoNumCartaoNumEmp.NumeroEmpregado = " & lngNumeroEmpregado
            strCriterioPesquisaRel = strCriterioPesquisaRel & " Or ConversaoNumCartaoNumEmp.NumeroCartaoPonto = " & lngNumeroEmpregado & ")"
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strCriterioPesquisaRel)


            aux = 1
            Do While aux <= rs.Rows.Count
                If lngNumeroEmpregado = rs.Rows(aux - 1)(0) And _
                        lngNumeroEmpregado = lngNumeroEMp And _
                        (rs.Rows(aux - 1)(1) & "") <> "" Then
                    lngNumeroEmpregado = rs.Rows(aux - 1)(1)
                ElseIf (rs.Rows(aux - 1)(3) & "") <> "" Or lngNumeroEMp = rs.Rows(aux - 1)(1) Then

                Else
                    resultado = False
                End If
                If rs.Rows(aux - 1)(2) Then blnVisitante = True
                aux += 1
            Loop

            If Not (lngNumeroEmpregado = lngNumeroEMp) Then
                resultado = True
            End If
        Catch ex As Exception
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns every row of SELECT campos FROM strTabela WHERE Condicao as text, with ";" after
    ''' each value and LF then CR after each row. WHERE is always written, so Condicao must not be
    ''' empty. A failing statement is skipped by Resume Next, so a failed query gives "" or the rows
    ''' read so far.
    ''' </summary>
    Public Function LerCamposTabela(strTabela As String, campos As String, Condicao As String) As String
        Dim i As Integer
        Dim strResultado As String = ""
        Dim rsT As New DataTable
        Dim strSql As String
        Dim linhaAtual As Integer

        On Error GoTo Erro

        strSql = "SELECT " & campos & " FROM " & strTabela & " Where " & Condicao
        rsT = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)


        linhaAtual = 0
        While linhaAtual <= rsT.Rows.Count - 1
            For i = 0 To rsT.Columns.Count - 1
                strResultado = strResultado & rsT.Rows(linhaAtual).Item(i) & ";"
            Next i
            strResultado = strResultado & vbLf & vbCr
            linhaAtual = linhaAtual + 1

        End While
        Return strResultado
Erro:
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the opposite of DataHoraVerao, so an error inside that function makes this one
    ''' return True.
    ''' </summary>
    Public Function DataHoraInverno(dtDataHora As DateTime) As Boolean
        DataHoraInverno = Not DataHoraVerao(dtDataHora)
    End Function

    ''' <summary>
    ''' True when dtDataHora falls from the last Sunday of March at 01:00 to the last Sunday of
    ''' October at 02:00 of its own year, both ends included; InicioFimHoraInverno finds those
    ''' Sundays. Any error leaves the result False.
    ''' </summary>
    Public Function DataHoraVerao(dtDataHora As DateTime) As Boolean
        Dim dtDateStart As DateTime
        Dim dtDateStop As DateTime

        DataHoraVerao = False
        On Error GoTo Erro
        dtDateStart = CDate(CDate(Year(dtDataHora) & "-03-30") & " 01:00:00")
        dtDateStart = InicioFimHoraInverno(dtDateStart)
        dtDateStop = CDate(CDate(Year(dtDataHora) & "-10-31") & " 02:00:00")
        dtDateStop = InicioFimHoraInverno(dtDateStop)
        If dtDataHora >= dtDateStart And dtDataHora <= dtDateStop Then Return True
        Exit Function
Erro:
    End Function

    ''' <summary>
    ''' Returns the last Sunday of dtData's month at dtData's hour, with minutes dropped. It starts
    ''' from the month's last day at that hour and steps back one day at a time until it reaches a
    ''' Sunday.
    ''' </summary>
    Public Function InicioFimHoraInverno(dtData As DateTime) As DateTime
        Dim dtDia As DateTime
        Dim dtDiaUtil As DateTime

        On Error GoTo Erro
        dtDia = UltimoDiaMes(dtData)
        dtDia = DateAdd(DateInterval.Hour, CInt(Hour(dtData)), dtDia)

        While Weekday(dtDia) <> vbSunday

            dtDia = DateAdd(DateInterval.Day, -1, dtDia)
        End While

        If dtData = dtDia Then dtDiaUtil = dtDia
        Return dtDia
Erro:
        Return dtDiaUtil
    End Function

    ''' <summary>
    ''' Calls LerCamposTabela on the SOAP service whose description address is formed from
    ''' CronosWeb, using the COM client MSSOAP.SoapClient30 with the automatic proxy enabled. Setup
    ''' errors go to Erro, which shows a message only when Principal.MsgOk is 2 and then continues
    ''' with the next statement. The remote call on the unprepared client then fails too, and its
    ''' error text becomes the result. Any failure of the call itself returns Err.Description, so
    ''' error text arrives in the same string as data.
    ''' </summary>
    Public Function LerCamposTabelaWeb(strTabela As String, strCampos As String, strFiltro As String, ByVal CronosWeb As String) As String
        Dim soap As Object
        Dim strUrl As String
        Dim blnOK As Boolean
        Dim linha As Integer

        On Error GoTo TrataErro
        LerCamposTabelaWeb = ""
        strUrl = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo Erro
        soap = CreateObject("MSSOAP.SoapClient30")
        soap.mssoapinit(strUrl)
        soap.ConnectorProperty("EnableAutoProxy") = True
        blnOK = True
        On Error GoTo TrataErro
        LerCamposTabelaWeb = CStr(soap.LerCamposTabela(strTabela, strCampos, strFiltro))
        Exit Function
TrataErro:
        LerCamposTabelaWeb = Err.Description
        Resume Next
Erro:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        blnOK = False
        Resume Next
    End Function

    ''' <summary>
    ''' Same setup and error handling as LerCamposTabelaWeb, calling GravarDadosTabela with the
    ''' table, the field list and the data text.
    ''' </summary>
    Public Function GravarDadosTabelaWeb(strTabela As String, strCampos As String, strDados As String, ByVal CronosWeb As String) As String
        Dim soap As Object
        Dim strUrl As String
        Dim blnOK As Boolean
        Dim linha As Integer

        On Error GoTo TrataErro
        GravarDadosTabelaWeb = ""
        strUrl = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo Erro
        soap = CreateObject("MSSOAP.SoapClient30")
        soap.mssoapinit(strUrl)
        soap.ConnectorProperty("EnableAutoProxy") = True
        blnOK = True
        On Error GoTo TrataErro
        GravarDadosTabelaWeb = CStr(soap.GravarDadosTabela(strTabela, strCampos, strDados))
        Exit Function
TrataErro:
        GravarDadosTabelaWeb = Err.Description
        Resume Next
Erro:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        blnOK = False
        Resume Next
    End Function

    ''' <summary>
    ''' Same setup and error handling as LerCamposTabelaWeb, calling AlterarCamposTabela with the
    ''' table, the field and data list and the data text.
    ''' </summary>
    Public Function AlterarCamposTabelaWeb(strTabela As String, strCamposDados As String, strDados As String, ByVal CronosWeb As String) As String
        Dim soap As Object
        Dim strUrl As String
        Dim blnOK As Boolean
        Dim linha As Integer

        On Error GoTo TrataErro
        AlterarCamposTabelaWeb = ""
        strUrl = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo Erro
        soap = CreateObject("MSSOAP.SoapClient30")
        soap.mssoapinit(strUrl)
        soap.ConnectorProperty("EnableAutoProxy") = True
        blnOK = True
        On Error GoTo TrataErro
        AlterarCamposTabelaWeb = CStr(soap.AlterarCamposTabela(strTabela, strCamposDados, strDados))
        Exit Function
TrataErro:
        AlterarCamposTabelaWeb = Err.Description
        Resume Next
Erro:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (AlterarCamposTabelaWeb) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        blnOK = False
        Resume Next
    End Function

    ''' <summary>
    ''' Sends a punch to the service's InserirPonto, with the time formatted "yyyy-MM-dd HH:mm" and
    ''' the address taken from Principal.CronosWeb. Unlike its siblings, the Erro handler has no
    ''' Resume, so a setup failure ends the function with "" after the optional message. A failed
    ''' remote call still returns the error text.
    ''' </summary>
    Public Function inserirPontoWeb(ByVal lngNumeroEmpregado As Long, ByVal dtDatahora As DateTime, _
            ByVal numRelogio As Integer, ByVal lngIsInValid As Long) As String

        Dim soap As Object
        Dim strUrl As String
        Dim blnOK As Boolean
        Dim linha As Integer

        On Error GoTo TrataErro
        inserirPontoWeb = ""
        strUrl = Principal.CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo Erro
        soap = CreateObject("MSSOAP.SoapClient30")
        soap.mssoapinit(strUrl)
        soap.ConnectorProperty("EnableAutoProxy") = True
        On Error GoTo TrataErro
        inserirPontoWeb = CStr(soap.InserirPonto(lngNumeroEmpregado, Format(dtDatahora, "yyyy-MM-dd HH:mm"), numRelogio, lngIsInValid))
        Exit Function
TrataErro:
        inserirPontoWeb = Err.Description
        Resume Next
Erro:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & Principal.CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
    End Function

    ''' <summary>
    ''' Runs strSql on the service's LerstrSql, passing the field and line separators through
    ''' unchanged. A setup failure returns "", the value set at the start, after the optional
    ''' message; a failed call returns the error text.
    ''' </summary>
    Public Function LerstrSqlWeb(ByVal strSql As String, ByVal strSeparadorCampos As String, ByVal strFimLinha As String, ByVal CronosWeb As String) As String
        Dim soap As Object
        Dim strUrl As String
        Dim blnOK As Boolean
        Dim linha As Integer

        On Error GoTo TrataErro
        LerstrSqlWeb = ""
        strUrl = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo Erro
        soap = CreateObject("MSSOAP.SoapClient30")

        soap.mssoapinit(strUrl)
        soap.ConnectorProperty("EnableAutoProxy") = True
        blnOK = True
        On Error GoTo TrataErro
        Return CStr(soap.LerstrSql(strSql, strSeparadorCampos, strFimLinha))
TrataErro:
        Return Err.Description

Erro:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        blnOK = False
        Return LerstrSqlWeb

    End Function


    ''' <summary> funçao que lê ficheiro txt e procura por uma linha
    ''' Input Nome do ficheiro a Pesquisar, texto da linha a procurar
    ''' </summary>
    Public Function LerFicheiroTxt(nomeFicheiro As String, ByVal TextoPesquisa As String) As String
        ' The first non-empty line containing TextoPesquisa is returned at once, and Using closes
        ' the reader on that early return. An empty search text matches the first non-empty line,
        ' since InStr returns 1 for it. A missing file or a read error returns "".
        Dim strResultado As String
        Dim Var As String
        Dim linhaF As String

        Dim Num(1) As String
        On Error GoTo TrataErro

        strResultado = ""
        Dim Ficheiro As Integer = FreeFile()
        Using objReader As New System.IO.StreamReader(nomeFicheiro)
            Dim i As Integer = 0

            Do While objReader.EndOfStream = False
                linhaF = objReader.ReadLine()
                If linhaF <> "" Then
                    If InStr(linhaF, TextoPesquisa) <> 0 Then
                        strResultado = linhaF
                        Return strResultado
                    End If
                    i += 1
                End If
            Loop
        End Using
        Return strResultado

TrataErro:
        Return strResultado
    End Function
End Module
End Namespace
