-- Payroll tables that SepaBELDEMEX reads (only the columns it uses). The program itself creates
-- isi_SEPA_Preparar. Run once on a new database.
CREATE TABLE Empresa (Nome nvarchar(140), Morada nvarchar(70), CdPostal nvarchar(20), Localid nvarchar(30), PAISISO_3166 nvarchar(3), NumContr nvarchar(12));
CREATE TABLE Paises (Cod nvarchar(3) NOT NULL PRIMARY KEY, Descr nvarchar(50));
CREATE TABLE CodPost (Cod nvarchar(20) NOT NULL PRIMARY KEY, Descr nvarchar(50));
CREATE TABLE Func1 (NFunc nvarchar(10) NOT NULL PRIMARY KEY, Nome nvarchar(140), Morada nvarchar(70), CdPostal nvarchar(20), Pais_Residencia nvarchar(3), NFiscal nvarchar(12), CdPagam int, NIBFun nvarchar(21), NRIBAN nvarchar(34), NRSWIFT nvarchar(11), CDBANCO nvarchar(4), CDBALCAO nvarchar(4), NIB nvarchar(21));
CREATE TABLE Bancos (Cod nvarchar(4) NOT NULL PRIMARY KEY, Descr nvarchar(50));
CREATE TABLE Agencias (Banco nvarchar(4) NOT NULL, Cod nvarchar(4) NOT NULL, Agencia nvarchar(50), PRIMARY KEY (Banco, Cod));
CREATE TABLE Contas (Banco nvarchar(4) NOT NULL, Agencia nvarchar(4) NOT NULL, NIB nvarchar(21) NOT NULL, Descricao nvarchar(50), IBAN nvarchar(34), BIC_IDENTIFIER nvarchar(11), PRIMARY KEY (Banco, Agencia, NIB));
