-- Stand-in data (part of stubs/) for the branch catalog of the start commands: the company row
-- of the accounting program in the branch.
INSERT INTO SACONF (Descrip,NroSerial,Factor,FactorM,IdVersion,Direc1,Direc2,Email,Telef,RIF) VALUES ('SUCURSAL CENTRO','SUC-0001',1,1,1,'Av. Principal','Centro','centro@example.com','0212-0000000','J-11111111-1');
