' What the desktop sends to the online site, and the address check before any send.
Public Class SyncTests

    <Fact>
    Public Sub SnapshotLevaAsTabelasEOsDadosQueOSiteLe()
        Dim repo = TestRepository.Create()
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 0D, "")

        ' The arguments are the machine name and the user, which the root gives back as maquina
        ' and usuario.
        Dim json = repo.BuildSyncSnapshotJson("PC-ESCRITORIO", "Master")

        ' SyncSnapshotStore.cs (002) reads maquina, usuario and bancoLocal from the root.
        Using doc = System.Text.Json.JsonDocument.Parse(json)
            Dim root = doc.RootElement
            Assert.Equal("PC-ESCRITORIO", root.GetProperty("maquina").GetString())
            Assert.Equal("Master", root.GetProperty("usuario").GetString())
            Assert.Equal(repo.DatabasePath, root.GetProperty("bancoLocal").GetString())
            Assert.Equal("Joao", root.GetProperty("dados").GetProperty("Produtores")(0).GetProperty("Nome").GetString())
            ' Usuarios holds the master user made by Initialize, so the snapshot carries that
            ' table as well.
            Assert.Equal("master", root.GetProperty("dados").GetProperty("Usuarios")(0).GetProperty("Usuario").GetString())
        End Using
    End Sub

    ''' <summary>
    ''' A bare host and a host:port, both without a scheme, are refused with the same message,
    ''' checked word for word.
    ''' </summary>
    <Theory>
    <InlineData("meubanco.mysql.dbaas.com.br")>
    <InlineData("localhost:3306")>
    Public Async Function SyncRecusaEnderecoDoMySql(url As String) As Task
        ' The refusal arrives as an InvalidOperationException from the returned task.
        Dim erro = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() New SyncClient().TestConnectionAsync(url, ""))

        Assert.Equal("Informe a URL da API de sincronizacao, por exemplo http://localhost:5088. O endereco do MySQL ja fica configurado dentro da API.", erro.Message)
    End Function

End Class
