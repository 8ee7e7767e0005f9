-- Schema of the ticket database for MySQL/MariaDB: every table and column that the library reads
-- or writes. Load it into an empty database (scripts/db-up.sh does).

CREATE TABLE ticket (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketNr INT NULL,
  Datum DATETIME NULL,
  LDatum DATETIME NULL,
  LastUpdate DATETIME NULL,
  Adresse INT NULL,
  Mitarbeiter INT NULL,
  Ersteller INT NULL,
  Bezeichnung VARCHAR(255) NULL,
  Art INT NULL,
  Status INT NULL,
  Status_ID INT NULL,
  Prioritaet VARCHAR(100) NULL,
  Sichtbar TINYINT(1) NULL,
  Abgeschlossen TINYINT(1) NULL
);

CREATE TABLE tickets (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TICKETID INT NULL,
  Nr INT NULL,
  Typ INT NULL,
  Kontaktart INT NULL,
  Adresse INT NULL,
  Ansprechpartner INT NULL,
  Bearbeiter INT NULL,
  Bezeichnung VARCHAR(255) NULL,
  Status INT NULL,
  Berechnen INT NULL,
  Berechnen_prozent INT NULL,
  Email_empfaenger VARCHAR(1000) NULL,
  Email_CC VARCHAR(1000) NULL,
  LastUpdate DATETIME NULL,
  Erinnerung DATETIME NULL,
  Ticket LONGTEXT NULL,
  Ticket_text LONGTEXT NULL,
  Bemerkung LONGTEXT NULL,
  Bemerkung_text LONGTEXT NULL
);

CREATE TABLE adressen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Fremd_ID INT NULL,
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
  Plz_Postfach VARCHAR(20) NULL,
  Postfach VARCHAR(50) NULL,
  Telefon VARCHAR(50) NULL,
  Telefon2 VARCHAR(50) NULL,
  Telefax VARCHAR(50) NULL,
  Handy VARCHAR(50) NULL,
  EMail VARCHAR(255) NULL,
  Internet VARCHAR(255) NULL,
  WavMinuten INT NULL
);

CREATE TABLE mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Vorname VARCHAR(100) NULL,
  Name VARCHAR(100) NULL,
  Anmeldename VARCHAR(100) NULL,
  Passwort VARCHAR(100) NULL
);

CREATE TABLE ansprechpartner (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Fremd_ID INT NULL,
  Adresse INT NULL,
  Anrede VARCHAR(50) NULL,
  Vorname VARCHAR(100) NULL,
  Name VARCHAR(100) NULL,
  Telefon VARCHAR(50) NULL,
  Handy VARCHAR(50) NULL,
  EMail VARCHAR(255) NULL,
  Abteilung VARCHAR(100) NULL
);

CREATE TABLE Ticket_Art (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Bezeichnung VARCHAR(100) NULL,
  Intervall INT NULL
);

CREATE TABLE Ticket_Status (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Sort INT NULL,
  Geloescht TINYINT(1) NULL,
  Abgeschlossen TINYINT(1) NULL,
  Rueckmeldung TINYINT(1) NULL
);

CREATE TABLE ticket_bearbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Ticket INT NULL,
  Tickets INT NULL,
  Mitarbeiter INT NULL,
  Gruppe INT NULL
);

CREATE TABLE gruppen_mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Gruppe INT NULL,
  Mitarbeiter INT NULL
);

CREATE TABLE TicketTexte (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketID INT NULL,
  TicketsID INT NULL,
  Mitarbeiter INT NULL,
  Datum DATETIME NULL,
  PlainText LONGTEXT NULL,
  RtfText LONGTEXT NULL,
  Uebernommen INT NULL,
  Art INT NULL,
  VonAdresse INT NULL,
  Von VARCHAR(255) NULL,
  Mail TINYINT(1) NULL,
  MailID INT NULL,
  Anhang INT NULL,
  Taetigkeit INT NULL,
  Geloescht TINYINT(1) NULL
);

CREATE TABLE Ticket_Anhaenge (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Ticket_ID INT NULL,
  Tickets_ID INT NULL,
  Bezeichnung VARCHAR(100) NULL,
  Identifikation VARCHAR(1000) NULL,
  Beschreibung VARCHAR(1000) NULL
);

CREATE TABLE Taetigkeiten (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketsID INT NULL,
  Bezeichnung VARCHAR(255) NULL,
  Abgeschlossen TINYINT(1) NULL,
  Sort INT NULL
);

CREATE TABLE ticket_zeiten (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Ticket_ID INT NULL,
  Tickets_ID INT NULL,
  Taetigkeit_ID INT NULL,
  Telefon_log INT NULL,
  Adresse INT NULL,
  Mitarbeiter INT NULL,
  Datum_von DATETIME NULL,
  Datum_bis DATETIME NULL,
  Berechnet INT NULL,
  CustomInterval INT NULL,
  TicketArt INT NULL
);

CREATE TABLE Telefon_log (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Adresse INT NULL
);

CREATE TABLE Regeln (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  NameIntern VARCHAR(100) NULL,
  Aktiviert TINYINT(1) NULL
);

CREATE TABLE GeoeffneteTickets (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  MitarbeiterID INT NULL,
  TicketID INT NULL,
  Datum DATETIME NULL
);

CREATE TABLE log (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Art INT NULL,
  Beschreibung VARCHAR(1000) NULL,
  Datum DATETIME NULL,
  Angemeldet VARCHAR(255) NULL,
  Mitarbeiter INT NULL,
  TicketID INT NULL,
  TicketsID INT NULL
);

CREATE TABLE Log_Mitarbeiter (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Log_ID INT NULL,
  Mitarbeiter INT NULL,
  Gesehen TINYINT(1) NULL,
  Gruppe TINYINT(1) NULL,
  Geoeffnet TINYINT(1) NULL
);

CREATE TABLE Chat (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  TicketsID INT NULL,
  von_Mitarbeiter INT NULL,
  Datum DATETIME NULL,
  nachricht_rtf LONGTEXT NULL,
  nachricht_txt LONGTEXT NULL,
  Uebernommen TINYINT(1) NULL
);

CREATE TABLE VerbindungenOrdner (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  AdresseID INT NULL,
  ParentID INT NULL,
  Bezeichnung VARCHAR(255) NULL
);

CREATE TABLE Verbindungen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  OrdnerID INT NULL,
  Bezeichnung VARCHAR(255) NULL,
  Inhalt LONGTEXT NULL
);
