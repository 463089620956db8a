-- Stand-in company A: two bank registers, a closed November report and an open December report of BM,
-- a category, the contractors the import uses, an invoice of KLIENT whose attribute holds BM-P1 and
-- its cash and bank event.
INSERT INTO CDN.BnkRachunki VALUES(1, 'BANK'), (2, 'BM');
INSERT INTO CDN.BnkRaporty VALUES(1, 2, '2026-11-01', '2026-11-30', 1), (2, 2, '2026-12-01', NULL, 0);
INSERT INTO CDN.DokDefinicje VALUES(1, 'KP'), (2, 'KW');
INSERT INTO CDN.Kategorie VALUES(1, 'BM', 'Płatności internetowe');
INSERT INTO CDN.Kontrahenci(Knt_KntID, Knt_Kod, Knt_Nazwa1) VALUES(1, '!NIEOKREŚLONY!', '!NIEOKREŚLONY!'),
  (2, 'DOROZLICZENIA', 'DoRozliczenia BlueMedia'), (3, 'KLIENT', 'Klient sp. z o.o.'), (4, 'OPERATOR', 'Operator płatności');
INSERT INTO CDN.VatNag VALUES(1, 3, 'FS/1/2026');
INSERT INTO CDN.DokAtrybuty VALUES(1, 1, 'BM-P1');
INSERT INTO CDN.BnkZdarzenia VALUES(1, 2, 1, 123.45);
