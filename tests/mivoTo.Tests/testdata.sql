-- Rows that only the tests need, loaded through SqlClient after the start data.
INSERT INTO DAT_Service_Token (UserName, Token, Expexpires) VALUES ('partner', 'expired-token', '2020-01-01 00:00:00');
-- An order from ExternData with its repair order, and one from the packing list with its service order.
INSERT INTO ExternData (Ordrenummer, Vendernr, dato, Remark, Producent, Model, Nokiaprod, Tilbehør) VALUES (1001, 'Extern', '2026-11-30 09:00:00', 'Customer says: dropped it!', 'Nokia', 'TA-1234', 'Phone', 'Charger,Case');
INSERT INTO ExternData (Ordrenummer, Vendernr, dato, Remark) VALUES (1003, 'Extern', '2017-01-01 00:00:00', 'too old');
INSERT INTO tbl_repairOrder (Ordrenummer, aftalenr, Fejlbeskrivelse, Salgsdato, ImeiInd, laasekode, SerialnrInd, Forsikring, Selvrisiko, Policenr, Forsikringselskab, EjerNavn, EjerAdresse, EjerPost, EjerBy, EjerMobil, EjerEmail, BetalingsForm, Butik, ButikAdresse, ButikPost, ButikBy, ButikEmail, ButikOrdreNummer, Levertil, LeverTilAdresse, LeverTilPost, LeverTilBy, Udførtarb, PakkenrUd, ImeiUd, Betalesaf, Totalpris)
    VALUES (1001, 'nordebex', 'Screen: cracked!', '2026-01-15 00:00:00', '350000000000001', '1234', 'SN1', 1, 500, 'POL-9', 'Tryg', 'Ann Hansen', 'Vej 1', '8000', 'Aarhus C', '20304050', 'ann@mail.example', 'G', 'Shop Aarhus', 'Gade 2', '8000', 'Aarhus C', 'shop@mail.example', 'SO-1', 'Lager Vest', 'Lagervej 9', '7100', 'Vejle', 'Replaced display', 'PN-OUT-1', '350000000000009', 'Customer', 749.5);
INSERT INTO tbl_LorvaNo_pakkeliste (Ordrenummer, ButikOrdreNummer, Levertil, dato) VALUES ('LN-77', 'BO-77', 'Ingram Micro Services GmbH', '2026-11-29 00:00:00');
INSERT INTO LorvaNo_Serivceorder (CustomerOrderNumber, CustFaultDescription, OrderDate, PurchaseDate, ImeiNumber, LOCK_CODE, ObjectName, BrandName, ModelCode, SerialNumber, OrderType, INSURANCE_CASE_NO, Address, Town, DeliveryMethod, EmailAddress, Name, PostalCode, MobilePhoneNr, FromScCode)
    VALUES ('LN-77', 'No power; (at all)', '2026-11-28 00:00:00', '2025-06-01 00:00:00', '359999999999999', '0000', 'Galaxy', 'Samsung', 'SM-1', 'SN77', 'Insurance', 'CASE-7', 'Strandvej 5', 'Vejle', '1', 'bo@mail.example', 'Bo Jensen', '7100', '40506070', 'SC100');
-- Order 5001 (internal 1001) has reached status 10 with two offers and two images; 5002 has not.
INSERT INTO tbl_oss_upload_ftp (OSSKundenr, Kundeordrenr, Ordrenummer) VALUES ('OSS0097', '5001', 1001);
INSERT INTO tbl_oss_upload_ftp (OSSKundenr, Kundeordrenr, Ordrenummer) VALUES ('OSS0097', '5002', 1002);
INSERT INTO tbl_repairOrder_status (Ordrenummer, Status, UrlsStatus, beskrivelse, status_date) VALUES (1001, 5, '20', 'Received', '2026-12-01 08:00:00');
INSERT INTO tbl_repairOrder_status (Ordrenummer, Status, UrlsStatus, beskrivelse, status_date) VALUES (1001, 10, '40', 'Offer sent', '2026-12-02 09:30:00');
INSERT INTO tbl_repairOrder_status (Ordrenummer, Status, UrlsStatus, beskrivelse, status_date) VALUES (1002, 5, '20', 'Received', '2026-12-01 08:00:00');
INSERT INTO Tilbud (OrderNr, Tilbudtekst) VALUES (1001, 'Old offer');
INSERT INTO Tilbud (OrderNr, Tilbudtekst) VALUES (1001, 'New display');
INSERT INTO Tilbud (OrderNr, Tilbudtekst) VALUES (1002, 'Not yet');
INSERT INTO Skadebilleder (Ordrenr, Guid) VALUES (1001, 'front.jpg');
INSERT INTO Skadebilleder (Ordrenr, Guid) VALUES (1001, 'back.jpg');
INSERT INTO Tbl_repairorder_lineparts (Ordrenummer, varenummer, varetekst, antal, Garanti) VALUES (1001, 'DSP-1', 'Display', 1, 1);
-- Bookings: department 1 has two at one slot and one at another inside the range, one outside it;
-- department 2 has one inside it.
INSERT INTO Booking (Afdeling, dato, tid) VALUES (1, '2026-12-10 00:00:00', '1900-01-01 09:00:00');
INSERT INTO Booking (Afdeling, dato, tid) VALUES (1, '2026-12-10 00:00:00', '1900-01-01 09:00:00');
INSERT INTO Booking (Afdeling, dato, tid) VALUES (1, '2026-12-11 00:00:00', '1900-01-01 13:00:00');
INSERT INTO Booking (Afdeling, dato, tid) VALUES (1, '2026-12-20 00:00:00', '1900-01-01 09:00:00');
INSERT INTO Booking (Afdeling, dato, tid) VALUES (2, '2026-12-10 00:00:00', '1900-01-01 09:00:00');
