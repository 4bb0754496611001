' Exports data for an interface number by asking a SOAP web service at CronosWeb for a stored SQL
' command and writing the rows it returns to a text file. ExportarPontoObras reads the command for
' section 2, sets the export's date range to a single day, picks the output file and passes
' everything to ExportarDados. ExportarDados runs the command through the service and writes one
' line per row. Both functions record the current step in intNumErro and show errors only when
' MsgOk is 2.
Namespace LordaVex
Public Module Exportacao_Dados
    Public Function ExportarPontoObras(ByVal intInterface As Integer) As String

        Dim FileName As String, intNumErro As Integer, ExportWS As Object
        Dim SqlExportacao As String = "", SqlExportacaoHeader As String = "", strData As Date
        ExportarPontoObras = ""

        ' Without a CronosWeb address no command is read, so SqlExportacao stays empty and no file
        ' is written.
        If CronosWeb <> "" Then

            On Error GoTo ErroWS

            Dim strSvc As String = CronosWeb & "/cronosservice.asmx?wsdl"

            ExportWS = CreateObject("MSSOAP.SoapClient30")

            intNumErro = 1
            ' intNumErro is set before each service call so the error report shows which step
            ' failed: 1 for init, 2 for proxy, 3 for the data calls.
            ExportWS.MSSoapInit(strSvc, "", "", "")

            intNumErro = 2
            ExportWS.ConnectorProperty("EnableAutoProxy") = True

            intNumErro = 3
            SqlExportacao = ExportWS.LerCamposTabela("ExportacaoSeccao", "ComandoSql", "CodigoSeccao=2 And Interface=" & intInterface)

            If SqlExportacao <> "" Then

                'Por omissão,se já for depois das 20 horas exporta o dia de hoje, caso contrário exporta o dia de ontem
                strData = Now
                ' Hour 20 still counts as before the cut-off. At 20:45 Hour gives 20, so the
                ' previous day is exported; from 21:00 the current day is.
                If Hour(strData) <= 20 Then
                    strData = DateAdd(DateInterval.Day, -1, Now)
                End If

                ' Start and end date on the Exportacao row for this interface are both set to the
                ' same day, in yyyy-MM-dd form.
                ExportWS.AlterarCamposTabela("Exportacao", "DataInicio='" & Format(strData, "yyyy-MM-dd") & "', DataFim='" & Format(strData, "yyyy-MM-dd") & "'", "Interface=" & intInterface)

                SqlExportacao = SqlExportacao.Replace(";", "")

            End If

            ExportWS = Nothing

        End If

        On Error GoTo TrataErro

        ' A FicheiroExportacao value overrides the name. Otherwise interfaces 1000 to 1999 go to
        ' PontoObras.txt, 320 and 184 go to Vencimentos.csv, and all others go to Vencimentos.txt
        ' in DirectoriaAplicacao.
        If FicheiroExportacao <> "" Then
            FileName = FicheiroExportacao
        Else
            If intInterface >= 1000 And intInterface < 2000 Then
                FileName = DirectoriaAplicacao & "\PontoObras.txt"
            Else
                If intInterface = 320 Or intInterface = 184 Then
                    FileName = DirectoriaAplicacao & "\Vencimentos.csv"
                Else
                    FileName = DirectoriaAplicacao & "\Vencimentos.txt"
                End If
            End If
        End If

        If SqlExportacao <> "" Then
            ExportarDados(SqlExportacao, SqlExportacaoHeader, FileName, intInterface)
        End If

        Exit Function

TrataErro:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (ExportarPontoObras): Linha:" & intNumErro & Err.Description, MsgBoxStyle.Critical, "Erro")
        Else
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  Linha:" & intNumErro & " " & Err.Description)
        End If
        Exit Function

' Web service failures land here. Nothing is logged, and the function returns the empty string it
' was given at the start.
ErroWS:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (ExportarPontoObras) WelnoLia: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Function
    Public Function ExportarDados(ByVal SqlExportacao As String, ByVal SqlExportacaoHeader As String, ByVal filename As String, ByVal intInterface As Integer) As Boolean

        Dim intOpcao As Integer = 1, intSeccao As Integer = 2
        Dim Dados() As String, strLinha() As String, tab1 As New DataTable, tab2 As New DataTable, i As Integer, intNumErro As Integer

        '****************************************************************************
        '*** Ambiente Cliente/ Web Service ****
        Dim ExportWS As Object, source As String
        Dim separador As String = ";", campoTexto As String = ";", quebraLinha As String = "#"
        Dim j As Integer

        ' Commas become the ; separator and brackets are removed before splitting, so
        ' [Nome],[Data] gives two names and j = 1.
        If SqlExportacaoHeader <> "" Then
            SqlExportacaoHeader = SqlExportacaoHeader.Replace(",", separador)
            SqlExportacaoHeader = SqlExportacaoHeader.Replace("[", "")
            SqlExportacaoHeader = SqlExportacaoHeader.Replace("]", "")
            strLinha = Split(SqlExportacaoHeader, separador)
            j = UBound(strLinha)
        End If

        If CronosWeb <> "" Then

            On Error GoTo ErroWS

            source = CronosWeb & "/cronosservice.asmx?wsdl"
            'Create the instance
            ExportWS = CreateObject("MSSOAP.SoapClient30")
            'Initialize the connector
            intNumErro = 1
            ExportWS.MSSoapInit(source, "", "", "")

            intNumErro = 2
            ExportWS.ConnectorProperty("EnableAutoProxy") = True

            intNumErro = 3
            Dim strResultado As String
            ' The service returns every row in one string, with fields joined by campoTexto and
            ' rows separated by quebraLinha (#).
            strResultado = ExportWS.LerstrSql(SqlExportacao, campoTexto, quebraLinha)

            If SqlExportacao <> "" Then
                ' Each #-separated piece is appended as its own line in the output file through
                ' GravaLinha.
                Dados = Split(strResultado, "#")
                For i = 0 To UBound(Dados)
                    FuncoesWeb.GravaLinha(filename, Dados(i))
                Next
            End If

            ExportWS = Nothing
        End If

        On Error GoTo TrataErro
        Return True

TrataErro:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (ExportarDados): Linha:" & intNumErro & Err.Description, MsgBoxStyle.Critical, "Erro")
        Else
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  Linha:" & intNumErro & " " & Err.Description)
        End If
        Exit Function

' A web service error ends here and returns False, the Boolean default, because Return True is
' never reached.
ErroWS:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (ExportarDados) WelnoLia: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Function
    Public Function FormataData(ByVal dtdata As Date, ByVal strFormatoData As String) As String
        On Error GoTo TrataErro
        Dim retorno As String = ""

        ' Both the Portuguese AAAA and the YYYY spellings are accepted, in any letter case. Day
        ' and month are padded to two digits, so day 5 becomes 05. Any other format returns an
        ' empty string.
        If UCase(strFormatoData) = "AAAAMMDD" Or UCase(strFormatoData) = "YYYYMMDD" Then

            Dim strDia As String = Right("0" & DatePart(DateInterval.Day, dtdata), 2)
            Dim strMes As String = Right("0" & Month(dtdata), 2)
            Dim strAno As String = Year(dtdata)
            Return strAno & strMes & strDia

        ElseIf UCase(strFormatoData) = "DDMMAAAA" Or UCase(strFormatoData) = "DDMMYYYY" Then

            Dim strDia As String = Right("0" & DatePart(DateInterval.Day, dtdata), 2)
            Dim strMes As String = Right("0" & Month(dtdata), 2)
            Dim strAno As String = Year(dtdata)
            Return strDia & strMes & strAno

        End If
        Return retorno
' After the message, the empty retorno is returned.
TrataErro:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Return retorno
    End Function
End Module
End Namespace
