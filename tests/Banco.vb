Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Banco.DB as the programs call it, against the database that test.sh starts (sample rows of
''' stubs/sqlserver/dados.sql).
''' </summary>
Public Class BancoDeDados

    <Fact>
    Public Sub ConsultaDoEmissorComIsnullConcatenacaoECase()
        ' The invoice query of Emissor's MostraCliente, for an authorised invoice and for one
        ' still without key and protocol.
        Dim sql As String = "select cliRazaoSocial, cliCnpjcpf, nfeNumero, "
        sql += " filCodigo, nfeDataCadastro, nfeDataEmissao, nfeDataSaida, "
        sql += " isnull(nfeChave, 0) as nfeChave, isnull(nfeProtocolo,0) as nfeProtocolo, "
        sql += " CASE WHEN nfeStatus = 0 THEN 'Em digitação' "
        sql += " WHEN nfeStatus = 1 THEN 'Autorizado o uso' "
        sql += " When nfeStatus = 5 Then 'Inutilizada' END As Status, "
        sql += " nfeEndereco + ', ' + nfeEnderecoNumero as Endereco , "
        sql += " nfeCidade + ' - ' + SiglaUF as Cidade FROM cNFE "
        sql += " INNER JOIN cCliente on cNFE.cliCodigo = cCliente.cliCodigo WHERE nfeCodigo="

        With Linha(sql & 2)
            Assert.Equal("MARIA APARECIDA DOS SANTOS", .Item("cliRazaoSocial"))
            Assert.Equal(1520, CInt(.Item("nfeNumero")))
            Assert.Equal("35261211222333000181550010000015201000015209", .Item("nfeChave"))
            Assert.Equal("Autorizado o uso", .Item("Status"))
            Assert.Equal("RUA DAS PALMEIRAS, 12", .Item("Endereco"))
            Assert.Equal("MIRASSOL - SP", .Item("Cidade"))
        End With
        With Linha(sql & 1)
            Assert.Equal("0", .Item("nfeChave"))
            Assert.Equal("Em digitação", .Item("Status"))
        End With
    End Sub

    <Fact>
    Public Sub DataMaisNumeroSomaDiasEAgregadoSemLinhasDaZero()
        ' The CT-e's "other documents" query and the MDF-e totals query of a manifest without CT-e.
        With Linha("Select notNumero,notEmissao, notEmissao+7 as NotPrevisao,notValor  From dConhecimentoNota WHERE notTIPO='OUTROS' AND ctrCodigo=14571")
            Assert.Equal(New Date(2017, 8, 11), CDate(.Item("notPrevisao")))
            Assert.Equal(150D, CDec(.Item("notValor")))
        End With
        With Linha("SELECT  isnull(SUM(ctrPeso),0) As Peso, isnull(SUM(ctrValorNf),0) As ValorNota FROM cConhecimento INNER JOIN dManifestoCTE ON dManifestoCTE.cteCodigo = cConhecimento.ctrCodigo WHERE dManifestoCTE.manCodigo = 1")
            Assert.Equal(0D, CDec(.Item("Peso")))
        End With
    End Sub

    <Fact>
    Public Sub ComandoAlteraOQueOSelectSeguinteLe()
        Dim db As New Banco.DB
        db.ExecutaComando("UPDATE cInutilizar Set inuAutorizado = 1, msgRetorno = 'Inutilizacao de numero homologado', inuData = getdate() WHERE inuCodigo = 2")
        With Linha("SELECT inuCodigo as Cod, Case when inuAutorizado=1 then 'Sim' Else 'Não' End as Transmitida, msgRetorno, inuData FROM cInutilizar WHERE inuCodigo = 2")
            Assert.Equal("Sim", .Item("Transmitida"))
            Assert.Equal("Inutilizacao de numero homologado", .Item("msgRetorno"))
            Assert.InRange(CDate(.Item("inuData")), Now.AddMinutes(-5), Now.AddMinutes(5))
        End With
    End Sub

    <Fact>
    Public Sub SqlInvalidoLevantaSqlExceptionComAMensagemDoServidor()
        Dim db As New Banco.DB
        Dim ex = Assert.Throws(Of SqlException)(Sub() db.ExecutaSelect("SELECT filCodigo FROM cFilialInexistente").Fill(New DataSet))
        Assert.Equal("relation ""cfilialinexistente"" does not exist", ex.Errors(0).Message)
        ex = Assert.Throws(Of SqlException)(Sub() db.ExecutaComando("UPDATE cNFE SET nfeStatus = 'x' WHERE nfeCodigo = 1"))
        Assert.Contains("invalid input syntax for type integer", ex.Message)
    End Sub

End Class
