-- Database of the programs (SQL Server): one table for each table that the SQL of the code names,
-- with the columns it reads and writes.

CREATE TABLE cEstado (
    estCodigo char(2) NOT NULL PRIMARY KEY,
    estCodigoIBGE int NOT NULL
);

CREATE TABLE cCidade (
    cidCodigo int NOT NULL PRIMARY KEY,
    cidDescricao varchar(60) NOT NULL,
    cidCodIBGE int,
    estCodigo char(2) NOT NULL
);

CREATE TABLE cFilial (
    filCodigo int NOT NULL PRIMARY KEY,
    filSigla varchar(20),
    filNome varchar(60),
    filRazaoSocial varchar(60),
    filCNPJ varchar(14),
    filIE varchar(20),
    filEndereco varchar(60),
    filNumero varchar(10),
    filBairro varchar(60),
    filCEP varchar(8),
    filTelefone varchar(14),
    filEmail varchar(60),
    cidCodigo int,
    Ambiente int,
    filAmbiente int,
    filTPEmiss int,
    filCaminhoPrincipalReg varchar(200),
    filNumeroSerie varchar(40),
    filFusoHorario varchar(6),
    RNTRC varchar(8),
    filApolice varchar(20),
    filSeguradora varchar(60),
    filCNPJSeguradora varchar(14)
);

CREATE TABLE cConhecimento (
    ctrCodigo int NOT NULL PRIMARY KEY,
    filCodigo int,
    cteChave varchar(44),
    LoteNumero int,
    ctrSituacao char(1),
    ctrPeso numeric(15,3),
    ctrQtd int,
    ctrValorNf numeric(15,2),
    ctrTotalFrete numeric(15,2),
    ctrAverbacao varchar(40),
    xmlgerado text,
    XMLAssinado text,
    xml text,
    XMLProtocolado text,
    XMLRetornoProtocolo text,
    XMLRetornoProtocoloCancelamento text,
    XMLCancelamentoProtocolado text
);

CREATE TABLE dConhecimentoNota (
    notCodigo int NOT NULL PRIMARY KEY,
    ctrCodigo int NOT NULL,
    notTipo varchar(20),
    notChaveAcesso varchar(44),
    notSerie varchar(3),
    notNumero varchar(20),
    notEmissao datetime,
    notValor numeric(15,2),
    notPeso numeric(15,3)
);

CREATE TABLE cCartaCorrecao (
    carCodigo int NOT NULL PRIMARY KEY,
    ctrCodigo int NOT NULL,
    seq int,
    Transmitida bit,
    Protocolo varchar(15),
    DataAutorizacao datetime,
    xmlretorno text
);

CREATE TABLE pCartaCorrecaoGrupo (
    id int NOT NULL PRIMARY KEY,
    GrupoInterno varchar(20)
);

CREATE TABLE pCartaCorrecaoCampo (
    ID int NOT NULL PRIMARY KEY,
    IDGrupo int NOT NULL,
    CampoInterno varchar(20)
);

CREATE TABLE cCartaCorrecaoCampos (
    carCodigo int NOT NULL,
    idCampo int NOT NULL,
    Valor varchar(500)
);

CREATE TABLE cInutilizarCTe (
    inuCodigo int NOT NULL PRIMARY KEY,
    filCodigo int NOT NULL,
    inuInicio int,
    inuFim int,
    inuJustificativa varchar(255),
    inuAutorizado bit,
    inuProtocolo varchar(15),
    inuRecibo varchar(30),
    msgRetorno varchar(255),
    inuXmlAutorizado text
);

CREATE TABLE cVeiculo (
    veiCodigo int NOT NULL PRIMARY KEY,
    veiPlaca varchar(7),
    vRenavan varchar(11),
    veiTara int,
    veiPeso int,
    veiPesoM3 int,
    veiTipo int,
    veiRNTRC varchar(8),
    tpvCodigo int,
    tprCodigo int,
    tpcCodigo int,
    cidCodigo int,
    veiProprietario varchar(60),
    veiCNPJ varchar(14),
    veiCPF varchar(11),
    veiIE varchar(20),
    cidCodigoprop int
);

CREATE TABLE cMotorista (
    motCodigo int NOT NULL PRIMARY KEY,
    motNome varchar(60),
    motCPF varchar(11)
);

CREATE TABLE cRotaUF (
    rotCodigo int NOT NULL,
    UF char(2) NOT NULL
);

CREATE TABLE cManifesto (
    manCodigo int NOT NULL PRIMARY KEY,
    filCodigo int NOT NULL,
    manNumeroMDFE int,
    manEmissao datetime,
    manDataSaida datetime,
    manCidadeOrigem int,
    manCidadeDestino int,
    veiCodigo int,
    veiCodigoCarreta int,
    veiCodigoCarreta2 int,
    motCodigo int,
    rotCodigo int,
    manObservacoes varchar(2000),
    chaveMDFe varchar(44),
    StatusMDFE int,
    NRecibo varchar(15),
    NProtocolo varchar(15),
    MDFeDataAutorizacao datetime,
    xmlgerado text,
    XMLAssinado text,
    XMLAutorizado text
);

CREATE TABLE dManifestoCTE (
    manCodigo int NOT NULL,
    cteCodigo int NOT NULL
);

CREATE TABLE cManifestoNFe (
    manCodigo int NOT NULL PRIMARY KEY,
    filCodigo int NOT NULL,
    manNumeroMDFE int,
    manEmissao datetime,
    manDataSaida datetime,
    manCidadeOrigem int,
    manCidadeDestino int,
    veiCodigo int,
    veiCodigoCarreta int,
    veiCodigoCarreta2 int,
    motCodigo int,
    rotCodigo int,
    manObservacoes varchar(2000),
    chaveMDFe varchar(44),
    StatusMDFE int,
    NRecibo varchar(15),
    NProtocolo varchar(15),
    xmlgerado text,
    XMLAssinado text,
    XMLAutorizado text
);

CREATE TABLE cNFeNotaEntrada (
    notCodigo int NOT NULL PRIMARY KEY,
    manCodigo int NOT NULL,
    notChaveAcesso varchar(44),
    total_Peso numeric(15,3),
    Total_Vol int,
    Total_VNF numeric(15,2)
);

CREATE TABLE cCliente (
    cliCodigo int NOT NULL PRIMARY KEY,
    cliRazaoSocial varchar(60),
    cliCnpjcpf varchar(14)
);

CREATE TABLE cNFeNatureza (
    natCodigo int NOT NULL PRIMARY KEY,
    natDescricao varchar(60)
);

CREATE TABLE cNFE (
    nfeCodigo int NOT NULL PRIMARY KEY,
    filCodigo int NOT NULL,
    cliCodigo int NOT NULL,
    natCodigo int NOT NULL,
    nfeNumero int,
    nfeStatus int,
    nfeChave varchar(44),
    nfeProtocolo varchar(15),
    nfeDataCadastro datetime,
    nfeDataEmissao datetime,
    nfeDataSaida datetime,
    nfeCPF varchar(14),
    nfeEndereco varchar(60),
    nfeEnderecoNumero varchar(10),
    nfeCidade varchar(60),
    SiglaUF char(2),
    nfeJustificativa varchar(255),
    msgRetorno varchar(1000)
);

CREATE TABLE cCartaCorrecaoNFe (
    carCodigo int NOT NULL PRIMARY KEY,
    nfeCodigo int NOT NULL,
    Seq int,
    Data datetime,
    Valor varchar(1000),
    transmitida bit,
    DataAutorizacao datetime,
    Protocolo varchar(15),
    Retorno varchar(1000)
);

CREATE TABLE cInutilizar (
    inuCodigo int NOT NULL PRIMARY KEY,
    filCodigo int NOT NULL,
    inuInicio int,
    inuFim int,
    inuData datetime,
    inuJustificativa varchar(255),
    inuAutorizado bit,
    inuProtocolo varchar(15),
    inuRecibo varchar(30),
    msgRetorno varchar(1000)
);
