-- Test data: one document a test (D1 to D10), each with content 'original'.
INSERT INTO dbo.dokumenttyp VALUES (1, false), (2, true);
INSERT INTO dbo.dokument SELECT 'D' || n, 1, '2020-01-01' FROM generate_series(1, 10) n;
INSERT INTO dbo.dokumentinhalt SELECT dokumentid, 'original' FROM dbo.dokument;
INSERT INTO dbo.dokumentwerte SELECT 'D' || n, i, 'geaendert', '2021-01-01', 9, 1 FROM generate_series(7, 10) n, generate_series(1, 3) i;
INSERT INTO dbo.statushistory SELECT 10 * n + i, 'D' || n, i FROM generate_series(7, 10) n, generate_series(1, 3) i;
