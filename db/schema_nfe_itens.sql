-- Items of the NF-e of cNFE (one row an item, in iteCodigo order), read by NFeRoute.GerarXML.

CREATE TABLE cNFeItens (
    iteCodigo int NOT NULL PRIMARY KEY,
    nfeCodigo int NOT NULL,
    iteCodigoProduto varchar(60),
    iteDescricao varchar(120),
    iteNCM varchar(8),
    iteCFOP varchar(4),
    iteUnidade varchar(6),
    iteQuantidade numeric(15,4),
    iteValorUnitario numeric(21,10),
    iteValorTotal numeric(15,2)
);
