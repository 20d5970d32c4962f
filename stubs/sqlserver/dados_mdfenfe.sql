-- Stand-in for SQL Server: sample rows of the MDF-e of NF-e (MDFENFe) for the example
-- program examples/ExemploMDFeNFe and tests/Exemplo.vb, loaded after dados.sql (its filiais,
-- cities, states, vehicles, driver and route by their codes).
-- Manifests of filial 1: Mirassol (SP) to Belo Horizonte (MG) through RJ. 701 (closed) and 703
-- (closed by codes) with tractor 1 and trailer 2, 702 (cancelled) with tractor 1 alone.
INSERT INTO cManifestoNFe (manCodigo, filCodigo, manNumeroMDFE, manEmissao, manDataSaida, manCidadeOrigem, manCidadeDestino,
    veiCodigo, veiCodigoCarreta, veiCodigoCarreta2, motCodigo, rotCodigo, manObservacoes, StatusMDFE) VALUES
    (701, 1, 701, getdate(), getdate(), 2, 4, 1, 2, NULL, 1, 1, 'CARGA DE NOTAS DE ENTRADA', 0),
    (702, 1, 702, getdate(), getdate(), 2, 4, 1, NULL, NULL, 1, 1, NULL, 0),
    (703, 1, 703, getdate(), getdate(), 2, 4, 1, 2, NULL, 1, 1, NULL, 0);

-- The NF-e each manifest carries (keys with their check digit).
INSERT INTO cNFeNotaEntrada (notCodigo, manCodigo, notChaveAcesso, total_Peso, Total_Vol, Total_VNF) VALUES
    (7011, 701, '35261269164085000140550010000041011000041016', 1200.500, 30, 18500.00),
    (7012, 701, '35261269164085000140550010000041021000041021', 350.250, 8, 4230.90),
    (7021, 702, '35261296690070001755550010000042011000042012', 900.000, 12, 9900.00),
    (7031, 703, '35261296690070001755550010000043011000043014', 480.000, 6, 5100.00);
