-- Stand-in data: the few rows a start of the service needs in its own database (RSSQL).
-- The password partner-secret, stored as "salt:hash" (PBKDF2, HMAC-SHA256, 100000 rounds), as TokenHent checks it.
INSERT INTO DAT_Service_UserName (UserName, Password) VALUES ('partner', 'mhbiCIh/ZwBtLf+mQeuhQA==:CsoqRu3LYgrbcwgYKvxUSM85nMt4lQrqnKg80Ygljzs=');
INSERT INTO GLS_Login (GLSType, UserName, Password, Contactid, Customerid) VALUES ('Hi3G', 'gls-user', 'gls-password', '208a144Ux', '2080060960');
INSERT INTO Afdeling (AfdelingsKode, AfdelingsNavn, AfdelingsAdresse, Afdelingspost, AfdelingsBy) VALUES ('1', 'Service Aarhus', 'Værkstedvej 1', '8000', 'Aarhus C');
INSERT INTO Afdeling (AfdelingsKode, AfdelingsNavn, AfdelingsAdresse, Afdelingspost, AfdelingsBy) VALUES ('2', 'Service København', 'Reparationsgade 2', '2100', 'København Ø');
INSERT INTO SSCC_nr (SSCC) VALUES (1234);
INSERT INTO Bruger (Initialer, Navn, Niveau) VALUES ('KL', 'Karen Larsen', 2);
INSERT INTO Bruger (Initialer, Navn, Niveau) VALUES ('AB', 'Anders Berg', 1);
INSERT INTO Bruger (Initialer, Navn, Niveau) VALUES ('XX', 'Tidligere ansat', 0);
