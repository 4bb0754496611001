' These routines manage a ZK time clock through the zkemkeeper object CZKEM1 and through the
' database reached by the FastExec helpers. They cover removing fingerprints, reading and writing
' device parameters, reading and writing user function keys, exchanging work codes through text
' files, and assigning a card to a user. Each public routine first calls
' iniciarComunicacaoRelogioZK with the address, clock number and baud rate, and makes its device
' calls only when that succeeds. Device parameters pass through the shared fields lngParametro and
' lngParametroValor, so a caller sets lngParametro before calling and reads lngParametroValor
' afterwards. Messages appear only when MsgOk equals 2.
Imports zkemkeeper
Imports System.IO
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Public Class frmRelogiosZK
   Inherits Form


#Region "Digitais"

   ''' <summary>
   ''' Elimina todas as digitais de todos os empregados do relógio indicado
   ''' </summary>
   ''' <param name="strEndereco">Endereço IP ou nome do Relógio ponto</param>
   ''' <param name="Num_Relogio">Número do Relógio</param>
   ''' <param name="intBaud_Rate">Velocidade de comunicação Por Default 9600 ou 38400 p/ USB</param>
   Public Function EliminarDigitaisRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long

      ' Any run-time error jumps to errLocal, which shows a message only when MsgOk is 2 and
      ' returns the count reached so far.
      On Error GoTo errLocal

      Dim bolIniciou As Boolean
      Dim bolActivo As Boolean
      Dim intContador As Integer
      Dim numLinha As Integer
      Dim datSQL As New DataTable
      Dim strOperacao As String
      Dim strError As String
      Dim strNome As String
      Dim strSenha As String = ""
      Dim strDefinicoes(4, 4) As String
      Dim intPrivilegio As Long
      Dim strCartao As String
      Dim strData As String
      Dim strVerZK As String = ""
      Dim lngContador As Long
      Dim lngNumeroEmpregado As Long
      Dim lngNumeroDigitais As Long
      Dim lngRegistosAfectados As Long
      Dim lngNumeroEventoDigitaisEliminadas As Long
      Dim bolResultado As Boolean
      Dim bolContado As Boolean

      ' The result counts deleted fingerprint entries. It is -1 when the clock cannot be reached
      ' and -2 when neither BaseAccessCronos nor BaseSqlCronos is set.
      EliminarDigitaisRelogioZK = 0
      ' numLinha is used only in the error message text.
      numLinha = 0

      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

         ' A database is needed to know which fingerprints to delete, so without one the routine
         ' returns -2 after connecting.
         If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then

            ' **** Grava Evento ****

            strOperacao = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=" & 20 & " And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
            ' This looks up a pending type-20 event, one whose Status is null or not 1. Links to
            ' employees and the final Status update happen only when the number read is greater
            ' than 0.
            lngNumeroEventoDigitaisEliminadas = FastExecScalar(strOperacao)


            ' Verificar versão
            bolResultado = CZKEM1.GetFirmwareVersion(Num_Relogio, strVerZK)

            ' **** Leitura das digitais a eliminar ****
            strOperacao = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao AS NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo, " &
                          "ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, " &
                          "ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.Activo " &
                          "FROM ((Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto) " &
                          "INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado " &
                          "Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41 & " " &
                          "ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador;"
            ' The query returns one row per fingerprint image (TipoImagem 41) of each employee
            ' with Processar set and a card conversion record. Rows are ordered by employee and
            ' then by image counter, and strVerZK now holds the firmware text used below.
            datSQL = FastExecReader(strOperacao)

            If MsgOk = 2 Then
               MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)
            End If

            ' Because rows are per image, an employee with three stored images is processed,
            ' counted and linked to the event three times. An empty table skips the loop, but the
            ' event is still marked as handled.
            For intContador = 0 To datSQL.Rows.Count - 1

               lngNumeroEmpregado = datSQL.Rows(intContador)("NumeroEmpregado")

               ' A null name becomes an empty string so it can be passed to the clock.
               If Not IsDBNull(datSQL.Rows(intContador)("NomeAbreviado")) Then
                  strNome = datSQL.Rows(intContador)("NomeAbreviado")
               Else
                  strNome = ""
               End If
               ' The finger index is the image counter minus ten times the clock number. For
               ' example, Contador 23 on clock 2 gives 23 - 20 = 3.
               lngContador = datSQL.Rows(intContador)("Contador") - (Num_Relogio * 10)
               strData = datSQL.Rows(intContador)("Memo")

               ' Ler utilizador
               strSenha = ""
               ' These are reset before the read, so if the user is not on the clock it is
               ' recreated with an empty password, privilege 0 and enabled.
               intPrivilegio = 0
               bolActivo = True
               ' The user id is the employee number as text, with the leading space from Str
               ' removed by Trim. The read result is overwritten by the SetUserInfo call that
               ' follows.
               bolResultado = CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(lngNumeroEmpregado)), strNome, strSenha, intPrivilegio, bolActivo)

               ' Recriar o utilizador
               bolResultado = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(lngNumeroEmpregado)), strNome, strSenha, intPrivilegio, bolActivo)

               ' Fingerprints are deleted only when the user could be written back. Otherwise, a
               ' message is shown when MsgOk is 2.
               If bolResultado Then

                  ' Eliminar as digitais
                  bolContado = False
                  ' Firmware text containing "Ver 6.60" on the ZK_C model uses a sweep over finger
                  ' slots 0 to 9 instead of the single index derived from Contador.
                  If InStr(1, strVerZK, "Ver 6.60") <> 0 And strModeloRelogio = "ZK_C" Then

                     ' Eliminar digitais de empregados ZK_C versão 6.6

                     lngNumeroDigitais = numeroDigitais(Num_Relogio)

                     ' When numeroDigitais reports 0 or less, no slot is deleted and bolResultado
                     ' still holds the SetUserInfo success, so the row is counted once below.
                     If lngNumeroDigitais > 0 Then
                        bolContado = True
                        ' The derived finger index is discarded, and the sweep starts at slot 0.
                        lngContador = 0
                        Do
                           ' Each slot that deletes successfully is deleted a second time. The
                           ' count rises once per slot whose first call succeeds, so fingers
                           ' stored in slots 0 and 4 add 2.
                           bolResultado = CZKEM1.SSR_DelUserTmp(Num_Relogio, Trim(Str(lngNumeroEmpregado)), lngContador) 'DeleteUserTmp
                           If bolResultado Then ' Delete de Duplicados
                              bolResultado = CZKEM1.SSR_DelUserTmp(Num_Relogio, Trim(Str(lngNumeroEmpregado)), lngContador) 'DeleteUserTmp
                              EliminarDigitaisRelogioZK += 1
                           End If
                           ' After the loop, bolResultado holds only the result of the last call
                           ' for slot 9.
                           lngContador += 1
                        Loop Until lngContador > 9
                     End If
                  Else
                     ' Eliminar digitais de empregados
                     If strModeloRelogio = "ZK_Face" Then
                        ' Eliminar cara de empregados
                        bolResultado = CZKEM1.SSR_DelUserTmp(Num_Relogio, Trim(Str(lngNumeroEmpregado)), lngContador) 'DeleteUserTmp (Fingers only)
                     Else
                        ' Other models use the numeric-id DelUserTmp with the derived index.
                        ' ZK_Face, just above, uses the text-id SSR_DelUserTmp.
                        bolResultado = CZKEM1.DelUserTmp(Num_Relogio, lngNumeroEmpregado, lngContador) 'DeleteUserTmp (Fingers only)
                     End If
                  End If

                  ' On the 6.60 path, this test depends on the slot 9 result, although the count
                  ' was already raised inside the loop.
                  If bolResultado Then
                     ' bolContado prevents counting the employee again after the slot sweep has
                     ' counted it.
                     If Not bolContado Then EliminarDigitaisRelogioZK += 1
                     ' The running total is shown after each successful employee row.
                     MostrarEvolucao("", "Digitais elimidadas: (" & EliminarDigitaisRelogioZK & ")")

                     ' **** Grava Evento de Empregados nas Tabelas de Eventos ****
                     If lngNumeroEventoDigitaisEliminadas > 0 Then
                        ' Each successful row adds one link between the pending event and the
                        ' employee.
                        strOperacao = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngNumeroEventoDigitaisEliminadas & ", " & lngNumeroEmpregado & ")"
                        lngRegistosAfectados = FastExecNonQuery(strOperacao)
                     End If
                  Else
                     If MsgOk = 2 Then
                        MsgBox("Erro ao enviar digitais  do Empregado nº " & lngNumeroEmpregado & " para o relógio nº " & Num_Relogio)
                     End If
                  End If

               Else
                  If MsgOk = 2 Then
                     MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & lngNumeroEmpregado & " para o relógio nº " & Num_Relogio)
                  End If
               End If
            Next

            ' The table is emptied once all rows have been handled.
            datSQL.Clear()


            ' **** Indicar que o evento foi tratado ****

            If lngNumeroEventoDigitaisEliminadas > 0 Then
               ' Setting Status to 1 keeps the lookup at the start from returning this event
               ' again.
               strOperacao = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & lngNumeroEventoDigitaisEliminadas
               lngRegistosAfectados = FastExecNonQuery(strOperacao)
            End If

         Else
            Return -2
         End If

      Else ' Erro de comunicações com Relógio
         Return -1
      End If


Exit Function
' The error handler does not reset the function value.
errLocal:
      ' *** msg de erro ***
      If MsgOk = 2 Then MsgBox("Erro imprevisto em (EliminarDigitaisRelogioZK() Linha " & numLinha & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
   End Function

#End Region

#Region "Teclas Funções"

   ''' <summary>
   ''' Reads device parameters 1 to 35 and writes each to FicheiroTXT when set and to the database
   ''' when one is configured. It returns True only if the loop finishes; an error exits with False.
   ''' </summary>
   Public Function LerParametrosRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

      Dim bolAccess As Boolean
      Dim datSQL As New DataTable
      Dim strOperacao As String
      Dim strDefinicoes(4, 4) As String
      Dim intOrdem As Integer

      On Error GoTo errLocal

      LerParametrosRelogioZK = False

      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

         ' The same database test as elsewhere decides whether the configuration rows are read and
         ' the parameters stored.
         bolAccess = BaseAccessCronos <> "" Or BaseSqlCronos <> ""

         If bolAccess Then

            strOperacao = "SELECT sisConfiguracaoRelogios.TipoRelogio, sisConfiguracaoRelogios.Modelo, sisConfiguracaoRelogios.Relogio, sisConfiguracaoRelogiosParametros.Parametro, " &
                          "sisConfiguracaoRelogiosParametros.Descricao, sisConfiguracaoRelogiosParametros.Valor, sisConfiguracaoRelogiosParametros.ValorOrigem, " &
                          "sisConfiguracaoRelogiosParametros.ValoresValidos " &
                          "FROM sisConfiguracaoRelogios LEFT JOIN sisConfiguracaoRelogiosParametros ON sisConfiguracaoRelogios.TipoRelogio = sisConfiguracaoRelogiosParametros.TipoRelogio " &
                          "WHERE sisConfiguracaoRelogios.Relogio=" & Num_Relogio
            ' The LEFT JOIN returns the clock's configuration row even when it has no stored
            ' parameters, so a configured clock yields at least one row.
            datSQL = FastExecReader(strOperacao)

         End If

         If MsgOk = 2 Then
            MsgBox("Início da leitura de digitais do relógio nº " & Num_Relogio)
         End If

         ' lngParametro and lngParametroValor are shared fields, not locals, so after this loop
         ' lngParametro is left at 36.
         lngParametro = 1
         intOrdem = 0
         Do While lngParametro <= 35
            ' Parameters the clock does not return are skipped without writing anything.
            If CZKEM1.GetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor) Then
            If FicheiroTXT <> "" Then
               ' For example, parameter 3 with value 120 is written as "3,120".
               strOperacao = lngParametro & "," & lngParametroValor
               GravaLinha(FicheiroTXT, strOperacao)
            End If
            If bolAccess Then
               ' Grava na Base de Dados
               strDefinicoes(0, 0) = "TipoRelogio"
               ' intOrdem stays 0, so TipoRelogio always comes from the first row. If the query
               ' returned no rows, this line raises an error and the function returns False.
               strDefinicoes(0, 1) = datSQL.Rows(intOrdem)("TipoRelogio")
               strDefinicoes(1, 0) = "Parametro"
               strDefinicoes(1, 1) = lngParametro
               strDefinicoes(2, 0) = "Valor"
               strDefinicoes(2, 1) = lngParametroValor
               ' Rows 0 to 2 of strDefinicoes hold field name and value pairs in columns 0 and 1.
               InserirNovoRegisto("sisConfiguracaoRelogiosParametros", strDefinicoes, False, False)
            End If
            End If
            lngParametro += 1
         Loop

         If bolAccess Then
            datSQL.Clear()
         End If

         LerParametrosRelogioZK = True

      End If

Exit Function
errLocal:
Exit Function
   End Function

   ''' <summary>
   ''' Reads the parameter numbered in the shared lngParametro into lngParametroValor. It returns
   ''' False when the connection fails or the clock rejects the read.
   ''' </summary>
   Public Function GetParametroZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

      Dim bolResultado As Boolean

      bolResultado = False

      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
         bolResultado = CZKEM1.GetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor)
      End If

      GetParametroZK = bolResultado

   End Function

   ''' <summary>
   ''' Writes the shared lngParametroValor to the parameter numbered in lngParametro, so both fields
   ''' must be set before calling.
   ''' </summary>
   Public Function SetParametroZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

      Dim bolResultado As Boolean

      bolResultado = False

      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
         bolResultado = CZKEM1.SetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor)
      End If

      SetParametroZK = bolResultado

   End Function

   ''' <summary>
   ''' Returns True only when the connection opens and SSR_GetUserInfo succeeds for strUtilizador. The privilege read is
   ''' not returned to the caller.
   ''' </summary>
   Public Function lerInformacaoUserZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long, ByVal strUtilizador As String) As Boolean

      Dim bolResultado, bolOK As Boolean
      Dim lngPrivilegio As Long
      Dim strNome As String = ""
      Dim strSenha As String = ""
      Dim bolActivo As Boolean

      lerInformacaoUserZK = False

      ' Ligar ao relógio
      bolOK = iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate)

      ' ReadAllUserID runs first and its result is ignored. Only the SSR_GetUserInfo result
      ' decides the return value.
      If bolOK Then

         ' Carrega os utilizadores
         CZKEM1.ReadAllUserID(Num_Relogio)

         ' Privilégio do Utilizador
         bolResultado = CZKEM1.SSR_GetUserInfo(Num_Relogio, strUtilizador, strNome, strSenha, lngPrivilegio, bolActivo)

         ' The name, password and enabled flag read by the call stay local.
         bolOK = bolResultado

         If bolOK Then
            lerInformacaoUserZK = True
         End If

      End If

   End Function

   ''' <summary>
   ''' Lê as teclas de função do Relógio
   ''' </summary>
   ''' <param name="strEndereco">Endereço IP ou nome do Relógio</param>
   ''' <param name="Num_Relogio">Num do relógio Actual</param>
   ''' <param name="intBaud_Rate">Baud Rate de 9600 a 115200</param>
   ''' <returns>Verdadeiro em caso de sucesso</returns>
   Public Function LerTeclasFuncaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

      ' Walks the same fingerprint-image rows as the deletion routine and reads each user. For
      ' ZK_C and ZK_Face it then reads function keys 1 to 7. Nothing read is stored, and the
      ' returned flag only reports whether some row succeeded.
      Dim bolAccess As Boolean
      Dim datSQL As New DataTable
      Dim strOperacao As String
      Dim strDefinicoes(4, 4) As String
      Dim intContador As Int32
      Dim bolResultado As Boolean
      Dim lngNumeroEmpregado As Long
      Dim strNomeAbreviado As String
      Dim lngT9 As Long
      Dim strHexadecimal As String = ""
      Dim strIcone As String = ""
      Dim strTexto As String
      Dim lngKey As Long
      Dim intKey As Long
      Dim strNome As String
      Dim strSenha As String
      Dim lngPrivilegio As Int32
      Dim intFuncao As Int32
      Dim bolNovo As Boolean
      Dim strCartao As String
      Dim strData As String
      Dim bolInseriu As Boolean
      Dim bolActivo As Boolean

      ' Without a connection or a database, the function returns False.
      bolInseriu = False

      ' Iniciar a comunicação com o Relógio
      bolResultado = iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate)

      If bolResultado Then

         bolAccess = BaseAccessCronos <> "" Or BaseSqlCronos <> ""

         If bolAccess Then
            ' **** Leitura das digitais a 
            strOperacao = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo " &
                          "FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto " &
                          "Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41 & " " &
                          "ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador"
            datSQL = FastExecReader(strOperacao)

            ' bolResultado is reused here as the message switch before being reused again per row.
            bolResultado = MsgOk = 2

            If bolResultado Then
               MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)
            End If

            For intContador = 0 To datSQL.Rows.Count - 1

               lngNumeroEmpregado = datSQL.Rows(intContador)("NumeroEmpregado")
               strNomeAbreviado = datSQL.Rows(intContador)("NomeAbreviado")

               ' ZK_C and ZK_Face are addressed by text user ids through the SSR calls; other
               ' models use the numeric GetUserInfo.
               bolResultado = strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face"

               If bolResultado Then

                  ' Ler utilizador
                  bolResultado = CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(lngNumeroEmpregado)), strNome, strSenha, lngPrivilegio, bolActivo)

               Else

                  ' Ler utilizador
                  bolResultado = CZKEM1.GetUserInfo(Num_Relogio, lngNumeroEmpregado, strNome, strSenha, lngPrivilegio, bolActivo)

               End If

               If bolResultado Then

                  bolResultado = strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face"

                  If bolResultado Then

                     ' =========== Objecto Falta ===========

                     ' Tecla de Função
                     lngKey = 1
                     ' Each of the seven reads writes into the same variables, so after key 7 only
                     ' that key's values and result remain.
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Entra ===========

                     ' Tecla de Função
                     lngKey = 2
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Sai ===========

                     ' Tecla de Função
                     lngKey = 3
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Saída Complementar ===========

                     ' Tecla de Função
                     lngKey = 4
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Saída Periodo Trabalho ===========

                     ' Tecla de Função
                     lngKey = 5
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Entrada Periodo Trabalho ===========

                     ' Tecla de Função
                     lngKey = 6
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' =========== Objecto Entrada Saída ===========

                     ' Tecla de Função
                     lngKey = 7
                     bolResultado = CZKEM1.SSR_GetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                     ' ===========================================================================

                  Else


                  End If

                  ' The function returns True when, for at least one row, the user read succeeds
                  ' and, for ZK_C or ZK_Face, the read of key 7 also succeeds.
                  If bolResultado Then
                     bolInseriu = True
                  Else


                  End If


               Else

               End If


            Next intContador

            datSQL.Clear()
         End If

      End If

      ' A single successful row is enough for True; failures on other rows do not change it.
      Return bolInseriu

   End Function

   ''' <summary>
   ''' Writes each user again with the password and privilege it has on the device (empty and 0 for
   ''' a new user), followed by SSR_SetShortkey with the current values of the key variables.
   ''' </summary>
   Public Function ConfigurarTeclasFuncaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

      Dim bolAccess As Boolean
      Dim datSQL As New DataTable
      Dim strOperacao As String
      Dim strDefinicoes(4, 4) As String
      Dim intContador As Int32
      Dim bolResultado As Boolean
      Dim lngNumeroEmpregado As Long
      Dim strNomeAbreviado As String
      Dim lngT9 As Long
      Dim strHexadecimal As String = ""
      Dim strIcone As String = ""
      Dim strTexto As String
      Dim lngKey As Long
      Dim intKey As Long
      Dim strNome As String
      Dim strSenha As String
      Dim lngPrivilegio As Int32
      Dim intFuncao As Int32
      Dim bolNovo As Boolean
      Dim strCartao As String
      Dim strData As String
      Dim bolInseriu As Boolean
      Dim bolActivo As Boolean

      bolInseriu = False

      ' Iniciar a comunicação com o Relógio
      bolResultado = iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate)

      If bolResultado Then

         bolAccess = BaseAccessCronos <> "" Or BaseSqlCronos <> ""

         If bolAccess Then
            ' **** Leitura das digitais a 
            strOperacao = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo " &
                          "FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto " &
                          "Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41 & " " &
                          "ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador"
            datSQL = FastExecReader(strOperacao)

            bolResultado = MsgOk = 2

            If bolResultado Then
               MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)
            End If

            For intContador = 0 To datSQL.Rows.Count - 1

               lngNumeroEmpregado = datSQL.Rows(intContador)("NumeroEmpregado")
               strNomeAbreviado = datSQL.Rows(intContador)("NomeAbreviado")

               ' These are reset on each row, so a password or privilege read for the previous
               ' employee is not carried over.
               strSenha = ""
               lngPrivilegio = 0
               bolResultado = strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face"

               If bolResultado Then

                  ' Inserir utilizador
                  CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(lngNumeroEmpregado)), strNome, strSenha, lngPrivilegio, bolActivo)
                  ' The name sent comes from the database, not from the clock, and the user is
                  ' always written as enabled.
                  bolResultado = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(lngNumeroEmpregado)), strNomeAbreviado, strSenha, lngPrivilegio, True)

               Else

                  ' Inserir utilizador
                  CZKEM1.GetUserInfo(Num_Relogio, lngNumeroEmpregado, strNome, strSenha, lngPrivilegio, bolActivo)
                  bolResultado = CZKEM1.SetUserInfo(Num_Relogio, lngNumeroEmpregado, strNomeAbreviado, strSenha, lngPrivilegio, True)

               End If

               If bolResultado Then

                  bolResultado = strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face"

                  If bolResultado Then

                     ' A shortkey is written only after the user write has succeeded.
                     bolResultado = CZKEM1.SSR_SetShortkey(lngKey, intKey, lngT9, strHexadecimal, intFuncao, strIcone)

                  Else


                  End If
                  ' bolInseriu becomes True on the first success and stays True. Failed rows only
                  ' produce a message when MsgOk is 2.
                  If bolResultado Then
                     bolInseriu = True
                  Else
                     If MsgOk = 2 Then
                        MsgBox("Erro ao enviar digitais  do Empregado nº " & lngNumeroEmpregado & " para o relógio nº " & Num_Relogio)
                     End If
                  End If
               Else
                  If MsgOk = 2 Then
                     MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & lngNumeroEmpregado & " para o relógio nº " & Num_Relogio)
                  End If
               End If

            Next intContador

            datSQL.Clear()
         End If

      End If

      ' False is returned when the connection fails, when no database is set, or when no row
      ' succeeds.
      Return bolInseriu

   End Function

#End Region

#Region "Órgão de Trabalho"

   ''' <summary>
   ''' Copies the clock's work codes into FicheiroTXT and returns how many were written. It returns
   ''' -1 when the clock cannot be reached and 0 when FicheiroTXT is empty; an error keeps the count
   ''' reached.
   ''' </summary>
   Public Function LerOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Integer

      Dim strDefinicoes(4, 4) As String
      Dim lngNumeroOT As Long
      Dim strOT As String
      Dim strDescricao As String = ""
      Dim strLinha As String

      On Error GoTo errLocal

      LerOTsRelogioZK = 0
      strOT = ""
      strDescricao = ""

      ' Iniciar a comunicação com o Relógio
      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

         ' Without a file name, nothing is read from the clock.
         If FicheiroTXT <> "" Then
            lngNumeroOT = 1
            ' Work codes are read from number 1 upward, one call at a time, until the first number
            ' the clock does not return.
            Do While lngNumeroOT <= 99999999

               ' For example, if codes 1, 2 and 3 exist but 4 does not, three lines are written
               ' and 3 is returned, even if code 5 exists.
               If CZKEM1.SSR_GetWorkCode(lngNumeroOT, strOT) Then

                  ' Lines are written as "number;code", the format the send and delete routines read.
                  strLinha = lngNumeroOT & ";" & strOT
                  GravaLinha(FicheiroTXT, strLinha)
                  ' The count matches the number of lines written in this call.
                  LerOTsRelogioZK += 1
               Else
                  Exit Do
               End If
               lngNumeroOT += 1
            Loop
         End If

      Else ' Erro de comunicações com Relógio
         Return -1
      End If

Exit Function
errLocal:
   End Function

   ''' <summary>
   ''' Sends work codes from text files to the clock and returns the number the clock accepted. It
   ''' returns -1 when the clock cannot be reached, and an error keeps the count reached.
   ''' </summary>
   Public Function EnviarOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long

      Dim bolInseriu As Boolean
      Dim intContador As Integer
      Dim strDefinicoes(4, 4) As String
      Dim strOT(100) As String
      Dim strLinha(), strLinhaLida As String
      Dim strSeparador As String = ";"
      Dim lngNumeroOT As Long
      Dim strCodigoOT As String = ""
      Dim strDescricaoOT As String = ""
      Dim bolResultado As Boolean

      On Error GoTo errLocal

      EnviarOTsRelogioZK = 0

      ' Iniciar a comunicação com o Relógio
      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

         If FicheiroTXT <> "" Then
            ' VerFicheiros fills strOT with paths that are opened in turn. Processing stops at the
            ' first empty entry, and strOT has 101 slots.
            VerFicheiros(FicheiroTXT, strOT, False)
            intContador = 0
            Do While strOT(intContador) <> ""
               ' Using closes each file even when an error jumps out of the loop.
               Using objReader As StreamReader = New StreamReader(strOT(intContador))

                  Do While Not objReader.EndOfStream

                     strLinhaLida = objReader.ReadLine
                     ' Lines that are empty or lack ";" are skipped. For example, "12;MANUT" sends
                     ' code "MANUT" as number 12, and fields after the second are ignored.
                     If strLinhaLida > "" And InStr(1, strLinhaLida, strSeparador) <> 0 Then

                        ' Desmembra a linha
                        strLinha = Split(strLinhaLida, strSeparador)

                        ' Número da OT
                        lngNumeroOT = Val(strLinha(0))

                        ' Código da OT
                        strCodigoOT = strLinha(1)

                        ' Envia a Ot
                        bolResultado = CZKEM1.SSR_SetWorkCode(lngNumeroOT, strCodigoOT)

                        If bolResultado Then
                           ' Codes the clock rejects are not counted and do not stop the loop.
                           EnviarOTsRelogioZK += 1
                        End If
                     End If
                  Loop
               End Using
               intContador += 1
            Loop
         End If

      Else ' Erro de comunicações com Relógio
         Return -1
      End If

Exit Function
errLocal:
   End Function

   ''' <summary>
   ''' Reads the same "number;code" files as the send routine and deletes each work code by its
   ''' number only. It returns the count deleted, or -1 when the clock cannot be reached.
   ''' </summary>
   Function EliminarOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long

      Dim intNumLinhas As Long
      Dim strDefinicoes(4, 4) As String
      Dim strOT(100) As String
      Dim strLinha(), strLinhaLida As String
      Dim strSeparador As String = ";"
      Dim lngNumeroOT As Long
      Dim strCodigoOT As String = ""
      Dim strDescricaoOT As String = ""
      Dim intNumeroFicheiro As Integer
      Dim intContador As Integer

      On Error GoTo errLocal

      EliminarOTsRelogioZK = 0

      ' Iniciar a comunicação com o Relógio
      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

         If FicheiroTXT <> "" Then

            intNumeroFicheiro = FreeFile()

            VerFicheiros(FicheiroTXT, strOT, False)
            intContador = 0
            Do While strOT(intContador) <> ""
               Using objReader As StreamReader = New StreamReader(strOT(intContador))
                  Do While Not objReader.EndOfStream
                     strLinhaLida = objReader.ReadLine
                     ' A number part that Val cannot read becomes 0, and a delete for number 0 is
                     ' still attempted.
                     If strLinhaLida > "" And InStr(1, strLinhaLida, strSeparador) <> 0 Then

                        ' Desmembra a linha
                        strLinha = Split(strLinhaLida, strSeparador)

                        ' Número da OT
                        lngNumeroOT = Val(strLinha(0))

                        ' Código da OT
                        strCodigoOT = strLinha(1)

                        ' Elimina a OT
                        If CZKEM1.SSR_DeleteWorkCode(lngNumeroOT) Then
                           ' Only deletions the clock confirms are counted.
                           EliminarOTsRelogioZK += 1
                        End If
                     End If
                  Loop
               End Using
               intContador += 1
            Loop
         End If

      Else ' Erro de comunicações com Relógio
         Return -1
      End If

Exit Function
errLocal:
   End Function

#End Region


   ''' <summary>
   ''' Writes strCartao as the card of employee lngNumeroEmpregado under strNomeEmpregado. It
   ''' returns False when the connection fails or the final user write fails.
   ''' </summary>
   Function inserirCartaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long, ByVal strCartao As String, ByVal lngNumeroEmpregado As Long, ByVal strNomeEmpregado As String) As Boolean

      Dim bolResultado As Boolean
      Dim strData As String = ""
      Dim lngContador As Long

      inserirCartaoZK = False

      If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
         ' Assigning 1 to a Boolean gives True. GetUserInfo then overwrites the flag, strData
         ' receives the current password and lngContador the privilege.
         bolResultado = 1
         CZKEM1.GetUserInfo(Num_Relogio, lngNumeroEmpregado, "", strData, lngContador, bolResultado)

         ' The card number is set on the SDK object first so that the following SetUserInfo stores
         ' it with the user.
         CZKEM1.SetStrCardNumber(strCartao)

         ' The user keeps the password and privilege it has on the device (empty and 0 for a new
         ' user). It is enabled only while this form is enabled.
         inserirCartaoZK = CZKEM1.SetUserInfo(Num_Relogio, lngNumeroEmpregado, strNomeEmpregado, strData, lngContador, Me.Enabled)
      End If
   End Function


End Class
