-- Rows that only the tests need, loaded through SqlClient after the start data.
INSERT INTO DAT_Service_Token (UserName, Token, Expexpires) VALUES ('partner', 'expired-token', '2020-01-01 00:00:00');
