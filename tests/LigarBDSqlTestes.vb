Public Class LigarBDSqlTestes

    ''' <summary>Abre o form como Main2 (operação 60) e devolve os valores das caixas de texto.</summary>
    Private Function AbrirForm(ByVal Linhas() As String) As String()
        Dim strPasta As String = NovaPasta()
        File.WriteAllLines(Path.Combine(strPasta, "LigarBD.ini"), Linhas)
        ChDir(strPasta)
        Principal.DirectoriaAplicacao = strPasta
        Principal.strModeloRelogio = ""
        Principal.IntOperacao = 60
        Dim Valores() As String = Nothing
        Dim Relogio As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler Relogio.Tick, Sub()
                                     For Each Janela As frmLigarBDSql In Windows.Forms.Application.OpenForms.OfType(Of frmLigarBDSql).ToList()
                                         Valores = {Janela.txtNomeServidor.Text, Janela.txtNomeAdministrador.Text, Janela.txtNomeBD.Text, Janela.txtNomeUtilizador.Text, Janela.txtCaminho.Text, Janela.lstFicheiros.Text}
                                         Janela.Close()
                                     Next
                                 End Sub
        Relogio.Start()
        Principal.Main2({""}, "")
        Relogio.Stop()
        Return Valores
    End Function

    <Fact>
    Public Sub Operacao60MostraOsValoresDeLigarBDIni()
        Dim Valores() As String = AbrirForm({"Servidor=localhost", "LoginAdministrador=sa", "LoginUtilizador=cronos", "BaseDados=Cronos",
                                             "Directoria=\dados\sql", "Ficheiro1=Cronos.mdf", "Ficheiro2=Cronos_log.ldf", "Ficheiro3=Cronos_2.ndf"})

        Assert.Equal({"localhost", "sa", "Cronos", "cronos", "dados\sql\", "Cronos.mdf" & vbCrLf & "Cronos_log.ldf" & vbCrLf & "Cronos_2.ndf"}, Valores)

        ' Sem a chave Servidor e com uma linha vazia: a caixa fica vazia e as outras são lidas
        Valores = AbrirForm({"LoginAdministrador=sa", "", "BaseDados=Cronos"})
        Assert.Equal({"", "sa", "Cronos", "", "", ""}, Valores)

        ' 31 linhas enchem as 31 linhas do quadro: o form abre na mesma
        Valores = AbrirForm(Enumerable.Range(1, 30).Select(Function(k) "Chave" & k & "=" & k).Concat({"Servidor=localhost"}).ToArray())
        Assert.Equal({"localhost", "", "", "", "", ""}, Valores)
    End Sub

End Class
