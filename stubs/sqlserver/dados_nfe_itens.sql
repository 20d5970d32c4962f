-- Stand-in for SQL Server: sample items of the sample invoices of cNFE.

INSERT INTO cNFeItens (iteCodigo, nfeCodigo, iteCodigoProduto, iteDescricao, iteNCM, iteCFOP, iteUnidade,
    iteQuantidade, iteValorUnitario, iteValorTotal) VALUES
    (1, 1, '1001', 'ARROZ TIPO 1 PACOTE 5 KG', '10063021', '5102', 'UN', 10, 22.50, 225.00),
    (2, 1, '1002', 'FEIJAO CARIOCA PACOTE 1 KG', '07133319', '5102', 'UN', 20, 8.90, 178.00),
    (3, 2, '1001', 'ARROZ TIPO 1 PACOTE 5 KG', '10063021', '5102', 'UN', 2, 22.50, 45.00),
    (4, 3, '2001', 'BALANCA DIGITAL 30 KG', '84238190', '5915', 'UN', 1, 350.00, 350.00),
    (5, 4, '1002', 'FEIJAO CARIOCA PACOTE 1 KG', '07133319', '5102', 'UN', 5, 8.90, 44.50);

-- The rejected invoice (code 4) carries an empty key and protocol: the look-up by number
-- (Form1.MostraClienteNFe) reads both with CStr, which a NULL stops.
UPDATE cNFE SET nfeChave = '', nfeProtocolo = '' WHERE nfeCodigo = 4;

-- A letter for the invoice that the program sends first (code 1), so that its CC-e can be sent in the
-- same run.
INSERT INTO cCartaCorrecaoNFe (carCodigo, nfeCodigo, Seq, Data, Valor, transmitida) VALUES
    (2, 1, 1, getdate(), 'ONDE SE LE RUA BARAO DE JAGUARA 50 LEIA-SE RUA BARAO DE JAGUARA 500', 0);
