''' <summary>
''' Test form that drives the TorteRix component through each step of issuing transport documents.
''' Each button handler creates a new component object, calls one operation on it, and shows result
''' properties such as Retorno, SefazNumeroRecibo or SefazNumeroProtocolo in txtResultado. No
''' component object outlives a click, so any state carried between steps lives in the text boxes.
''' The main ones are txtArquivo, which names the file to validate, sign or send, and
''' txtNumeroRecibo and txtProtocolo, which later queries read back. The working order is generate,
''' validate, sign, send, then query, but the form does not enforce it.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Builds qtde documents from one object. On every pass each property is assigned the same
    ''' fixed test values again, so every GerarXML call gets identical data except CTeDataEmissao,
    ''' which takes the current time on each pass.
    ''' </summary>
    Private Sub btnGeraXMLs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGeraXMLs.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim cod As Integer
        Dim I As Integer
        Dim qtde As Integer
        ' The text is converted to Integer implicitly, so a blank or non-numeric code throws
        ' before anything is generated. The assignment from txtQtde below behaves the same way.
        cod = txtCodigo.Text

        With cte
            qtde = txtQtde.Text
            ' With qtde at 0 or less, the body never runs and nothing is generated, yet the
            ' message box after the loop still appears.
            For I = 1 To qtde
            .EmitenteUFIBGE = 35
            ' Number and code both come from txtNumeroCte, so the two always carry the same value.
            .CTeNumero = txtNumeroCte.Text

            .CTeCodigo = txtNumeroCte.Text

            .CTeCFOP = "5353"
            .CTeUF = "SP"
            .CTeNatureza = "PREST SERV TRANSP ESTAB COML NO ESTADO"
            .CTeFormaPagamento = 0
            .CTeSerie = "0"
            .CTeDataEmissao = Date.Now
            .CTeAmbiente = "2"
            .CTeTpEmiss = "1"

            ' Each city name is paired with its IBGE municipality code. The sending city matches
            ' the emitter's city, the start city matches the sender's, and the end city matches
            ' the recipient's.
            .CTeCidadeEnvioIBGE = "3530300"
            .CTeCidadeEnvio = "MIRASSOL"
            .CTeUFEnvio = "SP"

            .CTeCidadeInicioIBGE = "3550308"
            .CTeCidadeInicio = "SAO PAULO"
            .CTeUFInicio = "SP"

            .CTeCidadeTerminoIBGE = "3549805"
            .CTeCidadeTermino = "SAO JOSE DO RIO PRETO"
            .CTeUFTermino = "SP"

            .TipoTomador = 0
            .CTeObservacao = "TESTE"

            .EmitenteCNPJ = "11222333000181"
            .EmitenteIE = "111222333444"
            .EmitenteNome = "TRANSPORTADORA MODELO LTDA"
            .EmitenteFantasia = "TRANSPORTADORA MODELO LTDA"
            .EmitenteFone = "1100000001"
            .EmitenteEndereco = "RUA MODELO"
            .EmitenteNumero = "2222"
            .EmitenteBairro = "CENTRO"
            .EmitenteCidadeIBGE = "3530300"
            .EmitenteCidade = "MIRASSOL"
            .EmitenteCEP = "15130000"
            .EmitenteUF = "SP"
            .EmitenteEmail = "usuario1@empresa.example"

            .RemetenteCNPJ = "98765432100"
            .RemetenteIE = "ISENTO"
            .RemetenteNome = "CICLANO DE TAL"
            .RemetenteFantasia = ""
            .RemetenteFone = "1100000002"
            .RemetenteEndereco = "AV MODELO UM"
            .RemetenteNumero = "2341"
            .RemetenteBairro = "SAO FRANCISCO"
            .RemetenteCidadeIBGE = "3550308"
            .RemetenteCidade = "SAO PAULO"
            .RemetenteCEP = "15130000"
            .RemetenteUF = "SP"
            .RemetenteEmail = "usuario2@empresa.example"

            .DestinatarioCNPJ = "12345678909"
            .DestinatarioIE = "ISENTO"
            .DestinatarioNome = "FULANO DE TAL"
            .DestinatarioFantasia = ""
            .DestinatarioFone = "1100000003"
            .DestinatarioEndereco = "AV MODELO DOIS"
            .DestinatarioNumero = "3282"
            .DestinatarioBairro = "CENTRO"
            .DestinatarioCidadeIBGE = "3549805"
            .DestinatarioCidade = "SAO JOSE DO RIO PRETO"
            .DestinatarioCEP = "15015000"
            .DestinatarioUF = "SP"
            .DestinatarioEmail = "usuario1@empresa.example"
            .TipoTomador = 0

            .ExpedidorCNPJ = "12345678909"
            .ExpedidorIE = "ISENTO"
            .ExpedidorNome = "FULANO DE TAL"
            .ExpedidorFantasia = ""
            .ExpedidorFone = "1100000003"
            .ExpedidorEndereco = "AV MODELO DOIS"
            .ExpedidorNumero = "3282"
            .ExpedidorBairro = "CENTRO"
            .ExpedidorCidadeIBGE = "3549805"
            .ExpedidorCidade = "SAO JOSE DO RIO PRETO"
            .ExpedidorCEP = "15015000"
            .ExpedidorUF = "SP"
            .ExpedidorEmail = "usuario1@empresa.example"

            .RedespachoCNPJ = "12345678909"
            .RedespachoIE = "ISENTO"
            .RedespachoNome = "FULANO DE TAL"
            .RedespachoFantasia = ""
            .RedespachoFone = "1100000003"
            .RedespachoEndereco = "AV MODELO DOIS"
            .RedespachoNumero = "3282"
            .RedespachoBairro = "CENTRO"
            .RedespachoCidadeIBGE = "3549805"
            .RedespachoCidade = "SAO JOSE DO RIO PRETO"
            .RedespachoCEP = "15015000"
            .RedespachoUF = "SP"
            .RedespachoEmail = "usuario1@empresa.example"

            ' The component values sum to the totals set below: 25.0 + 2.5 + 2.5 = 30.0. Name and
            ' value share an index, starting at 0.
            .CteComponentes(0) = "FRETE PESO"
            .CteComponentesValor(0) = 25.0

            .CteComponentes(1) = "PEDAGIO"
            .CteComponentesValor(1) = 2.5

            .CteComponentes(2) = "AD VALORE"
            .CteComponentesValor(2) = 2.5

            .CTeCompTotalFrete = 30.0
            .CTeCompValorReceber = 30.0

            ' Three referenced 44-character keys fill indexes 0 to 2. The same value is set on
            ' every pass of the loop.
            .CteNFe(0) = "35130669164085000140550010000022901285608146"
            .CteNFe(1) = "31130818472625000111550010000007111000007110"
            .CteNFe(2) = "35131103494776001256550090000168701002596332"

            ' The tax figures agree with each other. The base of 30.0 equals the total freight,
            ' and 12.0 percent of 30.0 gives the 3.6 value.
            .CteICMSCST = "00"
            .CteICMSBaseCalculo = 30.0
            .CteICMSValor = 3.6
            .CteICMSAliquota = 12.0

            .CteCargaValorNota = 1000.0
            .CteCargaProdutoPredominante = "DIVERSOS"
            .CteCargaProdutoOutros = ""

            ' Code, description and quantity at the same index describe one load measurement: 100
            ' by gross weight at index 0 and 20 by volume at index 1.
            .CteCargaUnidadeMedidaCodigo(0) = "01"
            .CteCargaUnidadeMedidaDescricao(0) = "PESO BRUTO"
            .CteCargaQtde(0) = 100.00

            .CteCargaUnidadeMedidaCodigo(1) = "03"
            .CteCargaUnidadeMedidaDescricao(1) = "VOLUME"
            .CteCargaQtde(1) = 20.00

            .CteSeguroResponsavel = 4
            .CteSeguroSeguradora = "PORTO SEGURO"
            .CteSeguroApolice = "4024578578"
            .CteSeguroNroAverbacao = ""
            ' The insured value repeats CteCargaValorNota, 1000.00, so changing one usually means
            ' changing the other.
            .CteSeguroValorCarga = 1000.00

            .CteRodoRNTRC = "12345678"
            .CteRodoDataEntrega = "15/02/2014"
            ' FormatDateTime turns the string into a Date using the current culture, then back
            ' into short-date text. The stored text therefore depends on the machine's regional
            ' settings, and a string that does not parse as a date throws here.
            .CteRodoDataEntrega = FormatDateTime(.CteRodoDataEntrega, DateFormat.ShortDate)
            .CteRodoLotacao = 1
            .CteRodoCIOT = ""

            ' Vehicle data are parallel arrays keyed by index. Index 0 is marked P and gets no
            ' owner fields; index 1 is marked T and gets the owner block further down.
            .CteRodoVeiculoCodigo(0) = 1
            .CteRodoVeiculoRenavan(0) = "123456789"
            .CteRodoVeiculoPlaca(0) = "ABC1234"
            .CteRodoVeiculoTara(0) = 200000
            .CteRodoVeiculoCapacidadeKG(0) = 5000
            .CteRodoVeiculoCapacidadeM3(0) = 20
            .CteRodoVeiculoTipoProprietario(0) = "P"
            .CteRodoVeiculoTipoVeiculo(0) = 0
            .CteRodoVeiculoTipoRodado(0) = "00"
            .CteRodoVeiculoTipoCarroceria(0) = "00"
            .CteRodoVeiculoUF(0) = "SP"

            .CteRodoVeiculoCodigo(1) = 2
            .CteRodoVeiculoRenavan(1) = "123456789"
            .CteRodoVeiculoPlaca(1) = "ABC1234"
            .CteRodoVeiculoTara(1) = 200000
            .CteRodoVeiculoCapacidadeKG(1) = 5000
            .CteRodoVeiculoCapacidadeM3(1) = 20
            .CteRodoVeiculoTipoProprietario(1) = "T"

            .CteRodoVeiculoTipoVeiculo(1) = 0
            .CteRodoVeiculoTipoRodado(1) = "00"
            .CteRodoVeiculoTipoCarroceria(1) = "00"
            .CteRodoVeiculoUF(1) = "SP"

            ' Owner fields are set only for index 1, the vehicle whose TipoProprietario is T.
            .CteRodoVeiculoProprietarioCNPJ(1) = "12345678909"
            .CteRodoVeiculoProprietarioRNTRC(1) = "12345678"
            .CteRodoVeiculoProprietarioNome(1) = "JOAO DA SILVA"
            .CteRodoVeiculoProprietarioIE(1) = "ISENTO"
            .CteRodoVeiculoProprietarioUF(1) = "SP"
            .CteRodoVeiculoProprietarioTipo(1) = "0"

            .CteRodoVeiculoNroLacre = "123"
            .CteRodoVeiculoMotorista = "FULANO DE TAL"
            .CteRodoVeiculoMotoristaCPF = "12345678909"


            ' Called once per pass with the same cod, since cod is read once before the loop.
            cte.GerarXML(cod)

            Next
        End With

        MsgBox("XML Gerado(s)", MsgBoxStyle.Information, "Mensagem")
    End Sub

    ''' <summary>
    ''' Checks the file named in txtArquivo against the CT-e schema and shows the component's
    ''' Retorno text without changing the file.
    ''' </summary>
    Private Sub btnValidar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnValidar.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim localizacao As String
        localizacao = "C:\Program Files\Valmeno"
        ' Falls back to a folder on the system drive when the install folder is missing. HOMEDRIVE
        ' holding C: gives C:\ROTADOSISTEMA, so the schema is then read from
        ' C:\ROTADOSISTEMA\ctev2\Schemas.
        If Not IO.Directory.Exists(localizacao) Then localizacao = Environ("HOMEDRIVE") & "\ROTADOSISTEMA"
        With cte
            .ValidarXMLCte(txtArquivo.Text, localizacao & "\ctev2\Schemas\CTe_v2.00.xsd")
            txtResultado.Text = .Retorno
        End With
    End Sub

    Private Sub btnAssinar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAssinar.Click
        Dim Cert As System.Security.Cryptography.X509Certificates.X509Certificate2

        ' The certificate is chosen by the fixed string argument, not by anything on the form.
        Cert = TorteRix.CertificadoDigital.SelecionarCertificado("3E051702244BD8A6")

        ' Signs the infCte element of the file in txtArquivo. Nothing is written to txtResultado,
        ' so a successful click gives no feedback.
        Call TorteRix.CertificadoDigital.Assinar(txtArquivo.Text, Cert, "", "infCte", 28934)
    End Sub

    Private Sub btnGerarLote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGerarLote.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim localizacao As String

        localizacao = "C:\Program Files\Valmeno"

        With cte
            ' The path has no fallback check in this handler, so the lot file always goes under
            ' the fixed install folder, named by the text in txtLote.
            .GerarLoteCte("", 595, localizacao & "\ctev2\lotes\" & txtLote.Text, 1)
        End With

    End Sub

    Private Sub btnEnviarLote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnviarLote.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim localizacao As String

        localizacao = "C:\Program Files\Valmeno"

        If Not IO.Directory.Exists(localizacao) Then localizacao = Environ("HOMEDRIVE") & "\ROTADOSISTEMA"

        With cte
            ' The file is checked against the lot schema before sending, but the send below runs
            ' whatever Retorno reports. Retorno is shown only until the receipt line replaces it.
            .ValidarXMLCte(txtArquivo.Text, localizacao & "\ctev2\Schemas\enviCTe_v2.00.xsd")
            txtResultado.Text = .Retorno

            .EnviaLoteCTE(txtArquivo.Text, "SP", "PRODUCAO", "1A1C075D322378B0", 1)
            txtResultado.Text = "Recibo: " & .SefazNumeroRecibo

            ' btnEnviaMDFe also writes this box, so it holds the receipt of whichever send ran last.
            txtNumeroRecibo.Text = .SefazNumeroRecibo

        End With
    End Sub

    Private Sub btnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatus.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix

        With cte
            ' Queries service status with fixed arguments; the result is not shown anywhere on the
            ' form.
            .StatusCTe("MG", "PRODUCAO", "3E051702244BD8A6", 1)
        End With
    End Sub

    Private Sub btnRetorno_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRetorno.Click

        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim localizacao As String

        localizacao = "C:\Program Files\Valmeno"

        If Not IO.Directory.Exists(localizacao) Then localizacao = Environ("HOMEDRIVE") & "\ROTADOSISTEMA"

        With cte
            ' Depends on a receipt already in txtNumeroRecibo, written by btnEnviarLote or
            ' btnEnviaMDFe. The lot file path is fixed to 87.xml under whichever folder was chosen
            ' above.
            .ConsultarLote(localizacao & "\ctev2\lotes\87.xml", txtNumeroRecibo.Text, "SP", "HOMOLOGACAO", "4EE02FC400E7DF5C", 1, 13187, 1)
            txtResultado.Text = "Protocolo: " & .SefazNumeroProtocolo

        End With
    End Sub

    Private Sub btnConsultaCte_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConsultaCte.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix

        With cte
            ' Looks up a single document by its fixed 44-character key. No result property is read
            ' afterwards.
            .ConsultaCTE("BA", "HOMOLOGACAO", "63A7273C2356605B", "29170323876078000170570010000004001000004000", 155, 1)
        End With
    End Sub

    Private Sub btnInutilizaCte_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInutilizaCte.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix

        With cte
            ' Every argument is fixed, and nothing is displayed after the call returns.
            .InutilizaCTE(1, "SP", "HOMOLOGAÇAO", "01AF53E2212E8BDA", "29", "29", 1)
        End With
    End Sub

    Private Sub btnCancelaCte_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelaCte.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix

        With cte
            ' All arguments are fixed, including the justification text and the timestamp string,
            ' so this click always targets the same document.
            .CancelaCTE("SP", "PRODUCAO", "01AF53E2212E8BDA", "ERRRO DE DIGITACAO", "351000406930410", "11222333000181", "35161096690070001705700100006039811000603981", "2016-10-14 10:23:00.710", 1)
        End With
    End Sub

    Private Sub btnManifesto_Click(sender As System.Object, e As System.EventArgs) Handles btnManifesto.Click
        Dim MDFe As New TorteRix.ValmeNo.MDFE
        Dim cod As Integer
        ' As in btnGeraXMLs, the implicit text-to-Integer conversion throws on a blank or
        ' non-numeric code.
        cod = txtManCodigo.Text
        MDFe.GerarXML(cod)

    End Sub

    Private Sub btnAssinaManifesto_Click(sender As System.Object, e As System.EventArgs) Handles btnAssinaManifesto.Click
        Dim mdfe As New TorteRix.ValmeNo.MDFENFe

        ' Signing uses the MDFENFe class rather than MDFE. It takes the file, the certificate text
        ' and the code from the form, and signs the infMDFe element.
        mdfe.Assinar(txtArquivo.Text, txtCertificado.Text, "infMDFe", txtManCodigo.Text)
    End Sub

    Private Sub btnValida_Click(sender As System.Object, e As System.EventArgs) Handles btnValida.Click
        Dim MDFe As New TorteRix.ValmeNo.MDFE
        Dim localizacao As String
        localizacao = "C:\Program Files\Valmeno"

        With MDFe
        ' Unlike the CT-e validation, there is no fallback folder here, so the schema is read only
        ' from the fixed install path.
        .ValidarMDFe(txtArquivo.Text, localizacao & "\MDFe\Schemas\mdfe_v3.00.xsd")
            txtResultado.Text = .Retorno
        End With

    End Sub

    Private Sub btnEnviaMDFe_Click(sender As System.Object, e As System.EventArgs) Handles btnEnviaMDFe.Click
        Dim MDFe As New TorteRix.ValmeNo.MDFE

        ' The code from txtManCodigo is passed as text, and the fixed "35" is the same value that
        ' the later MDFe query and status calls pass.
        MDFe.EnviaLote(txtArquivo.Text, "35", txtCertificado.Text, txtManCodigo.Text)

        txtResultado.Text = "Recibo: " & MDFe.SefazNumeroRecibo & " " & MDFe.SefazStatus
        ' The receipt is also kept in txtRecibo, which no handler on this form reads back.
        txtRecibo.Text = MDFe.SefazNumeroRecibo
        txtNumeroRecibo.Text = MDFe.SefazNumeroRecibo

    End Sub

    Private Sub btnMDFeConsLote_Click(sender As System.Object, e As System.EventArgs) Handles btnMDFeConsLote.Click
        Dim mdfe As New TorteRix.ValmeNo.MDFE

        ' No receipt from the form is passed; the query relies only on the fixed arguments, the
        ' certificate text and the code.
        mdfe.ConsultarLote("35", "1", txtCertificado.Text, 1, 0, txtManCodigo.Text)
        txtResultado.Text = "Protocolo: " & mdfe.SefazNumeroProtocolo
    End Sub

    Private Sub btnEncerra_Click(sender As System.Object, e As System.EventArgs) Handles btnEncerra.Click
        Dim mdfe As New TorteRix.ValmeNo.MDFE

        ' Expects the protocol and key to be in the text boxes already. btnConsMDFe fills
        ' txtProtocolo, so running it first avoids retyping.
        mdfe.Encerramento(txtCertificado.Text, txtManCodigo.Text, txtProtocolo.Text, txtChaveMDFe.Text)
        txtResultado.Text = mdfe.Retorno & " Protocolo: " & mdfe.SefazNumeroProtocolo
    End Sub

    Private Sub btnCancelaMDFe_Click(sender As System.Object, e As System.EventArgs) Handles btnCancelaMDFe.Click
        Dim mdfe As New TorteRix.ValmeNo.MDFE

        ' Takes exactly the same four form inputs as Encerramento and reports the outcome the same
        ' way.
        mdfe.CancelarMDFe(txtCertificado.Text, txtManCodigo.Text, txtProtocolo.Text, txtChaveMDFe.Text)
        txtResultado.Text = mdfe.Retorno & " Protocolo: " & mdfe.SefazNumeroProtocolo
    End Sub

    Private Sub btnConsMDFe_Click(sender As System.Object, e As System.EventArgs) Handles btnConsMDFe.Click
        Dim mdfe As New TorteRix.ValmeNo.MDFE
        mdfe.ConsultaSituacao(txtChaveMDFe.Text, "35", "1", txtCertificado.Text, txtManCodigo.Text)
        txtResultado.Text = mdfe.Retorno & " Protocolo: " & mdfe.SefazNumeroProtocolo
        ' Copying the protocol here is what lets Encerramento and CancelarMDFe pick it up from
        ' txtProtocolo.
        txtProtocolo.Text = mdfe.SefazNumeroProtocolo
    End Sub

    Private Sub btnCarta_Click(sender As System.Object, e As System.EventArgs) Handles btnCarta.Click
        Dim cte As New TorteRix.ValmeNo.TorteRix

        cte.CartaCTE(33)
        ' This result reads SefazMotivo, not Retorno, so its text differs in form from the other
        ' handlers' output.
        txtResultado.Text = cte.SefazMotivo
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
