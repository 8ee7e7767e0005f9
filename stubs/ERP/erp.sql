-- Stand-in for the ERP database of another program, which cl_AdressenSync reads through db.Fremd:
-- only the tables and columns that the library reads, for MySQL/MariaDB.

CREATE TABLE adressen (
  Adresse INT PRIMARY KEY,
  Mandant INT NULL,
  Art VARCHAR(50) NULL,
  Nummer VARCHAR(50) NULL,
  Suchbegriff VARCHAR(100) NULL,
  Anrede VARCHAR(50) NULL,
  Firma1 VARCHAR(255) NULL,
  Firma2 VARCHAR(255) NULL,
  Name VARCHAR(100) NULL,
  Vorname VARCHAR(100) NULL,
  Titel VARCHAR(50) NULL,
  Strasse VARCHAR(255) NULL,
  Land VARCHAR(50) NULL,
  Plz VARCHAR(20) NULL,
  Ort VARCHAR(100) NULL,
  `Plz-Postfach` VARCHAR(20) NULL,
  Postfach VARCHAR(50) NULL,
  Telefon VARCHAR(50) NULL,
  Telefon2 VARCHAR(50) NULL,
  Telefax VARCHAR(50) NULL,
  Handy VARCHAR(50) NULL,
  `E-Mail` VARCHAR(255) NULL,
  Internet VARCHAR(255) NULL
);

CREATE TABLE Auftrag (
  Adresse1 INT NULL,
  Art INT NULL,
  storniert TINYINT(1) NULL,
  Deaktiviert TINYINT(1) NULL,
  Start DATETIME NULL,
  Ende DATETIME NULL,
  inc_Min INT NULL
);

CREATE TABLE Ansprechpartner (
  Zaehler INT AUTO_INCREMENT PRIMARY KEY,
  Adresse INT NULL,
  Anrede VARCHAR(50) NULL,
  Vorname VARCHAR(100) NULL,
  Name VARCHAR(100) NULL,
  Telefon VARCHAR(50) NULL,
  Handy VARCHAR(50) NULL,
  EMail VARCHAR(255) NULL,
  Abteilung VARCHAR(100) NULL
);
