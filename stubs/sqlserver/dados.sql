-- Stand-in for SQL Server for this project's runs and tests: sample rows loaded on every start so
-- that each job of TesteComponentes and Emissor has input (codes as the forms use them).

INSERT INTO cEstado (estCodigo, estCodigoIBGE) VALUES
    ('SP', 35), ('MG', 31), ('BA', 29), ('RJ', 33), ('PR', 41);

INSERT INTO cCidade (cidCodigo, cidDescricao, cidCodIBGE, estCodigo) VALUES
    (1, 'SAO PAULO', 3550308, 'SP'),
    (2, 'MIRASSOL', 3530300, 'SP'),
    (3, 'CAMPINAS', 3509502, 'SP'),
    (4, 'BELO HORIZONTE', 3106200, 'MG'),
    (5, 'SALVADOR', 2927408, 'BA'),
    (6, 'RIO DE JANEIRO', 3304557, 'RJ'),
    (7, 'CURITIBA', 4106902, 'PR');

-- One filial for each certificate serial that the code names.
INSERT INTO cFilial (filCodigo, filSigla, filNome, filRazaoSocial, filCNPJ, filIE, filEndereco, filNumero,
    filBairro, filCEP, filTelefone, filEmail, cidCodigo, Ambiente, filAmbiente, filTPEmiss,
    filCaminhoPrincipalReg, filNumeroSerie, filFusoHorario, RNTRC, filApolice, filSeguradora, filCNPJSeguradora) VALUES
    (1, 'MIR', 'TRANSPORTES MIRASSOL', 'TRANSPORTES MIRASSOL LTDA', '11222333000181', '123.456.789.110', 'RUA DAS FLORES', '100',
     'CENTRO', '15130000', '1732421000', 'mirassol@example.com', 2, 2, 2, 1,
     'C:\Program Files\VALMENO\CTEv2', '4EE02FC400E7DF5C', '-03:00', '12345678', '1234567890', 'SEGURADORA EXEMPLO SA', '33494776001217'),
    (2, 'BHZ', 'TRANSPORTES MINAS', 'TRANSPORTES MINAS LTDA', '18472625000111', '0623079040081', 'AVENIDA AFONSO PENA', '2000',
     'FUNCIONARIOS', '30130005', '3132221000', 'bh@example.com', 4, 2, 2, 1,
     'C:\Program Files\VALMENO\CTEv2', '3E051702244BD8A6', '-03:00', '23456789', '2345678901', 'SEGURADORA EXEMPLO SA', '33494776001217'),
    (3, 'CPS', 'CAMPINAS CARGAS', 'CAMPINAS CARGAS LTDA', '69164085000140', '244.114.270.119', 'RUA BARAO DE JAGUARA', '50',
     'CENTRO', '13015000', '1932321000', 'campinas@example.com', 3, 2, 2, 1,
     'C:\Program Files\VALMENO\CTEv2', '1A1C075D322378B0', '-03:00', '34567890', '3456789012', 'SEGURADORA EXEMPLO SA', '33494776001217'),
    (4, 'SSA', 'BAHIA LOGISTICA', 'BAHIA LOGISTICA LTDA', '23876078000170', '12345678', 'AVENIDA SETE DE SETEMBRO', '700',
     'CENTRO', '40060000', '7133211000', 'salvador@example.com', 5, 2, 2, 1,
     'C:\Program Files\VALMENO\CTEv2', '63A7273C2356605B', '-03:00', '45678901', '4567890123', 'SEGURADORA EXEMPLO SA', '33494776001217'),
    (5, 'SPO', 'PAULISTA EXPRESS', 'PAULISTA EXPRESS LTDA', '96690070001755', '110.042.490.114', 'AVENIDA PAULISTA', '1000',
     'BELA VISTA', '01310100', '1132511000', 'saopaulo@example.com', 1, 2, 2, 1,
     'C:\Program Files\VALMENO\CTEv2', '01AF53E2212E8BDA', '-03:00', '56789012', '5678901234', 'SEGURADORA EXEMPLO SA', '33494776001217');

-- CT-e: 14571 and 49 (Gera XMLs), 28934 (Assinar; lot 595 of filial 1), 155 (ConsultaCTe), 3.
INSERT INTO cConhecimento (ctrCodigo, filCodigo, cteChave, LoteNumero, ctrSituacao, ctrPeso, ctrQtd, ctrValorNf, ctrTotalFrete, ctrAverbacao) VALUES
    (14571, 1, '35170811222333000181570010000145711000145710', 595, '1', 1500.500, 20, 35000.00, 1250.00, '00012345678901234567890'),
    (49, 1, '35170811222333000181570010000000491000000496', 595, '1', 820.000, 10, 12000.00, 480.00, NULL),
    (28934, 1, '35161211222333000181570010000289341000289347', 595, '1', 300.250, 5, 4500.00, 210.00, NULL),
    (3, 1, '35161211222333000181570010000000031000000038', 87, '8', 100.000, 1, 1000.00, 90.00, NULL),
    (155, 4, '29170323876078000170570010000004001000004000', 13187, '1', 640.000, 8, 9800.00, 530.00, NULL);

INSERT INTO dConhecimentoNota (notCodigo, ctrCodigo, notTipo, notChaveAcesso, notSerie, notNumero, notEmissao, notValor, notPeso) VALUES
    (1, 14571, 'NF-E', '35130669164085000140550010000022901285608146', '1', '2290', '2017-08-01', 20000.00, 900.000),
    (2, 14571, 'NF-E', '35170869164085000140550010000070011000070017', '1', '7001', '2017-08-02', 15000.00, 600.500),
    (3, 14571, 'NF', NULL, '1', '45871', '2017-08-03 10:00', 3500.00, 120.250),
    (4, 14571, 'DECLARACAO', NULL, NULL, '889', '2017-08-03', 800.00, NULL),
    (5, 14571, 'OUTROS', NULL, NULL, 'ROMANEIO 12', '2017-08-04', 150.00, NULL),
    (6, 14571, 'CT-E', '35161211222333000181570010000000031000000038', NULL, '3', '2016-12-10', 90.00, NULL),
    (7, 14571, 'CT-E COMPLEMENTO', '35161211222333000181570010000289341000289347', NULL, '28934', '2016-12-12', 210.00, NULL),
    (8, 49, 'NF-E', '31170818472625000111550010000070021000070027', '1', '7002', '2017-08-05', 12000.00, 820.000),
    (9, 49, 'CT-E Anulação', '35161211222333000181570010000000031000000038', NULL, '3', '2016-12-10', 90.00, NULL),
    (10, 155, 'NF-E', '35130669164085000140550010000022901285608146', '1', '2290', '2017-03-01', 9800.00, 640.000);

-- CC-e 33 (Carta) of CT-e 14571.
INSERT INTO pCartaCorrecaoGrupo (id, GrupoInterno) VALUES (1, 'ide'), (2, 'compl'), (3, 'rem');
INSERT INTO pCartaCorrecaoCampo (ID, IDGrupo, CampoInterno) VALUES (1, 1, 'natOp'), (2, 2, 'xObs'), (3, 3, 'xNome');
INSERT INTO cCartaCorrecao (carCodigo, ctrCodigo, seq, Transmitida) VALUES (33, 14571, 1, 0);
INSERT INTO cCartaCorrecaoCampos (carCodigo, idCampo, Valor) VALUES
    (33, 1, 'PREST SERV TRANSP ESTAB COML NO ESTADO'),
    (33, 2, 'ENTREGA NO PERIODO DA MANHA');

-- Inutilização of CT-e numbers 29 to 29 of filial 1 (InutilizaCTe).
INSERT INTO cInutilizarCTe (inuCodigo, filCodigo, inuInicio, inuFim, inuJustificativa, inuAutorizado) VALUES
    (1, 1, 29, 29, 'NUMERACAO PULADA POR FALHA NO SISTEMA', 0);

-- MDF-e 3354 (Gera MDFe ... Consulta) of filial 1: Mirassol (SP) to Belo Horizonte (MG) through RJ.
INSERT INTO cVeiculo (veiCodigo, veiPlaca, vRenavan, veiTara, veiPeso, veiPesoM3, veiTipo, veiRNTRC, tpvCodigo, tprCodigo,
    tpcCodigo, cidCodigo, veiProprietario, veiCNPJ, veiCPF, veiIE, cidCodigoprop) VALUES
    (1, 'ABC1234', '00123456789', 8000, 15000, 60, 1, '12345678', 0, 3, 0, 2, NULL, NULL, NULL, NULL, NULL),
    (2, 'DEF5678', '00987654321', 6500, 25000, 90, 0, '87654321', 1, 0, 2, 2, 'JOAO DA SILVA', '12345678909', '12345678909', 'ISENTO', 2);
INSERT INTO cMotorista (motCodigo, motNome, motCPF) VALUES (1, 'FULANO DE TAL', '12345678909');
INSERT INTO cRotaUF (rotCodigo, UF) VALUES (1, 'RJ');
INSERT INTO cManifesto (manCodigo, filCodigo, manNumeroMDFE, manEmissao, manDataSaida, manCidadeOrigem, manCidadeDestino,
    veiCodigo, veiCodigoCarreta, veiCodigoCarreta2, motCodigo, rotCodigo, manObservacoes, StatusMDFE) VALUES
    (3354, 1, 30, '2017-08-10 08:00', '2017-08-10 09:00', 2, 4, 1, 2, NULL, 1, 1, 'CARGA PALETIZADA', 0);
INSERT INTO dManifestoCTE (manCodigo, cteCodigo) VALUES (3354, 14571), (3354, 49);

-- NF-e of Emissor: 1 waiting for a number, 2 authorised (with a CC-e), 3 cancelled, 4 rejected.
INSERT INTO cCliente (cliCodigo, cliRazaoSocial, cliCnpjcpf) VALUES
    (1, 'COMERCIO DE CEREAIS BOA SAFRA LTDA', '69164085000140'),
    (2, 'MARIA APARECIDA DOS SANTOS', '12345678909');
INSERT INTO cNFeNatureza (natCodigo, natDescricao) VALUES (1, 'VENDA DE MERCADORIA'), (2, 'REMESSA PARA CONSERTO');
INSERT INTO cNFE (nfeCodigo, filCodigo, cliCodigo, natCodigo, nfeNumero, nfeStatus, nfeChave, nfeProtocolo, nfeDataCadastro,
    nfeDataEmissao, nfeDataSaida, nfeCPF, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF) VALUES
    (1, 1, 1, 1, 0, 0, NULL, NULL, getdate(), getdate(), getdate(), '69164085000140', 'RUA BARAO DE JAGUARA', '50', 'CAMPINAS', 'SP'),
    (2, 1, 2, 1, 1520, 1, '35261211222333000181550010000015201000015209', '135260000001520', getdate(), getdate(), getdate(),
     '12345678909', 'RUA DAS PALMEIRAS', '12', 'MIRASSOL', 'SP'),
    (3, 1, 1, 2, 1521, 3, '35261211222333000181550010000015211000015214', '135260000001521', getdate(), getdate(), getdate(),
     '69164085000140', 'RUA BARAO DE JAGUARA', '50', 'CAMPINAS', 'SP'),
    (4, 3, 2, 1, 88, 4, NULL, NULL, getdate(), getdate(), getdate(), '12345678909', 'RUA DAS PALMEIRAS', '12', 'MIRASSOL', 'SP');
INSERT INTO cCartaCorrecaoNFe (carCodigo, nfeCodigo, Seq, Data, Valor, transmitida) VALUES
    (1, 2, 1, getdate(), 'ONDE SE LE RUA DAS PALMEIRAS 12 LEIA-SE RUA DAS PALMEIRAS 21', 0);
INSERT INTO cInutilizar (inuCodigo, filCodigo, inuInicio, inuFim, inuData, inuJustificativa, inuAutorizado) VALUES
    (1, 1, 1530, 1535, getdate(), 'NUMERACAO PULADA POR FALHA NO SISTEMA', 0),
    (2, 3, 90, 95, getdate() - 3, 'FORMULARIOS DANIFICADOS NA IMPRESSORA', 0);
