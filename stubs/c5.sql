-- Stand-in for the C5 ERP's database (connection string C5): its customer table, with a few shops.
CREATE TABLE CUSTTABLE (
    OSSNUMBER NVARCHAR(20) PRIMARY KEY,
    NAME NVARCHAR(100), ADDRESS1 NVARCHAR(255), ZIPCITY NVARCHAR(100), EMAIL NVARCHAR(100)
);
INSERT INTO CUSTTABLE (OSSNUMBER, NAME, ADDRESS1, ZIPCITY, EMAIL) VALUES ('SC100', 'Mobilbutikken Vejle', 'Torvet 3', '7100 Vejle', 'vejle@shop.example');
INSERT INTO CUSTTABLE (OSSNUMBER, NAME, ADDRESS1, ZIPCITY, EMAIL) VALUES ('SC200', 'Telehuset Odense', 'Vestergade 10', '5000 Odense C', 'odense@shop.example');
