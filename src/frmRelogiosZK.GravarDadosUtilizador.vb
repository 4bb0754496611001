' Keeps employee and access-schedule records in the database in step with a time clock.
' gravarDadosUtilizador finds an employee by employee or card number. If one is found, it renames
' the employee's object and then inserts or updates the card-conversion row. If none is found, it
' creates the Pessoal row, the object and a full ConversaoNumCartaoNumEmp row. LerHorariosAcesso
' collects the zone numbers listed in HorariosAcesso, reads each unimported zone from CZKEM1 and
' stores it as one Horarios row plus seven daily periods. The routines share no state beyond the
' database.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' An empty strPassWord or a strCodigoTag of "0" means that field is left out. On a runtime
    ''' error, a line naming the last step reached (intP) is appended to .\ErrosWS.txt.
    ''' </summary>
    Public Function gravarDadosUtilizador(ByVal intNumeroRelogio As Integer, ByVal lngNumeroEmpregado As Long, ByVal strNome As String, ByVal strPassWord As String, ByVal lngTipoUtilizador As Long, ByVal dblActivo As Boolean, ByVal strCodigoTag As String, ByVal lngGrupoHorarioAcesso As Long, ByVal strHorariosAcesso As String)
        On Error GoTo TrataErro
        Dim rsAux As New DataTable
        ' Each used row holds a column name in column 0 and its value in column 1, already written
        ' as an SQL literal (text values quoted). The array is then handed to InserirNovoRegisto.
        Dim mDados(8, 8) As String
        Dim intP As Integer
        Dim lngIdObjecto As Long
        Dim lngNumeroCartao As Long
        Dim lngRegAfectados As Long
        Dim strComando As String

        ' lngNumeroEmpregado is matched against both the employee number and the card number. The
        ' ORDER BY makes row 0 the lowest employee number when both match, e.g. employee 120 and
        ' another employee whose card is 120.
        strComando = "SELECT Pessoal.NumeroEmpregado, Pessoal.IdObjecto, Objectos.Descricao As NomeAbreviado, ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.Activo, ConversaoNumCartaoNumEmp.GrupoHorarioAcesso, ConversaoNumCartaoNumEmp.HorariosAcesso FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado Where Objectos.TipoObjecto=" & 40 & " And (Pessoal.NumeroEmpregado=" & lngNumeroEmpregado & " Or ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & lngNumeroEmpregado & ") ORDER BY Pessoal.NumeroEmpregado"
        intP = 1

        rsAux = FastExecReader(strComando)
        intP = 2

        If rsAux.Rows.Count > 0 Then
            lngIdObjecto = rsAux.Rows(0)("IdObjecto")
            ' A NULL card number falls back to the employee number, so employee 57 with no card is
            ' treated as card 57.
            If IsDBNull(rsAux.Rows(0)("NumeroCartaoPonto")) Then
                lngNumeroCartao = lngNumeroEmpregado
            Else
                lngNumeroCartao = rsAux.Rows(0)("NumeroCartaoPonto")
            End If

            ' Actualizar nome
            strComando = "Update Objectos Set Objectos.Descricao='" & Replace(strNome, "'", "''") & "'" & " Where Objectos.TipoObjecto=" & 40 & " And Objectos.IdObjecto=" & lngIdObjecto
            ' Single quotes are doubled so the name stays inside the SQL literal: O'Neil becomes
            ' O''Neil.
            lngRegAfectados = FastExecNonQuery(strComando)

            intP = 3

            ' Ver se o utilizador já existe mas está mal gravado ná tabela ConversaoNumCartaoNumEmp
            If FastExecScalar("Select ConversaoNumCartaoNumEmp.NumeroCartaoPonto From ConversaoNumCartaoNumEmp Where ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & lngNumeroCartao) & "" = "" Then
                ' Optional columns are appended here in the same order as their values on the
                ' Values line, so columns and values stay aligned.
                strComando = "Insert Into ConversaoNumCartaoNumEmp(NumeroCartaoPonto, NumeroEmpregado, TipoUtilizador, Activo"
                If strPassWord <> "" Then
                    strComando = strComando & ", SenhaRelogio"
                End If
                If strCodigoTag <> "0" Then
                    strComando = strComando & ", CodigoCartao"
                End If

                ' Activo is stored as -1 for True and 0 for False.
                strComando = strComando & ") Values(" & lngNumeroCartao & ", " & lngNumeroEmpregado & ", " & lngTipoUtilizador & ", " & IIf(dblActivo, -1, 0) & IIf(strPassWord <> "", ", '" & Replace(strPassWord, "'", "''") & "'", "") & IIf(strCodigoTag <> "0", ", '" & Replace(strCodigoTag, "'", "''") & "'", "") & ")"
                intP = 4

                lngRegAfectados = FastExecNonQuery(strComando)
            Else
                ' Password and tag are overwritten only when supplied. Neither this update nor the
                ' insert above touches NumeroRelogio, GrupoHorarioAcesso or HorariosAcesso.
                strComando = "Update ConversaoNumCartaoNumEmp Set TipoUtilizador=" & lngTipoUtilizador & ", Activo=" & IIf(dblActivo, -1, 0) & IIf(strPassWord <> "", ", SenhaRelogio='" & Replace(strPassWord, "'", "''") & "'", "") & IIf(strCodigoTag <> "0", ", CodigoCartao='" & Replace(strCodigoTag, "'", "''") & "'", "") & " Where ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & lngNumeroCartao
                intP = 5

                lngRegAfectados = FastExecNonQuery(strComando)
            End If

        Else

            mDados(0, 0) = "NumeroEmpregado"
            mDados(0, 1) = lngNumeroEmpregado
            mDados(1, 0) = "Nome"
            ' A blank name becomes the number plus " N/Definido", e.g. 57 gives '57 N/Definido'.
            ' LTrim removes the leading space that Str puts before positive numbers.
            mDados(1, 1) = "'" & IIf(strNome <> "", Replace(strNome, "'", "''"), LTrim(Str(lngNumeroEmpregado)) & " N/Definido") & "'"

            ' Ver se o utilizador já existe mas está mal gravado ná tabela Pessoal
            If FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & lngNumeroEmpregado) & "" = "" Then
                intP = 6

                ' Runs only when no Pessoal row has this number, so an existing row is reused
                ' rather than duplicated.
                InserirNovoRegisto("Pessoal", mDados, False, False)
            End If

            intP = 7

            ' Criar objecto
            CriaObjecto(40, strNome, "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)

            ' Rows 0 and 1 of mDados are overwritten for the second table. A new record gets a
            ' card number equal to its employee number.
            mDados(0, 0) = "NumeroRelogio"
            mDados(0, 1) = intNumeroRelogio
            mDados(1, 0) = "NumeroCartaoPonto"
            mDados(1, 1) = lngNumeroEmpregado
            mDados(2, 0) = "NumeroEmpregado"
            mDados(2, 1) = lngNumeroEmpregado
            mDados(3, 0) = "SenhaRelogio"
            mDados(3, 1) = "'" & Replace(strPassWord, "'", "''") & "'"
            mDados(4, 0) = "TipoUtilizador"
            mDados(4, 1) = lngTipoUtilizador
            mDados(5, 0) = "Activo"
            mDados(5, 1) = IIf(dblActivo, -1, 0)
            mDados(6, 0) = "CodigoCartao"
            mDados(6, 1) = "'" & Replace(strCodigoTag, "'", "''") & "'"
            ' Rows 7 and 8 are filled only when a group or schedule list is given.
            If lngGrupoHorarioAcesso <> 0 Then
                mDados(7, 0) = "GrupoHorarioAcesso"
                mDados(7, 1) = lngGrupoHorarioAcesso
            End If
            If strHorariosAcesso <> "" Then
                mDados(8, 0) = "HorariosAcesso"
                mDados(8, 1) = "'" & Replace(strHorariosAcesso, "'", "''") & "'"
            End If

            intP = 8

            ' Cria registo
            InserirNovoRegisto("ConversaoNumCartaoNumEmp", mDados, False, False)
        End If

        Return True
TrataErro:
        GravaLinha(".\ErrosWS.txt", "gravarDadosUtilizador(" & intP & "): Erro ao gravar dados utilizador na base dados Cronos")

    End Function

    ''' <summary>
    ''' Returns how many zones were imported. The On Error handler returns the count reached so far.
    ''' </summary>
    Public Function LerHorariosAcesso(ByVal Num_Relogio As Byte) As Integer
        On Error GoTo TrataErro
        Dim rsAux As New DataTable
        ' Indexed by zone number 1 to 20; a slot holds the zone number itself once any employee
        ' lists it.
        Dim mDados(20) As String
        Dim strDados() As String
        Dim intI As Integer
        Dim intJ As Integer
        Dim intK As Integer
        Dim intNumHorario As Integer
        Dim intP As Integer
        Dim intDiaSemana As Integer
        Dim lngNumHorario As Long
        Dim lngIdHorAcesso As Long
        Dim strHorInicio As String
        Dim strHorFim As String
        Dim strComando As String
        Dim strDadosHorAcesso As String

        strDadosHorAcesso = ""
        intNumHorario = 0

        ' Lê horários de acesso da tabela ConversaoNumCartaoNumEmp
        strComando = "SELECT ConversaoNumCartaoNumEmp.HorariosAcesso " & _
                     "FROM ConversaoNumCartaoNumEmp " & _
                     "Where Not ConversaoNumCartaoNumEmp.HorariosAcesso IS NUll " & _
                     "Group BY ConversaoNumCartaoNumEmp.HorariosAcesso"
        rsAux = FastExecReader(strComando)
        intI = 0
        Do While intI <= rsAux.Rows.Count - 1
            ' HorariosAcesso is a colon-separated list of zones, e.g. "3:7:0" marks zones 3 and 7.
            ' Val yields 0 for the zero, so it is skipped.
            strDados = Split(rsAux.Rows(intI)("HorariosAcesso"), ":")
            For intK = 0 To UBound(strDados)
                intJ = Val(strDados(intK))
                If intJ > 0 Then
                    mDados(intJ) = intJ
                End If
            Next
            intI = intI + 1
        Loop
        rsAux.Clear()

        For intI = 0 To 19
            ' intI + 1 walks the zone slots 1 to 20.
            lngIdHorAcesso = mDados(intI + 1)
            If lngIdHorAcesso > 0 Then

                ' A zone is imported only when no schedule has its IdHorarioAcesso yet, so running
                ' this again skips zones already imported. The Horarios row is written only after
                ' the clock is read.
                If FuncoesWeb.LerCampoTabela("Horarios", "Horario", "IdHorarioAcesso=" & lngIdHorAcesso, 0) = 0 Then
                    If CZKEM1.GetTZInfo(Num_Relogio, lngIdHorAcesso, strDadosHorAcesso) = True Then
                        ' Takes the next Horario number before inserting, so the periods below can
                        ' refer to it.
                        lngNumHorario = FuncoesWeb.ProximoNumero("Horario", "Horarios", 1, "", 0, 1)
                        strComando = "Insert Into Horarios(Horario, Descricao, TipoHorario, IdHorarioAcesso, Activo) Values(" & lngNumHorario & ", " & "'Horário acesso nº " & lngIdHorAcesso & "', -2, " & lngIdHorAcesso & ", -1)"
                        FastExecNonQuery(strComando)
                        ' The zone text is read as seven 8-character blocks, one per weekday. Each
                        ' block holds start and end as HHMMHHMM, so a day-0 block "08001730"
                        ' becomes period 08:00 to 17:30 on DiaDeSemana 1.
                        For intDiaSemana = 0 To 6
                            intP = intDiaSemana + 1
                            strHorInicio = Mid(strDadosHorAcesso, intDiaSemana * 8 + 1, 2) & ":" & Mid(strDadosHorAcesso, intDiaSemana * 8 + 1 + 2, 2)
                            strHorFim = Mid(strDadosHorAcesso, intDiaSemana * 8 + 1 + 4, 2) & ":" & Mid(strDadosHorAcesso, intDiaSemana * 8 + 1 + 4 + 2, 2)

                            strComando = "Insert Into HorariosPeriodos(Horario, TipoPeriodo, DiaDeSemana, HoraInicio, HoraFim) Values(" & lngNumHorario & ", " & "1, " & intP & ", '" & Replace(strHorInicio, "'", "''") & "', '" & Replace(strHorFim, "'", "''") & "')"
                            FastExecNonQuery(strComando)
                        Next
                        ' Counts only zones whose GetTZInfo call succeeded.
                        intNumHorario += 1
                    End If
                End If
            End If
        Next

        Return intNumHorario

TrataErro:
        Return intNumHorario

    End Function

    ''' <summary>
    ''' These clock event routines do no work, so fingerprint, verify and attendance events change
    ''' nothing here.
    ''' </summary>
    Private Sub CZKEM1_OnFinger()
    End Sub

    Private Sub CZKEM1_OnVerify(ByVal iUserID As Integer)
        If iUserID <> -1 Then
        End If
    End Sub

    ''' <summary>
    ''' All transaction fields (enroll number, state, method, date and time parts) are received and
    ''' ignored.
    ''' </summary>
    Private Sub CZKEM1_OnAttTransaction(ByVal iEnrollNumber As Integer, ByVal iIsInValid As Integer, ByVal iAttState As Integer, ByVal iVerifyMethod As Integer, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer)
    End Sub

End Class
