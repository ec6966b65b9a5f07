-- Licence database for the SQL Server stand-in: the tables the licence check reads and writes, and
-- no licence rows, so every check is refused.
CREATE TABLE isi_Acesso (Acesso_Id int IDENTITY(1, 1) NOT NULL, Acesso_SerialNumber nvarchar(50), Acesso_Data datetime, Aplicacao_Id int, Acesso_Versao nvarchar(50));
CREATE TABLE isi_Cliente (Cliente_Id int NOT NULL PRIMARY KEY, Cliente_Nome nvarchar(100));
CREATE TABLE isi_Distribuidores (Distribuidor_Id int NOT NULL PRIMARY KEY, Distribuidor_Nome nvarchar(100));
CREATE TABLE isi_Licenca (Licenca_Id int NOT NULL, Aplicacao_Id int NOT NULL, Licenca_Senha nvarchar(50), Licenca_Versao nvarchar(20), Licenca_NPostos int, Licenca_DataValidade datetime, Licenca_Modulos nvarchar(100), Cliente_Id int, Dist_Id int, PRIMARY KEY (Licenca_Id, Aplicacao_Id));
CREATE TABLE isi_Equipamentos (Equipamento_Serial nvarchar(100), Aplicacao_Id int, Licenca_Id int, Equipamento_ProcessadorSerial nvarchar(100), Equipamento_NomeMaquina nvarchar(100))
