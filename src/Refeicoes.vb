' Records and validates canteen meals in the RefeicoesUtente table through
' LigacaoFastOLEDB.FastExecReader, with date, meal-type and next-working-day helpers. A card read
' enters at GravaTabelaRefeicoesUtente. It resolves the employee, drops the seconds, finds the
' meal type from the time window and refreshes the cached next-meal date. It then tries
' ValidarRefeicaoRelogio to consume an open clock booking for today. Failing that, it checks
' PermissaoEfectuarRefeicoes and hands over to InserirNovaRefeicao, which updates the matching row
' or inserts one through InserirRefeicao. Principal.dtDataProximaRef and Principal.MsgLog are
' shared module-wide: the first caches the day meals are booked on, and the second gates most
' confirmation prompts.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Module Refeicoes


    ''' <summary>
    ''' Decides what a meal request for one employee, day and type does to RefeicoesUtente: mark an
    ''' existing row eaten, reactivate or cancel it, change its meal number, or insert a new row.
    ''' Returns True only when the request is accepted; an already eaten row, a declined prompt or
    ''' an error leave it False. marcacoes selects booking mode, and EntradaDadosViaCom suppresses
    ''' the "already eaten" message and forces the "keep booking" answer.
    ''' </summary>
    Function InserirNovaRefeicao(ByVal lngNumeroEmpregado As Long, _
                                 ByVal dtData As DateTime, _
                                 ByVal intTipoRefeicao As Integer, _
                                 ByVal intRefeicao As Integer, _
                                 ByVal marcacoes As Boolean, _
                                 ByVal blnVisitante As Boolean, _
                                 ByVal EntradaDadosViaCom As Boolean, _
                                 ByVal Num_Relogio As Byte) As Boolean

        ' Holds either a MsgBox answer or a forced MsgBoxResult value, and is only ever compared
        ' against MsgBoxResult.Yes or MsgBoxResult.No.
        Dim Result As Integer
        Dim dttRefeicoes As New DataTable
        Dim dttRef As New DataTable

        Dim lngLastRow As Integer
        Dim strSql As String

        On Error GoTo ErroFunction

        ' Starts False; each branch sets True only once the request is accepted, so any path that
        ' assigns nothing reports refusal.
        InserirNovaRefeicao = False

        '-------------------------------------------------------------------------
        'Inserção de nova refeição
        'Análise prévia de possiveis validações
        '-------------------------------------------------------------------------
        'Reposição da refeição já marcada ?
        strSql = "Select RefeicoesUtente.TipoRefeicao, RefeicoesUtente.Refeicao, " & _
                 " RefeicoesUtente.Efectuada, RefeicoesUtente.Anulada From " & _
                 "RefeicoesUtente  Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                 " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                 "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
        ' Rows are matched by employee, by calendar day (Int drops the time from Data and cvdate
        ' turns it back into a date) and by the integer part of TipoRefeicao, so any stored type
        ' whose integer part equals intTipoRefeicao matches.
        dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)

        lngLastRow = 0
        If dttRefeicoes.Rows.Count <> 0 Then

            ' When several rows match, only the last row in the returned order is examined; the
            ' query has no ORDER BY.
            lngLastRow = dttRefeicoes.Rows.Count - 1

            ' An eaten row refuses a repeat for every type except 5, which continues to the
            ' extra-meal handling further down.
            If dttRefeicoes.Rows(lngLastRow).Item("Efectuada") And (Not (intTipoRefeicao = 5)) Then

                If ((EntradaDadosViaCom)) = False Then
                    MsgBox("Utente com refeição já efectuada.")
                End If


            Else

                '-----------------------------------------------------------
                'utente já marcado para uma refeição
                ' ou refeicao extra
                'utente com uma determinada refeição
                'utente sem refeição atribuida
                'utente marcado, com refeição e é refeição extra
                '-----------------------------------------------------------

                If marcacoes Then

                    ' A booked row with no meal number yet is marked eaten (-1 is the Jet true
                    ' value); the given number is stored as well when it is positive.
                    If IsDBNull(dttRefeicoes.Rows(lngLastRow).Item("Refeicao")) Then

                        If intRefeicao > 0 Then
                            strSql = "Update RefeicoesUtente Set RefeicoesUtente.Efectuada = -1, RefeicoesUtente.Refeicao = " & intRefeicao & _
                                     " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                     " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                     "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
                            dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
                        Else
                            strSql = "Update RefeicoesUtente Set RefeicoesUtente.Efectuada = -1" & _
                                     " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                     " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                     "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
                            dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
                        End If
                        InserirNovaRefeicao = True

                    Else

                        ' With an existing meal number and no number in the request, the user may
                        ' cancel or reactivate the booking.
                        If intRefeicao = 0 Then
                            '-----------------------------------------------------
                            'marca regular, sem nº refeição atribuido
                            '-----------------------------------------------------
                            If dttRefeicoes.Rows(lngLastRow).Item("Anulada") Then
                                ' Prompts here and below only appear when Principal.MsgLog is 1.
                                If Principal.MsgLog = 1 Then
                                    Result = MsgBox("Utente com Marcação Anulada para este dia. Activar de novo ?", MsgBoxStyle.YesNo)
                                End If
                                ' Reactivating clears Anulada but does not set the result, so this
                                ' branch still returns False.
                                If Result = MsgBoxResult.Yes Then

                                    strSql = "Update RefeicoesUtente Set RefeicoesUtente.Anulada = 0" & _
                                             " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                             " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                             "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
                                    dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)

                                End If
                            Else

                                ' For COM entry the answer is forced to No, which accepts the
                                ' booking as it is without touching the row.
                                If (EntradaDadosViaCom) Then
                                    Result = MsgBoxResult.No
                                Else
                                    If Principal.MsgLog = 1 Then
                                        ' Yes cancels the booking (Anulada -1, returns False), No
                                        ' accepts it unchanged (returns True), and Cancel does
                                        ' nothing.
                                        Result = MsgBox("Utente com Marcação para este dia. Anular (Sim), Alterar (Não)", MsgBoxStyle.YesNoCancel)
                                    End If
                                End If


                                If Result = MsgBoxResult.Yes Then

                                    strSql = "Update RefeicoesUtente Set RefeicoesUtente.Anulada = -1" & _
                                             " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                             " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                             "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao

                                    dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)

                                ElseIf Result = MsgBoxResult.No Then

                                    InserirNovaRefeicao = True

                                End If

                            End If

                        Else
                            '-----------------------------------------------------
                            'marca regular, com refeição atribuida
                            'refeição com nº refeição maior que 0 e diferente da actual
                            '-----------------------------------------------------
                            If intRefeicao > 0 And intRefeicao <> dttRefeicoes.Rows(lngLastRow).Item("Refeicao") Then

                                ' Only a different positive number replaces the booked one.
                                ' Example: with 3 stored, a request for 7 updates the row to 7 and
                                ' returns True, while a request for 3 changes nothing and returns
                                ' False.
                                strSql = "Update RefeicoesUtente Set RefeicoesUtente.Refeicao = " & intRefeicao & _
                                         " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                         " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                         "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao

                                dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
                                InserirNovaRefeicao = True

                            End If

                        End If


                    End If

                Else
                    '-----------------------------------------------------
                    'pedido validacao de anulacao de marcacao / não havendo marcacao inplicita
                    '-----------------------------------------------------
                    If dttRefeicoes.Rows(lngLastRow).Item("Anulada") Then

                        ' Outside booking mode a cancelled row always prompts, regardless of
                        ' MsgLog, with Cancel as the default button. OK reactivates the row and
                        ' accepts.
                        If MsgBox("Utente com Marcação Anulada para este dia. Activar de novo ?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) = MsgBoxResult.Ok Then

                            strSql = "Update RefeicoesUtente Set RefeicoesUtente.Anulada = 0" & _
                                     " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                     " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                     "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
                            dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
                            InserirNovaRefeicao = True

                        End If

                    Else

                        '-----------------------------------------------------
                        'utente sem refeição atribuida
                        '-----------------------------------------------------
                        If IsDBNull(dttRefeicoes.Rows(lngLastRow).Item("Refeicao")) And Not marcacoes And intRefeicao = 0 Then
                            '-----------------------------------------------------
                            'sem marcação, sem nº refeição atribuido
                            'ou utente visitante
                            '-----------------------------------------------------
                            If blnVisitante Or intTipoRefeicao = 5 Then
                                ' Visitors and type 5 are accepted without a prompt. A row already
                                ' exists here, so acceptance inserts nothing and only sets the
                                ' result.
                                Result = MsgBoxResult.Yes
                            Else
                                If Principal.MsgLog = 1 Then
                                    Result = MsgBox("Utente s/ Marcação p/ hoje. Marcar agora ?", MsgBoxStyle.YesNo)
                                End If
                            End If

                            If Result = MsgBoxResult.Yes Then
                                InserirNovaRefeicao = True
                            End If

                        Else
                            '-----------------------------------------------------
                            'utente marcado, com refeição e é refeição extra
                            'refeição ja efectuada
                            '-----------------------------------------------------

                            'Nova verificação ao tipo de utente qto a numero de refeições extras diárias
                            If intTipoRefeicao = 5 And dttRefeicoes.Rows(lngLastRow).Item("Efectuada") Then
                                ' An eaten extra meal leads to a new row. The stored TipoRefeicao
                                ' and meal 0 are passed, which makes InserirRefeicao check for a
                                ' further extra type above the stored one before inserting.
                                If InserirRefeicao(lngNumeroEmpregado, dtData, dttRefeicoes.Rows(lngLastRow).Item("TipoRefeicao"), 0, Num_Relogio) Then
                                    InserirNovaRefeicao = True
                                End If
                            Else

                                ' Falls back to the stored meal number when the request carries
                                ' none, then marks the row eaten and accepts.
                                If Not IsDBNull(dttRefeicoes.Rows(lngLastRow).Item("Refeicao")) Then

                                    If intRefeicao = 0 And Not IsDBNull(dttRefeicoes.Rows(lngLastRow).Item("Refeicao")) Then
                                        intRefeicao = dttRefeicoes.Rows(lngLastRow).Item("Refeicao")
                                    End If

                                    If intRefeicao > 0 Then
                                        strSql = "Update RefeicoesUtente Set RefeicoesUtente.Efectuada = -1, RefeicoesUtente.Refeicao = " & intRefeicao & _
                                                 " Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                                                 " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                                                 "# And Int(RefeicoesUtente.TipoRefeicao) = " & intTipoRefeicao
                                        dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
                                    End If

                                    InserirNovaRefeicao = True

                                End If

                            End If

                        End If

                    End If

                End If
            End If

        Else
            'utente sem marcacao
            If intRefeicao = 0 And Not marcacoes Then
                '-----------------------------------------------------
                'sem marcação, sem nº refeição atribuido
                'ou utente visitante
                '-----------------------------------------------------
                If blnVisitante Or intTipoRefeicao = 5 Then
                    ' No row exists yet: a request without a number outside booking mode needs
                    ' confirmation, unless it is for a visitor or type 5; confirmation then
                    ' inserts a row with no meal number.
                    Result = MsgBoxResult.Yes
                Else
                    If Principal.MsgLog = 1 Then
                        Result = MsgBox("Utente s/ Marcação p/ hoje. Marcar agora ?", MsgBoxStyle.YesNo)
                    End If
                End If

                If Result = MsgBoxResult.Yes Then
                    If InserirRefeicao(lngNumeroEmpregado, dtData, intTipoRefeicao, 0, Num_Relogio) Then
                        InserirNovaRefeicao = True
                    End If
                End If

            Else
                '-----------------------------------------------------
                'Marcação de refeição com nº refeição atribuido
                'para utentes sem marcações
                '-----------------------------------------------------
                If InserirRefeicao(lngNumeroEmpregado, dtData, intTipoRefeicao, intRefeicao, Num_Relogio) Then
                    InserirNovaRefeicao = True
                End If

            End If

        End If

        dttRefeicoes.Clear()

        Exit Function

ErroFunction:
        ' Error numbers 3022 and 3146 resume at the statement after the failing one. Any other
        ' error shows a message and returns the result as assigned so far.
        If (Err.Number = 3022 Or Err.Number = 3146) Then Resume Next
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Inserts one RefeicoesUtente row. Data gets dtData to the minute, DataHora gets the current
    ''' time, and Relogio gets the clock number. Returns True once the insert is issued; an employee
    ''' number of 0 or less returns False with no insert.
    ''' </summary>
    Function InserirRefeicao(ByVal lngNumeroEmpregado As Long, _
                             ByVal dtData As DateTime, _
                             ByVal intTipoRefeicao As Integer, _
                             ByVal intRefeicao As Integer, _
                             ByVal Num_Relogio As Byte) As Boolean

        Dim dttRefeicoes As New DataTable
        Dim strSql As String

        Dim IntTipoRef As Integer

        On Error GoTo ErroFunction

        InserirRefeicao = False

        '-------------------------------------------------------------------------
        '---validar permissão para efectuar este tipo de refeição
        '-------------------------------------------------------------------------
        If Int(intTipoRefeicao) = 5 And intRefeicao = 0 Then
            'Nova verificação ao tipo de utente qto a numero de refeições extras diárias
            IntTipoRef = FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", _
                                                   "TipoRefeicao", _
                                                   " Int(TipoRefeicao) = 5 AND TipoRefeicao > " & Str(intTipoRefeicao), _
                                                   0)
            ' Only for type 5 with no meal number: FixaTipoRefeicao must hold a type whose integer
            ' part is 5 and which lies above intTipoRefeicao. Zero means no further extra is
            ' configured, so the request is refused with a message. The insert itself still writes
            ' intTipoRefeicao.
            If IntTipoRef = 0 Then
                MsgBox("Utente com limite máximo de refeições extras.")
                Return False
            End If
        Else
            IntTipoRef = intTipoRefeicao
        End If


        ' Employee numbers of 0 or less skip the insert entirely.
        If lngNumeroEmpregado > 0 Then
            If intRefeicao > 0 Then
                ' When intRefeicao is 0 the Refeicao column is not written at all.
                strSql = "Insert Into RefeicoesUtente(NumeroEmpregado, Data, DataHora, TipoRefeicao, Refeicao, Relogio)" & _
                         " Values(" & lngNumeroEmpregado & ", '" & Format(dtData, "yyyy-MM-dd HH:mm") & "', '" & Format(Now(), "yyyy-MM-dd HH:mm") & "', " & intTipoRefeicao & ", " & intRefeicao & ", " & Num_Relogio & ")"
                dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
            Else
                strSql = "Insert Into RefeicoesUtente(NumeroEmpregado, Data, DataHora, TipoRefeicao, Relogio)" & _
                         " Values(" & lngNumeroEmpregado & ", '" & Format(dtData, "yyyy-MM-dd HH:mm") & "', '" & Format(Now(), "yyyy-MM-dd HH:mm") & "', " & intTipoRefeicao & ", " & Num_Relogio & ")"
                dttRefeicoes = LigacaoFastOLEDB.FastExecReader(strSql)
            End If
            InserirRefeicao = True
        End If

        Exit Function

ErroFunction:
        If (Err.Number = 3022 Or Err.Number = 3146) Then Resume Next
        ' Error 3201 returns False silently; 3022 and 3146 resume as in InserirNovaRefeicao.
        If Err.Number = 3201 Then
            Return False
        End If
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the description of the meal booked for the employee on the day held in
    ''' SisConfiguracaoGeral.DataProximaRefeicao. The inner join drops rows without a meal number,
    ''' only the first row is read, and an empty result or null gives "".
    ''' </summary>
    Function lerProximaRef(ByVal lngNumeroEmpregado As Object) As String
        Dim dttRefUtente As New DataTable
        Dim strSQL As String
        On Error GoTo ErroFunction

        strSQL = "SELECT Refeicoes.Descricao As DescRefeicao FROM Refeicoes INNER JOIN RefeicoesUtente ON Refeicoes.Refeicao = RefeicoesUtente.Refeicao " & _
                 "WHERE (cvdate(int(RefeicoesUtente.Data)) = " & _
                 " (select cvdate(int(DataProximaRefeicao)) From SisConfiguracaoGeral)) And " & _
                 "RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado)
        dttRefUtente = LigacaoFastOLEDB.FastExecReader(strSQL)

        lerProximaRef = ""

        If dttRefUtente.Rows.Count <> 0 Then
            If Not IsDBNull(dttRefUtente.Rows(0).Item(0)) Then
                lerProximaRef = dttRefUtente.Rows(0).Item(0)
            End If
        End If

        dttRefUtente.Clear()

        Exit Function

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Efectuada takes precedence over Anulada: with both True the result is "Efectuada", and with
    ''' neither it is "Marcada".
    ''' </summary>
    Function RefeicoesStatus(ByVal Efectuada As Boolean, _
                             ByVal Anulada As Boolean) As String

        On Error Resume Next

        If Efectuada Then
            RefeicoesStatus = "Efectuada"
        ElseIf Anulada Then
            RefeicoesStatus = "Anulada"
        Else
            RefeicoesStatus = "Marcada"
        End If

    End Function


    ''' <summary>
    ''' Chooses the default meal-type description from the current hour and saves it as the single
    ''' row with Activo = -1. It starts from the row currently at -1. At 15:00 or later it switches
    ''' to "Jantar", before 15:00 to "Almoço", and before 10:00 "Pequeno Almoço" overrides that.
    ''' Each switch happens only if the target row's Activo is non-zero. Example: at 09:00 "Almoço"
    ''' is chosen first, then replaced by "Pequeno Almoço". Errors are skipped.
    ''' </summary>
    Function lerTipoRefeicao() As String

        On Error Resume Next

        Dim dttRefTipo As New DataTable

        lerTipoRefeicao = FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", "Descricao", "Activo = -1", "")

        If Hour(Now()) >= 15 And lerTipoRefeicao <> "Jantar" Then
            'Alterar tipo de refeição default para "Jantar"
            If FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", "Activo", "Descricao = 'Jantar'", "") <> 0 Then
                lerTipoRefeicao = "Jantar"
            End If
        End If

        If Hour(Now()) < 15 And lerTipoRefeicao <> "Almoço" Then
            'Alterar tipo de refeição default para "Almoço"
            If FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", "Activo", "Descricao = 'Almoço'", "") <> 0 Then
                lerTipoRefeicao = "Almoço"
            End If
        End If

        If Hour(Now()) < 10 And lerTipoRefeicao <> "Pequeno Almoço" Then
            'Alterar tipo de refeição default para "Pequeno Almoço"
            If FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", "Activo", "Descricao = 'Pequeno Almoço'", "") <> 0 Then
                lerTipoRefeicao = "Pequeno Almoço"
            End If
        End If

        ' Resets every enabled row to 1 before marking the chosen one -1; the reverse order would
        ' leave the new default reset, with no row at -1.
        dttRefTipo = LigacaoFastOLEDB.FastExecReader("UPDATE FixaTipoRefeicao SET Activo = 1 Where FixaTipoRefeicao.Activo <> 0")

        ' Single quotes are doubled so the description can sit inside the Like literal.
        dttRefTipo = LigacaoFastOLEDB.FastExecReader("UPDATE FixaTipoRefeicao SET Activo = -1 Where  FixaTipoRefeicao.Descricao Like '" & Replace(lerTipoRefeicao, "'", "''") & "'")

    End Function

    ''' <summary>
    ''' With a positive meal number, returns that meal's type from Refeicoes, falling back to 1.
    ''' Otherwise it returns the active FixaTipoRefeicao type whose HoraInicio..HoraFim window
    ''' contains the time, falling back to 0. Example: 12:30 with a 12:00-14:30 window returns that
    ''' window's type. Val turns text input into a number first.
    ''' </summary>
    Function TipoRefeicao(ByVal Refeicao As Object, _
                          ByVal DataHora As DateTime) As Byte

        Refeicao = Val(Refeicao)

        If Refeicao > 0 Then
            TipoRefeicao = FuncoesWeb.LerCampoTabela("Refeicoes", "TipoRefeicao", "Refeicao = " & Refeicao, 1)
        Else
            TipoRefeicao = FuncoesWeb.LerCampoTabela("FixaTipoRefeicao", "TipoRefeicao", _
                        "FixaTipoRefeicao.Activo <> 0 And #" & Format(DataHora, "HH:mm") & _
                        "# >= HoraInicio And #" & _
                        Format(DataHora, "HH:mm") & "# <= HoraFim", 0)
        End If

    End Function

    Function DataRefeicao(ByVal strdata As String, ByVal strFormatoData As String) As DateTime

        On Error GoTo ErroFunction
        ' #12:00:00 AM# is Date's zero value. Inside ConverteData this means the "dd-mmm" case
        ' uses the current year and an empty string does not return the default.
        DataRefeicao = ConverteData(strdata, strFormatoData, #12:00:00 AM#)

        Exit Function

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Sets blnVisitante from the employee type and reports whether the type's flag for
    ''' intTipoRefeicao is on. Types 1 to 5 map to PequenoAlmoco, Almoco, Jantar, Ceia and Extras.
    ''' Any other type, or an employee whose type allows none of the five, returns False.
    ''' </summary>
    Function PermissaoEfectuarRefeicoes(ByVal lngNumeroEmpregado As Long, _
                                        ByVal intTipoRefeicao As Integer, _
                                        ByRef blnVisitante As Boolean, _
                                        ByRef strMensagem As String) As Boolean
        '-----------------------------------------------------------------------
        'Esta função verifica se uma determinada refeição é permitida
        '-----------------------------------------------------------------------
        Dim dttPerTpRef As New DataTable
        Dim strSql As String

        On Error GoTo ErroFunction

        PermissaoEfectuarRefeicoes = False

        '-------------------------------------------------------------------------
        'Permissão de efectuar este tipo de refeição
        '-------------------------------------------------------------------------
        strSql = "SELECT Pessoal.NumeroEmpregado, FixaTipoEmpregados.Visitante, " & _
                 " FixaTipoEmpregados.PequenoAlmoco," & _
                 " FixaTipoEmpregados.Almoco," & _
                 " FixaTipoEmpregados.Jantar," & _
                 " FixaTipoEmpregados.Ceia," & _
                 " FixaTipoEmpregados.Extras" & _
                 " FROM Pessoal, FixaTipoEmpregados" & _
                 " WHERE FixaTipoEmpregados.TipoEmpregado = Pessoal.TipoEmpregado AND" & _
                 " (FixaTipoEmpregados.PequenoAlmoco OR FixaTipoEmpregados.Almoco OR" & _
                 " FixaTipoEmpregados.Jantar OR FixaTipoEmpregados.Ceia OR FixaTipoEmpregados.Extras) AND" & _
                 " Pessoal.NumeroEmpregado = " & CStr(lngNumeroEmpregado)
        ' The WHERE clause drops employees whose type allows no meal at all, so they fall into the
        ' "Utente desconhecido." branch as if unknown.
        dttPerTpRef = LigacaoFastOLEDB.FastExecReader(strSql)

        If dttPerTpRef.Rows.Count <> 0 Then
            If dttPerTpRef.Rows(0).Item("PequenoAlmoco") And intTipoRefeicao = 1 Then
                PermissaoEfectuarRefeicoes = True
            ElseIf dttPerTpRef.Rows(0).Item("Almoco") And intTipoRefeicao = 2 Then
                PermissaoEfectuarRefeicoes = True
            ElseIf dttPerTpRef.Rows(0).Item("Jantar") And intTipoRefeicao = 3 Then
                PermissaoEfectuarRefeicoes = True
            ElseIf dttPerTpRef.Rows(0).Item("Ceia") And intTipoRefeicao = 4 Then
                PermissaoEfectuarRefeicoes = True
            ElseIf dttPerTpRef.Rows(0).Item("Extras") And intTipoRefeicao = 5 Then
                PermissaoEfectuarRefeicoes = True
            End If

            blnVisitante = dttPerTpRef.Rows(0).Item("Visitante")

            ' The refusal message is set only for non-visitors, so a refused visitor returns False
            ' with strMensagem unchanged.
            If Not PermissaoEfectuarRefeicoes And Not blnVisitante Then
                strMensagem = "Sem permissão p/ efectuar esta Refeição."
            End If

        Else
            strMensagem = "Utente desconhecido."
        End If

        dttPerTpRef.Clear()

        Exit Function

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the employee number, or, when the card is a visitor card, the next free visitor
    ''' number for that day and type found by ProximoVisitante. Errors are skipped and leave the
    ''' number as it stands.
    ''' </summary>
    Function utente(ByVal lngNumeroEmpregado As Long, _
                    ByVal dtData As DateTime, _
                    ByVal IntTipoRef As Integer) As Long

        On Error Resume Next

        Dim Visitante As Boolean

        Call FuncoesWeb.NumeroCartaoEmpregado(lngNumeroEmpregado, Visitante)

        utente = lngNumeroEmpregado
        If Not IsDBNull(dtData) And Visitante Then
            utente = ProximoVisitante(utente, dtData, IntTipoRef)
        End If


    End Function

    ''' <summary>
    ''' Returns the lowest visitor number at or above the one given that has no RefeicoesUtente row
    ''' for that day and exact TipoRefeicao, or the input when none is free. Example: with visitors
    ''' 900, 901 and 902 and a row for 900, a call with 900 returns 901.
    ''' </summary>
    Function ProximoVisitante(ByVal lngNumeroEmpregado As Long, _
                              ByVal dtData As Date, _
                              ByVal intTipoRefeicao As Integer) As Long
        Dim dttProxPessVis As New DataTable
        Dim strSql As String

        On Error GoTo ErroFunction

        ProximoVisitante = lngNumeroEmpregado

        strSql = "SELECT qryRefeicoesPessoalVisitante.NumeroEmpregado" & _
                 " FROM qryRefeicoesPessoalVisitante WHERE " & _
                 "not (qryRefeicoesPessoalVisitante.NumeroEmpregado in " & _
                 " (Select RefeicoesUtente.NumeroEmpregado " & _
                 "From RefeicoesUtente Where cvdate(int(RefeicoesUtente.Data)) = #" & _
                 Format(dtData, "yyyy-MM-dd") & _
                 "# AND RefeicoesUtente.TipoRefeicao = " & CStr(intTipoRefeicao) & _
                 ")) And qryRefeicoesPessoalVisitante.NumeroEmpregado >=" & _
                 lngNumeroEmpregado & _
                 " ORDER BY qryRefeicoesPessoalVisitante.NumeroEmpregado;"
        dttProxPessVis = LigacaoFastOLEDB.FastExecReader(strSql)

        If dttProxPessVis.Rows.Count <> 0 Then
            ProximoVisitante = dttProxPessVis.Rows(0).Item("NumeroEmpregado")
        End If


        dttProxPessVis.Clear()

        Exit Function

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function

    End Function

    ''' <summary>
    ''' When the meal number is 0, or text that Val turns into 0, marks eaten the employee's row for
    ''' that day whose type matches the time window of dtData. Example: 13:00 inside the type-2
    ''' window updates the type-2 row. Returns True; an error shows a message and returns Nothing.
    ''' </summary>
    Function confirmarRefeicao(ByVal lngNumeroEmpregado As Long, _
                               ByVal dtData As Date, _
                               ByVal intRefeicao As Object) As Object

        Dim dttConfRefUtente As New DataTable
        Dim strSql As String

        On Error GoTo ErroFunction

        If Not IsDBNull(intRefeicao) Then
            intRefeicao = Val(intRefeicao)
        End If

        'confirmar refeicao nao marcada
        If intRefeicao = 0 Then
            Dim refeicao As Integer
            refeicao = TipoRefeicao(0, dtData)

            strSql = "Update RefeicoesUtente Set " & _
                     " RefeicoesUtente.Efectuada = -1 Where RefeicoesUtente.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                     " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(dtData, "yyyy-MM-dd") & _
                     "# And Int(RefeicoesUtente.TipoRefeicao) = " & CStr(refeicao)
            dttConfRefUtente = LigacaoFastOLEDB.FastExecReader(strSql)

            dttConfRefUtente.Clear()
        End If

        Return True

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function

    ''' <summary>
    ''' Parses strdata according to strFormatoData. The first matching branch wins, so order
    ''' matters: any format of 16 or more characters not matched earlier takes the comma branch. An
    ''' unrecognised format, or a branch that falls through, returns Date's zero value.
    ''' </summary>
    Function ConverteData(ByVal strdata As String, _
                          ByVal strFormatoData As String, _
                          ByVal DtDefault As Date) As Date

        Dim ano As String
        Dim dia As String
        Dim mes As String
        Dim hora As String

        On Error GoTo ErroFunction

        ConverteData = Nothing
        '-------------------------------------------------------------------------
        If strFormatoData = "ddmm" Then

            ' Example: "2512" gives day 25, month 12 and the current year.
            dia = Mid$(strdata, 1, 2)
            mes = Mid$(strdata, 3, 2)
            ano = CStr(Year(Now))

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "aammdd" Or strFormatoData = "yymmdd" Then

            ' Example: "240315" gives day 15, month 03 and year "24"; validarData expands the
            ' two-digit year.
            dia = Mid$(strdata, 5, 2)
            mes = Mid$(strdata, 3, 2)
            ano = Mid$(strdata, 1, 2)

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "aaaammdd" Or strFormatoData = "yyyymmdd" Then

            dia = Mid$(strdata, 7, 2)
            mes = Mid$(strdata, 5, 2)
            ano = Mid$(strdata, 1, 4)

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "ddmmaa" Or strFormatoData = "ddmmaaaa" Then

            ' The year is everything from position 5 on, so both 2- and 4-digit years pass
            ' through.
            dia = Mid$(strdata, 1, 2)
            mes = Mid$(strdata, 3, 2)
            ano = Mid$(strdata, 5)

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "ddmmaahhmm" Then

            'ddmmaahhmm

            dia = Mid$(strdata, 1, 2)
            mes = Mid$(strdata, 3, 2)
            ano = Mid$(strdata, 5, 2)

            ' Example: "1503241230" gives 15/03/24 and "12:30". The date is rebuilt as text,
            ' joined with the hour through DateValue and CDate, then normalised again.
            hora = Mid$(strdata, 7, 2) & ":" & Mid$(strdata, 9, 2)

            strdata = Format(validarData(dia, mes, ano), "yyyy-MM-dd")
            Dim dat2 As Date
            dat2 = CDate(DateValue(strdata) & " " & hora)

            Return CDate(Format(dat2, "yyyy-MM-dd HH:mm:ss"))

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "dd-mm-aaaa hhmm" Then

            Dim tmp As String
            ' For "15-03-2024 1230" the text from position 14 is "30". The first 13 characters
            ' ("15-03-2024 12") are later joined to it with ':'. Empty minutes fall through and
            ' return the zero date.
            tmp = Mid$(strdata, 14) 'Get last two characters for minutes

            strdata = FuncoesWeb.StrTran(strdata, tmp & Chr(34), Chr(34), 0, 0) & ":" & tmp

            If tmp <> "" Then

                Return CDate(Format(Mid$(strdata, 1, 13) & ":" & tmp, "yyyy-MM-dd HH:mm:ss"))

            End If

        ElseIf strFormatoData = "dd-mm-aaaa hh.mm" Then

            Return CDate(Format(strdata, "yyyy-MM-dd HH:mm"))


        ElseIf Len(strFormatoData) >= 16 Then

            ' The text goes through FuncoesWeb.StrTran with "," and ":" before CDate.
            Return CDate(FuncoesWeb.StrTran(strdata, ",", ":", 0, 0))

        ElseIf strFormatoData = "aammdd hh.mm" Then

            ano = Mid$(strdata, 1, 2)
            mes = Mid$(strdata, 3, 2)
            dia = Mid$(strdata, 5, 2)
            ' The time is everything from position 7 on, appended to the validated date text
            ' before conversion.
            hora = Mid$(strdata, 7)

            Return CDate(Format(CStr(validarData(dia, mes, ano)) & hora, "yyyy-MM-dd HH:mm:ss"))

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "dd/mm/aa" Then

            ' Positions 1, 4 and 7 skip the slashes. Example: "15/03/24" gives day 15, month 03
            ' and year 24.
            ano = Mid$(strdata, 7, 2)
            mes = Mid$(strdata, 4, 2)
            dia = Mid$(strdata, 1, 2)

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "dd/mm/aahh.mm" Then

            ano = Mid$(strdata, 7, 2)
            mes = Mid$(strdata, 4, 2)
            dia = Mid$(strdata, 1, 2)
            ' The time part starts at position 9 and is appended after a space.
            hora = Mid$(strdata, 9)

            Return CDate(CStr(validarData(dia, mes, ano)) & " " & hora)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "aaaammddhhmm" Then

            strdata = Trim$(strdata)
            ano = Mid$(strdata, 1, 4)
            mes = Mid$(strdata, 5, 2)
            dia = Mid$(strdata, 7, 2)
            ' Example: "202403151230" becomes "2024-03-15 12.30" before CDate.
            hora = Mid$(strdata, 9, 2) & "." & Mid$(strdata, 11)

            Return CDate(ano & "-" & mes & "-" & dia & " " & hora)

            '-------------------------------------------------------------------------
        ElseIf strFormatoData = "mm/dd/aaaa" Then

            ' Anything after the first space is dropped, so a trailing time is ignored.
            If InStr(1, strdata, " ") > 0 Then

                strdata = Trim(Mid$(strdata, 1, InStr(1, strdata, " ")))

            End If

            ano = Right$(strdata, 4)
            ' The month is whatever precedes the first slash, so 1- and 2-digit months both work.
            ' Example: "3/15/2024" gives month "3", year "2024" and day "15", the day being the
            ' text after the slash with "/2024" passed to StrTran.
            mes = Mid$(strdata, 1, InStr(1, strdata, "/") - 1)
            dia = FuncoesWeb.StrTran(Mid$(strdata, InStr(1, strdata, "/") + 1), "/" & ano, "", 0, 0)

            Return validarData(dia, mes, ano)

            '-------------------------------------------------------------------------
        ElseIf strdata <> "" And Len(strdata) = 6 And strFormatoData = "dd-mmm" Then

            ' The year comes from DtDefault unless it is the zero date. Example: "15-Mar" with a
            ' default in 2024 becomes "2024-Mar-15" for CDate.
            If DtDefault = Nothing Then
                ano = CStr(Year(Now))
            Else
                ano = CStr(Year(DtDefault))
            End If

            mes = Mid$(strdata, 4, 3)
            dia = Mid$(strdata, 1, 2)

            Return CDate(ano & "-" & mes & "-" & dia)

            '-------------------------------------------------------------------------
        ElseIf strdata <> "" And (InStr(strdata, "-") <> 0 Or InStr(strdata, ".") <> 0 Or InStr(strdata, "/") <> 0) Then

            ' Any text with '-', '.' or '/' that no earlier branch claimed is left to DateValue.
            Return DateValue(strdata)

        ElseIf strdata = "" And DtDefault > Nothing Then

            ' Empty text returns the default only when the default is later than the zero date.
            Return DtDefault

        End If

        Exit Function

ErroFunction:
        MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
    End Function


    ''' <summary>
    ''' Example: "1230" becomes "12:30"; strings of any other length come back unchanged.
    ''' </summary>
    Function ConverteHora(ByVal strHora As String) As Object

        ConverteHora = strHora

        If Len(strHora) = 4 Then

            ConverteHora = Left$(strHora, 2) & ":" & Right$(strHora, 2)

        End If

    End Function

    ''' <summary>
    ''' Builds a date from day, month and year text. A 2-digit year is expanded with a century taken
    ''' from DateValue itself. The dummy date is ordered year-first when the current date's text has
    ''' '-' at position 5, and day-first otherwise. Example: "24" parses to a year 2024 and becomes
    ''' "2024".
    ''' </summary>
    Function validarData(ByVal strDia As String, ByVal strMes As String, ByVal strAno As String) As Date
        Dim strLeitura As String

        On Error GoTo ErroFunction

        If Len(strAno) = 2 Then

            If InStr(CStr(Now()), "-") = 5 Then
                strLeitura = Mid$(Trim$(Str$(Year(DateValue(strAno & "-" & strMes & "-" & strDia)))), 1, 2)
            Else
                strLeitura = Mid$(Trim$(Str$(Year(DateValue(strDia & "-" & strMes & "-" & strAno)))), 1, 2)
            End If
            strAno = strLeitura & strAno

        End If

        validarData = DateSerial(Int(strAno), Int(strMes), Int(strDia))

        Exit Function
ErroFunction:
        ' On any error the result becomes 1 January 1900 and execution resumes at the following
        ' statement, so a later successful step can still overwrite it.
        validarData = DateValue("01-01-1900")
        Resume Next

    End Function


    Sub GravaTabelaRefeicoesUtente(ByVal strCodigoCartao As String, _
                                   ByVal dtData As DateTime, _
                                   ByVal Num_Relogio As Byte, _
                                   ByVal intRefeicao As Integer, _
                                   ByRef strRegistoEcran0 As String, _
                                   ByRef strRegistoEcran1 As String, _
                                   ByRef strRegistoEcran2 As String)

        Dim Visitante As Boolean
        Dim intRefeicaoHoje As Integer

        On Error GoTo ErroFunction

        Dim VetRefUtente(6, 6) As String
        Dim ValReg As Boolean
        Dim TipoRef As Integer
        Dim lngNumEmp As Long

        Dim intSegundos As Integer      'variável para obter os segundos da data recebida

        Dim nomeemp As String = ""
        Dim strRef As String
        Dim strdescRefeicao As String = ""

        '-------------------------------------------------------------------------
        'extrair número de empregado a partir do cartão
        'valida também o tipo de cartao
        '-------------------------------------------------------------------------
        lngNumEmp = strCodigoCartao
        ' ValReg reports whether the card maps to a valid employee and also gates the screen
        ' output further down.
        ValReg = FuncoesWeb.NumeroCartaoEmpregado(lngNumEmp, Visitante)

        If ValReg Then
            'descarte dos segundos do tempo
            intSegundos = Second(dtData)

            'criação da data após descarte dos segundos
            dtData = DateAdd("s", -intSegundos, dtData)

            ' Seconds are dropped first, so 12:30:45 is treated as 12:30:00 both here and when
            ' stored.
            TipoRef = TipoRefeicao(0, dtData)

            'Acesso à base de dados com a data da próxima refeição
            If Not (Principal.dtDataProximaRef > Now) Then
                Principal.dtDataProximaRef = dataProximaRefeicao()

            End If

            If TipoRef = 0 Then

                ' When no time window matches, the type of the requested meal number is used
                ' instead.
                TipoRef = TipoRefeicao(intRefeicao, dtData)

            End If

            If ValidarRefeicaoRelogio(lngNumEmp,
                                      Principal.dtDataProximaRef,
                                      TipoRef,
                                      intRefeicao,
                                      Visitante,
                                      Num_Relogio,
                                      intRefeicaoHoje) Then

                strdescRefeicao = FuncoesWeb.LerCampoTabela("Refeicoes", "Descricao", "Refeicao=" & intRefeicaoHoje, "")

            Else

                If PermissaoEfectuarRefeicoes(lngNumEmp, TipoRef, Visitante, nomeemp) = False Then
                    'Efectuar uma verificação para determinar o motivo da restrição

                    ValReg = False

                    strRegistoEcran0 &= "        " & nomeemp

                Else


                    ' Booking mode is used with COM entry off, so prompts can appear; the result
                    ' is not used.
                    If InserirNovaRefeicao(lngNumEmp,
                                           Principal.dtDataProximaRef,
                                           TipoRef,
                                           intRefeicao,
                                           True,
                                           Visitante,
                                           False,
                                           Num_Relogio) Then


                    End If


                End If

            End If

            If ValReg Then

                '---------------------------------------------------------------
                'extrair nome do empregado a partir do nº empregado
                'componente obtida através dos registos cartão
                '---------------------------------------------------------------

                nomeemp = FuncoesWeb.LerCampoTabela("Pessoal", "Nome", "NumeroEmpregado=" & lngNumEmp, "")
                strRef = FuncoesWeb.LerCampoTabela("Refeicoes", "Descricao", "Refeicao=" & intRefeicao, "")

                ' The name is padded or truncated to exactly 40 characters after 8 spaces, and the
                ' two meal lines to 20 each.
                strRegistoEcran0 &= Space(8) & Left$(nomeemp & Space(40), 40)
                strRegistoEcran1 = Left$(strdescRefeicao & Space(20), 20)
                strRegistoEcran2 = Left$(strRef & Space(20), 20)

            End If

        Else

            '---------------------------------------------------------------------
            'descrição de cartão estranho
            'de momento reporta um número de cartão estranho
            '---------------------------------------------------------------------
            strRegistoEcran0 &= Space(8) & "Utente desconhecido."

        End If

        Exit Sub

ErroFunction:
    End Sub


    ''' <summary>
    ''' Looks for today's uneaten rows of this type created by a clock (Relogio &gt; 0), earliest
    ''' DataHora first. If the employee is permitted, it marks all of them eaten, returns the
    ''' earliest row's meal number through intrefeicaoHoje and reports True. A refusal shows a
    ''' message only when MsgLog is 1 and returns False, as does any error.
    ''' </summary>
    Function ValidarRefeicaoRelogio(ByVal lngNumeroEmpregado As Long,
                                    ByVal dtDataProximaRef As Date,
                                    ByVal IntTipoRef As Integer,
                                    ByVal intRefeicao As Integer,
                                    ByVal blnVisitante As Boolean,
                                    ByVal Num_Relogio As Byte,
                                    ByRef intrefeicaoHoje As Integer) As Boolean
        '--------------------------------------------------------------------
        'descobrir se já existe marcação e se a refeição
        'ja foi efectuada
        '--------------------------------------------------------------------
        On Error GoTo ErroFunction
        Dim dttValidaRefRelogio As New DataTable
        Dim dtHoje As Date
        Dim dtdummy As New DataTable
        Dim strMens As String = ""
        Dim strSql As String
        Dim retorno As Boolean = False

        dtHoje = Now()
        strSql = "SELECT RefeicoesUtente.NumeroEmpregado, RefeicoesUtente.Refeicao, " &
                 "RefeicoesUtente.Efectuada FROM RefeicoesUtente " &
                 "Where RefeicoesUtente.NumeroEmpregado = " & lngNumeroEmpregado &
                 " And RefeicoesUtente.TipoRefeicao = " & IntTipoRef &
                 " And Not RefeicoesUtente.Efectuada" &
                 " And RefeicoesUtente.Relogio > 0" &
                 " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(Now(), "yyyy-MM-dd") & "#" &
                 " Order By RefeicoesUtente.DataHora"

        dttValidaRefRelogio = LigacaoFastOLEDB.FastExecReader(strSql)
        If dttValidaRefRelogio.Rows.Count <> 0 Then

            If Not PermissaoEfectuarRefeicoes(dttValidaRefRelogio.Rows(0).Item("NumeroEmpregado"),
                                              IntTipoRef,
                                              blnVisitante,
                                              strMens) Then

                If Principal.MsgLog = 1 Then

                    MsgBox(strMens, MsgBoxStyle.Critical, "Atenção")

                End If

            Else
                '-------------------------------------------------------------------
                'tem marcação que não foi tomada
                'tem permissão para tomar refeição e é uma refeição que não foi ja tomada.
                'então não mostrar mensagem qq e permitir a passagem
                '--------------------------------------------------------------------------
                strSql = "Update RefeicoesUtente Set RefeicoesUtente.Efectuada = -1" &
                         " Where RefeicoesUtente.NumeroEmpregado = " & lngNumeroEmpregado &
                         " And RefeicoesUtente.TipoRefeicao = " & IntTipoRef &
                         " And Not RefeicoesUtente.Efectuada" &
                         " And RefeicoesUtente.Relogio > 0" &
                         " And cvdate(int(RefeicoesUtente.Data)) = #" & Format(Now(), "yyyy-MM-dd") & "#"
                dtdummy = LigacaoFastOLEDB.FastExecReader(strSql)
                If Not IsDBNull(dttValidaRefRelogio.Rows(0).Item("Refeicao")) Then
                    intrefeicaoHoje = dttValidaRefRelogio.Rows(0).Item("Refeicao")
                End If

                ' This follow-up runs outside booking mode on the day of dtDataProximaRef, which
                ' can differ from the today just updated; its result does not affect the return
                ' value.
                If InserirNovaRefeicao(lngNumeroEmpregado, dtDataProximaRef, IntTipoRef, intRefeicao, False, blnVisitante, False, Num_Relogio) Then

                End If


                retorno = True

            End If

            dttValidaRefRelogio.Clear()

        End If

        Return retorno

ErroFunction:
        Return False

    End Function


    ''' <summary>
    ''' Reads DataProximaRefeicao from SisConfiguracao with Now as the fallback argument. A stored
    ''' date in the future gives the next working day after a week from now; otherwise it gives the
    ''' next working day after now. The result is written back and returned.
    ''' </summary>
    Function InicializarDataProximaRefeicao() As Date
        '------------------------------------------------------------------
        'inicializar dataproximarefeicao  e comparar com DateTime NOW
        '-------------------------------------------------------------------
        Dim dtIn As Date
        Dim dtOut As Date

        dtIn = FuncoesWeb.LerCampoTabela("SisConfiguracao", "DataProximaRefeicao", "Codigo=1", Now)

        If dtIn > Now() Then

            dtOut = ProximoDiaUtil(DateAdd(DateInterval.Day, 7, Now))

        Else

            dtOut = ProximoDiaUtil(Now)

        End If

        Call FuncoesWeb.AlteraCampoTabela("SisConfiguracao",
                                          "DataProximaRefeicao",
                                          dtOut,
                                          "Codigo=1")

        Return dtOut

    End Function

    Function ProximoDiaUtil(ByVal dtData As Date) As Date

        On Error GoTo ErroFunction

        Dim FeriadosRegionais As String = "*"

        ' Always moves at least one day forward and keeps the time of day. Saturday (7) and Sunday
        ' (1) are skipped, as is any day Funcoes.DiaFeriado flags with "*". Example: a Friday
        ' gives the following Monday unless that Monday is a holiday.
        ProximoDiaUtil = DateAdd(DateInterval.Day, 1, dtData)

        While Weekday(ProximoDiaUtil, FirstDayOfWeek.Sunday) = 1 Or
              Weekday(ProximoDiaUtil, FirstDayOfWeek.Sunday) = 7 Or
              Funcoes.DiaFeriado(ProximoDiaUtil, FeriadosRegionais)

            ProximoDiaUtil = DateAdd(DateInterval.Day, 1, ProximoDiaUtil)
        End While

Saida:
        Exit Function

ErroFunction:
        ' On error the message is shown and the function returns whatever date it had reached.
        MsgBox(Err.Description)
        Resume Saida

    End Function

    Function dataProximaRefeicao() As Date

        On Error GoTo ErroFunction

        'Ler da tabela a data da próxima refeição
        dataProximaRefeicao = FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "DataProximaRefeicao", "Codigo=1", Now)

        ' The stored value only chooses the branch and is replaced either way. Example: on a
        ' Wednesday at 10:00 with Thursday stored, the result is Thursday 10:00, since Thursday is
        ' not more than seven days ahead.
        If dataProximaRefeicao > DateAdd(DateInterval.Day, 7, Now) Then

            'converter a data para o proximo dia util a partir de daqui a 7 dias
            dataProximaRefeicao = ProximoDiaUtil(DateAdd(DateInterval.Day, 7, Now))

        Else

            '-------------------------------------
            'função em cima que trata do dia de proximo util
            '-------------------------------------------
            dataProximaRefeicao = ProximoDiaUtil(Now)

        End If

        ' The date is written as a quoted text literal to the minute, so seconds from Now are lost
        ' in storage but kept in the returned value.
        Call FuncoesWeb.AlteraCampoTabela("sisConfiguracaoGeral",
                                          "DataProximaRefeicao",
                                          "'" & Format(dataProximaRefeicao, "yyyy-MM-dd HH:mm") & "'",
                                          "Codigo=1")

        Exit Function

ErroFunction:

        ' An error returns Date's zero value, which GravaTabelaRefeicoesUtente treats as stale and
        ' refreshes on the next read.
        dataProximaRefeicao = Nothing
        Exit Function

    End Function

End Module
