-- Stand-in for the vendor's control databases: the two that controlesistema.xml names, each with one inactive company and no active one.
CREATE DATABASE evritor11;
CREATE DATABASE evritor12;
CREATE USER 'evritor11'@'%' IDENTIFIED BY 'CHANGE_ME', 'evritor11'@'localhost' IDENTIFIED BY 'CHANGE_ME';
CREATE USER 'evritor12'@'%' IDENTIFIED BY 'CHANGE_ME', 'evritor12'@'localhost' IDENTIFIED BY 'CHANGE_ME';
GRANT ALL ON evritor11.* TO 'evritor11'@'%', 'evritor11'@'localhost';
GRANT ALL ON evritor12.* TO 'evritor12'@'%', 'evritor12'@'localhost';
CREATE TABLE evritor11.empresa (empdes VARCHAR(100) PRIMARY KEY, ativo BOOLEAN NOT NULL, servidor VARCHAR(100), conta VARCHAR(50), banco VARCHAR(50));
CREATE TABLE evritor12.empresa LIKE evritor11.empresa;
INSERT INTO evritor11.empresa VALUES ('Empresa Inativa', FALSE, '127.0.0.1', 'cliente', 'cliente');
INSERT INTO evritor12.empresa SELECT * FROM evritor11.empresa;
