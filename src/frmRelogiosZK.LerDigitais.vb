Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Net.Mail
Imports zkemkeeper
Imports WelnoLia.LordaVex

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Objectivo   : Ler Dados Digitais
    ''' Parâmetros  : strEndereço   - nº IP Relogio
    '''                 Num_Relogio - Numero físico do Relogio
    '''                 intBaud_Rate - Taxa de Transferência de Dados
    ''' Resultado   :  -1 - Erro de Comunicação
    '''                 -2 - Erro de Modelo
    '''                 -3 - Erro Imprevisto
    ''' </summary>
    Public Function LerDigitaisRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Integer
        Dim Valida As Boolean
        Dim NumeroDeRegistos As Long
        Dim RetornoOK As Boolean
        Dim DadosVariaveisI As Long
        Dim Ok As Boolean
        Dim strValorChave As String = ""
        Dim Utilizador As Long
        Dim Digital As Long
        Dim Password As Long
        Dim NumeroFuncao As Long
        Dim ID_ZKNet As String = ""
        Dim Permissao As Long
        Dim sSql As String
        Dim StrFilho As String = ""
        Dim StrNome As String = ""
        Dim StrFirmware As String = ""
        Dim CardNumber As String


        Dim CmdEnroll As String = ""
        Dim bolEnable As Boolean

        Dim lngEvento As Long
        Dim Resultado As Long
        Dim IndiceFace As Integer
        Dim blnDadosWeb As Boolean

        IndiceFace = 50

        ' Any runtime error aborts the whole read and returns -3. The template count gathered so
        ' far is lost.
        On Error GoTo Erro_LerDigitaisRelogioZK

        LerDigitaisRelogioZK = 0

        Dim Linha As Integer = 0
        ' Stays 10 when the terminal has no configuration id. 10 is also the default when the
        ' table has no Versao.
        Dim ModeloRelogio As Integer = 10
        Dim intNumRelogio As Integer = Num_Relogio

        Valida = iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate)

        If Valida = True Then
            ' The database path is used when either an Access or an SQL database is configured.
            blnDadosWeb = (BaseAccessCronos <> "" Or BaseSqlCronos <> "")

            If intIdRelogio <> 0 Then
                ModeloRelogio = FuncoesWeb.LerCampoTabela("sisConfiguracaoRelogios", "Versao", "TipoRelogio=" & intIdRelogio, 10)
            End If

            ' Pending enrollment events are looked up only when a database is configured. Without
            ' one, lngEvento stays 0 and no employee is linked.
            If blnDadosWeb Then
                sSql = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                lngEvento = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql)
            End If

            CZKEM1.ReadAllUserID(Num_Relogio)
            ' These models identify users by a string key and use the SSR_ calls. Other models use
            ' the numeric GetAllUserInfo path below.
            If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                ' The firmware string read here chooses the template-reading path further down.
                RetornoOK = CZKEM1.GetFirmwareVersion(Num_Relogio, StrFirmware)
                If intIdRelogio <> 0 Then
                    FuncoesWeb.AlteraCampoTabela("sisConfiguracaoRelogios", "VersaoFirmware", "'" & StrFirmware & "'", "TipoRelogio=" & intIdRelogio)
                End If

                Ok = False
                ' Loop ends when the SDK reports no more users or when a user comes back with an
                ' empty key. The empty-key case sets Ok so the loop stops.
                While Not Ok And CZKEM1.SSR_GetAllUserInfo(Num_Relogio, strValorChave, ID_ZKNet, StrFilho, NumeroFuncao, bolEnable)
                    'Ler o Utilizador
                    If strValorChave <> "" Then
                        ' Under Option Strict Off the key string is converted to a number here. A
                        ' non-numeric enrollment key raises an error, which goes to the error
                        ' handler and returns -3.
                        Permissao = strValorChave
                        Utilizador = Permissao

                        FuncoesWeb.NumeroCartaoEmpregado(Utilizador, False)
                        ' Ler Cartao de Proximidade
                        CardNumber = ""
                        CZKEM1.GetStrCardNumber(CardNumber)

                        If blnDadosWeb Then gravarDadosUtilizador(intNumRelogio, Utilizador, ID_ZKNet, StrFilho, NumeroFuncao, bolEnable, CardNumber, Password, StrNome)

                        ' The starting template index depends on the model. Model 10 starts at 15
                        ' and others start at 0.
                        If ModeloRelogio = 10 Then
                            NumeroDeRegistos = 15
                        Else
                            NumeroDeRegistos = 0
                        End If


                        ' InStr returns the match position, so any non-zero position counts as
                        ' True. Only this firmware takes the face and fixed 0–9 finger path.
                        If InStr(1, StrFirmware, "Ver 6.60") Then

                            If strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                If strModeloRelogio = "ZK_EFace10" Then
                                    RetornoOK = CZKEM1.GetUserFaceStr(Num_Relogio, strValorChave, IndiceFace, CmdEnroll, DadosVariaveisI)
                                Else
                                    RetornoOK = CZKEM1.GetUserFaceStr(Num_Relogio, strValorChave, IndiceFace, CmdEnroll, DadosVariaveisI)
                                End If

                                ' Face templates are always saved under record number 1.
                                NumeroDeRegistos = 1
                                If RetornoOK Then
                                    ' When lngUtilizadorActual is 0 every user is saved and
                                    ' counted. Otherwise only that user is. Event linking below
                                    ' still runs for every user with a template.
                                    If lngUtilizadorActual = 0 Or Utilizador = lngUtilizadorActual Then
                                        RetornoOK = gravarDigitais(Num_Relogio, Utilizador, ID_ZKNet, NumeroDeRegistos, Digital, CmdEnroll, FicheiroTXT, blnDadosWeb)
                                        LerDigitaisRelogioZK = LerDigitaisRelogioZK + 1
                                    End If
                                    If lngEvento > 0 Then
                                        sSql = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & lngEvento & " And sisEventosPessoal.NumeroEmpregado=" & Utilizador
                                        ' Appending "" turns a missing row into an empty string.
                                        ' The employee is then linked to the event once only,
                                        ' however many templates they have.
                                        If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "" = "" Then
                                            sSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & Utilizador & ")"
                                            Resultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(sSql)
                                        End If
                                    End If
                                End If
                            Else
                                Digital = 0
                                ' Finger slots 0 to 9 are read and saved as 1 to 10, e.g. slot 0
                                ' is stored as record 1.
                                For NumeroDeRegistos = 0 To 9
                                    'Ler a Digital do primeiro Utilizador
                                    RetornoOK = CZKEM1.SSR_GetUserTmpStr(Num_Relogio, CStr(Permissao), NumeroDeRegistos, CmdEnroll, DadosVariaveisI)

                                    If RetornoOK Then
                                        If lngUtilizadorActual = 0 Or Utilizador = lngUtilizadorActual Then
                                            RetornoOK = gravarDigitais(Num_Relogio, Utilizador, ID_ZKNet, NumeroDeRegistos + 1, Digital, CmdEnroll, FicheiroTXT, blnDadosWeb)
                                            LerDigitaisRelogioZK = LerDigitaisRelogioZK + 1
                                        End If
                                        If lngEvento > 0 Then
                                            sSql = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & lngEvento & " And sisEventosPessoal.NumeroEmpregado=" & Utilizador
                                            If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "" = "" Then
                                                sSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & Utilizador & ")"
                                                Resultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(sSql)
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        Else
                            ' Reads successive template indexes until the SDK returns False. For
                            ' model 10 the first index is 15, otherwise 0.
                            While CZKEM1.SSR_GetUserTmpStr(Num_Relogio, CStr(Permissao), NumeroDeRegistos, CmdEnroll, DadosVariaveisI)
                                If ModeloRelogio = 10 Then
                                    Digital = numero_Digitais(DadosVariaveisI)
                                End If

                                If lngUtilizadorActual = 0 Or Utilizador = lngUtilizadorActual Then
                                    ' For model 10 the record number saved is the value from
                                    ' numero_Digitais. For other models it is the loop index.
                                    RetornoOK = gravarDigitais(Num_Relogio, Utilizador, ID_ZKNet, IIf(ModeloRelogio = 10, Digital, NumeroDeRegistos), Digital, CmdEnroll, FicheiroTXT, blnDadosWeb)
                                    LerDigitaisRelogioZK = LerDigitaisRelogioZK + 1
                                End If
                                NumeroDeRegistos = NumeroDeRegistos + 1
                            End While
                        End If

                    Else

                        Ok = True

                    End If

                    MostrarEvolucao("", "Digitais lidas: (" & LerDigitaisRelogioZK & ")")

                End While

            Else

                While CZKEM1.GetAllUserInfo(Num_Relogio, Permissao, ID_ZKNet, StrFilho, NumeroFuncao, bolEnable)

                    Utilizador = Permissao
                    FuncoesWeb.NumeroCartaoEmpregado(Utilizador, False)
                    'Ler a Digital do primeiro Utilizador
                    If ModeloRelogio = 10 Then
                        NumeroDeRegistos = 15
                    Else
                        NumeroDeRegistos = 0
                    End If

                    CardNumber = ""
                    CZKEM1.GetStrCardNumber(CardNumber)

                    If blnDadosWeb Then gravarDadosUtilizador(intNumRelogio, Utilizador, ID_ZKNet, StrFilho, NumeroFuncao, bolEnable, CardNumber, Password, StrNome)

                    While CZKEM1.GetUserTmpExStr(Num_Relogio, CStr(Permissao), NumeroDeRegistos, 0, CmdEnroll, DadosVariaveisI)
                        If ModeloRelogio = 10 Then
                            Digital = numero_Digitais(DadosVariaveisI)
                        End If

                        If lngUtilizadorActual = 0 Or Utilizador = lngUtilizadorActual Then
                            RetornoOK = gravarDigitais(Num_Relogio, Utilizador, ID_ZKNet, IIf(ModeloRelogio = 10, Digital, NumeroDeRegistos), Digital, CmdEnroll, FicheiroTXT, blnDadosWeb)
                            LerDigitaisRelogioZK = LerDigitaisRelogioZK + 1
                        End If

                        NumeroDeRegistos = NumeroDeRegistos + 1

                        If lngEvento > 0 Then
                            sSql = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & lngEvento & " And sisEventosPessoal.NumeroEmpregado=" & Utilizador
                            If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "" = "" Then
                                sSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & Utilizador & ")"
                                Resultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(sSql)
                            End If
                        End If
                    End While

                    MostrarEvolucao("", "Digitais lidas: (" & LerDigitaisRelogioZK & ")")

                End While

            End If


            ' The event is marked with Status 1 after every user has been read.
            If blnDadosWeb Then
                If lngEvento > 0 Then
                    sSql = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & lngEvento
                    Resultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(sSql)
                End If
            Else
                ' With no database and no text file there is nowhere to store templates, so -2 is
                ' returned.
                If FicheiroTXT = "" Then
                    LerDigitaisRelogioZK = -2
                End If
            End If

        Else

            LerDigitaisRelogioZK = -1

        End If

        Exit Function

Erro_LerDigitaisRelogioZK:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (LerDigitaisRelogioZK Linha " & Linha & "): " & Err.Description, vbCritical, "Erro")
        LerDigitaisRelogioZK = -3

        Exit Function

SemRelogioZK:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (LerDigitaisRelogioZK Linha " & Linha & ") CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        LerDigitaisRelogioZK = -3
        Resume Next

    End Function

End Class
