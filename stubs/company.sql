-- Stand-in company database for the DI API stand-in: the tables and columns the add-on reads.
CREATE TABLE OCRD (CardCode TEXT PRIMARY KEY, CardName TEXT, U_IXVINOR_ContratC TEXT);
CREATE TABLE OQUT (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, DocStatus TEXT DEFAULT 'O');
