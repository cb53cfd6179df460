-- The program's own tables in the main (company) database: the branches (RalbeNia_Suc), the
-- activity log (RalbeNia_Log, Fecha as dd/MM/yyyy HH:mm:ss text) and the web address (RalbeNia_Conex).
CREATE TABLE RalbeNia_Suc (Id int IDENTITY(1,1) PRIMARY KEY, Sucursal varchar(100) NULL, Servidor varchar(100) NULL, BaseDatos varchar(100) NULL, Usuario varchar(100) NULL, Clave varchar(100) NULL, Activo bit NULL);
CREATE TABLE RalbeNia_Log (Id int IDENTITY(1,1) PRIMARY KEY, Descripcion varchar(500) NULL, Fecha varchar(20) NULL);
CREATE TABLE RalbeNia_Conex (Id int IDENTITY(1,1) PRIMARY KEY, url varchar(200) NULL, Activo bit NULL);
