-- Stand-in configuration database: the companies and their databases.
INSERT INTO CDN.Bazy VALUES(1, 'Firma A', 'FIRMA_A'), (2, 'Firma B', 'FIRMA_B');
