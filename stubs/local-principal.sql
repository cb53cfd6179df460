-- Stand-in data (part of stubs/) for the main catalog of the start commands: the company row of
-- the accounting program and the web address, pointed at the web stand-in on this machine.
INSERT INTO SACONF (Descrip,NroSerial,Factor,FactorM,IdVersion,Direc1,Direc2,Email,Telef,RIF) VALUES ('EMPRESA PRINCIPAL','PRI-0001',1,1,1,'','','','','J-00000000-0');
INSERT INTO RalbeNia_Conex (url,Activo) VALUES ('http://127.0.0.1:8080/',1);
