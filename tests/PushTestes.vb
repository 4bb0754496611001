Public Class PushTestes

    <Fact>
    Public Sub RelogioPushEnviaPontosQueSaoGravadosComoNaOperacao25()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, LerNumerosNaoIdentificados) VALUES (1, 0)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        Dim Servico As Process = Nothing
        Dim strCronosWeb As String = IniciarServico(strBase, Servico)
        Dim strEndereco As String = "127.0.0.1:" & PortaLivre()
        Dim Info As New ProcessStartInfo("mono", """" & Programa & """ /OPERACAO=1 /RELOGIO=ZK_PUSH /IP=" & strEndereco & " /MSGOK=0 /DIRECTORIAAPLICACAO=" & strPasta & " /CRONOSWEB=" & strCronosWeb & " /FICHEIROTXT=" & Path.Combine(strPasta, "Registos.txt"))
        Info.WorkingDirectory = strPasta
        Info.UseShellExecute = False
        Dim Push As Process = Process.Start(Info)
        Try
            Dim strResposta As String = ""
            For intTentativa As Integer = 1 To 20
                Threading.Thread.Sleep(500)
                Try
                    strResposta = New Net.WebClient().UploadString("http://" & strEndereco & "/iclock/cdata?SN=PUSH01&table=ATTLOG&Stamp=1", "5" & vbTab & "2026-12-14 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbLf)
                    Exit For
                Catch ex As Net.WebException
                End Try
            Next

            Assert.Equal("OK: 1", strResposta)
            Assert.Equal({"1|1"}, Consultar(strBase, "SELECT TipoRelogio, Relogio FROM sisConfiguracaoRelogios WHERE NumeroSerie='PUSH01'"))
            Assert.Equal({"5|2026-12-14 08:00:00|1"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto"))
            Assert.Equal({"1,5,14-12-2026 08:00:00,0,0, 0, PUSH01"}, File.ReadAllLines(Path.Combine(strPasta, "Registos.txt")))
        Finally
            Push.Kill()
            Servico.Kill()
        End Try
    End Sub

End Class
