-- Stand-in for the ERP database that the program reaches as SQL Server: the tables, the view and
-- the routines it uses, in MariaDB, in their plainest working form. Loading it again keeps the rows.

-- ERP parameters; IdDelegacion -1 holds for every branch.
CREATE TABLE IF NOT EXISTS Lornevan_Configuracion (
    Parametro VARCHAR(50) NOT NULL,
    IdDelegacion INT NOT NULL,
    Valor VARCHAR(255),
    PRIMARY KEY (Parametro, IdDelegacion)
);

-- The modules; XMLConfiguracion lays out the module's grid, e.g.
-- <Grid><Email><Width>200</Width></Email></Grid>.
CREATE TABLE IF NOT EXISTS eFactura_Objetos_Configuracion (
    Objeto VARCHAR(50) NOT NULL PRIMARY KEY,
    Descrip VARCHAR(100) NOT NULL,
    Habilitado TINYINT(1) NOT NULL DEFAULT 1,
    XMLConfiguracion TEXT
);

-- One pending mail.
CREATE TABLE IF NOT EXISTS Envios_Mail_Pendientes (
    IdDoc INT AUTO_INCREMENT PRIMARY KEY,
    Objeto VARCHAR(50) NOT NULL,
    IdDocObjeto INT NOT NULL,
    IdDocumento INT,
    Descrip VARCHAR(255),
    EMail VARCHAR(500),
    EMail_CC VARCHAR(500),
    EMail_CCO VARCHAR(500),
    FicheroDocumento VARCHAR(500),
    FicheroEmail VARCHAR(500)
);

-- Send errors; IdDocObjeto 0 stands for the whole module, Numero counts the tries.
CREATE TABLE IF NOT EXISTS Envios_Mail_Pendientes_Errores (
    IdError INT AUTO_INCREMENT PRIMARY KEY,
    Objeto VARCHAR(50) NOT NULL,
    IdDocObjeto INT NOT NULL DEFAULT 0,
    Descrip VARCHAR(4000),
    Numero INT NOT NULL DEFAULT 1,
    Fecha_Hora DATETIME
);

-- Certificado: the common name of the linked certificate, or NULL.
CREATE TABLE IF NOT EXISTS Empresa (
    IdEmpresa INT NOT NULL PRIMARY KEY,
    Nombre VARCHAR(100) NOT NULL,
    Certificado VARCHAR(250)
);

CREATE TABLE IF NOT EXISTS Delegaciones (
    IdDelegacion INT NOT NULL PRIMARY KEY,
    IdEmpresa INT NOT NULL,
    Nombre VARCHAR(100) NOT NULL
);

CREATE OR REPLACE VIEW vEmpresa_Certificados AS
    SELECT IdEmpresa, Nombre AS Empresa, Certificado FROM Empresa;

-- The number of enabled modules; 0 fails the window's check.
CREATE OR REPLACE FUNCTION pObjetos_Envios_Electronicos_Comprobar() RETURNS INT READS SQL DATA
    RETURN (SELECT COUNT(*) FROM eFactura_Objetos_Configuracion WHERE Habilitado = 1);

-- The pending mails of one module, Objeto first.
CREATE OR REPLACE PROCEDURE peFactura_Envios(pObjeto VARCHAR(50))
    SELECT Objeto, IdDocObjeto, Descrip, EMail AS Email, EMail_CC AS CC, EMail_CCO AS CCO
    FROM Envios_Mail_Pendientes WHERE Objeto = pObjeto ORDER BY IdDocObjeto;

-- Links a certificate to a company (an empty Firma clears it); returns the companies it touched.
DELIMITER //
CREATE OR REPLACE FUNCTION pEmpresa_Firma_Configurar(pIdEmpresa INT, pFirma VARCHAR(250)) RETURNS INT MODIFIES SQL DATA
BEGIN
    UPDATE Empresa SET Certificado = NULLIF(pFirma, '') WHERE IdEmpresa = pIdEmpresa;
    RETURN (SELECT COUNT(*) FROM Empresa WHERE IdEmpresa = pIdEmpresa);
END //
DELIMITER ;
