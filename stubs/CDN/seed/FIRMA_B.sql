-- Stand-in company B: one bank register.
INSERT INTO CDN.BnkRachunki VALUES(1, 'BANK_B');
