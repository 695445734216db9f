-- Database della libreria: tabelle, viste e stored procedure usate da Configurazioni, Gestioni, LogFlussi e ToolbarComandi.

CREATE TABLE Configurazioni (
   CodTipo INT NOT NULL,
   Codice INT NOT NULL,
   Descrizione NVARCHAR(100) NULL,
   DescrEstesa NVARCHAR(MAX) NULL,
   Valore NVARCHAR(MAX) NULL,
   ValoreNum BIGINT NOT NULL DEFAULT 0,
   ValoreBinary VARBINARY(MAX) NULL,
   TimeStampCol ROWVERSION,
   PRIMARY KEY (CodTipo, Codice)
)
GO

CREATE TABLE Moduli (
   IDModulo INT NOT NULL PRIMARY KEY,
   Descrizione NVARCHAR(100) NOT NULL
)
GO

CREATE TABLE Gestioni (
   IDGestione INT IDENTITY(1,1) PRIMARY KEY,
   IDModulo INT NOT NULL REFERENCES Moduli (IDModulo),
   Codice INT NOT NULL UNIQUE,
   CodAbilitazione VARBINARY(256) NULL,
   Descrizione NVARCHAR(100) NOT NULL,
   Ordinamento INT NOT NULL DEFAULT 0
)
GO

CREATE VIEW viewGestioni AS
SELECT g.IDGestione, g.IDModulo, g.Codice, g.CodAbilitazione, g.Descrizione, g.Ordinamento, m.Descrizione AS DescrModulo
FROM Gestioni g LEFT JOIN Moduli m ON m.IDModulo = g.IDModulo
GO

CREATE PROCEDURE uspSetCodAbilitazioneGestine @Codice INT, @CodAbilitazione TINYINT AS
UPDATE Gestioni SET CodAbilitazione = ENCRYPTBYPASSPHRASE(CAST(@Codice AS VARCHAR(MAX)), CAST(@CodAbilitazione AS VARCHAR(1))) WHERE Codice = @Codice;
GO

CREATE TABLE PuntiVendita (
   IDPV INT NOT NULL PRIMARY KEY,
   CodPV NVARCHAR(10) NOT NULL,
   Descrizione NVARCHAR(100) NOT NULL
)
GO

CREATE TABLE LogFlussi (
   IDLogFlusso INT IDENTITY(1,1) PRIMARY KEY,
   IDPV INT NOT NULL,
   CodTipo INT NOT NULL,
   Data DATETIME NOT NULL,
   DataFlusso DATETIME NOT NULL,
   FLEsportato BIT NOT NULL DEFAULT 0
)
GO

CREATE VIEW viewLogFlussi AS
SELECT l.IDLogFlusso, l.IDPV, l.CodTipo, l.Data, l.DataFlusso, l.FLEsportato, p.CodPV, p.Descrizione AS DescrPV,
   CASE l.CodTipo WHEN -2 THEN 'NoVarArt' WHEN -3 THEN 'NoVarOff' WHEN -4 THEN 'NoOffDaAttivare' WHEN -5 THEN 'NoOffDaDisattivare'
      WHEN 0 THEN 'None' WHEN 1 THEN 'FlussoVarDaScaricare' WHEN 2 THEN 'VarArt' WHEN 3 THEN 'VarOff' WHEN 4 THEN 'OffDaAttivare'
      WHEN 5 THEN 'OffDaDisattivare' WHEN 90 THEN 'ImportVarAnag' WHEN 91 THEN 'ApplicazioneVarAnag' END AS DescrTipo
FROM LogFlussi l LEFT JOIN PuntiVendita p ON p.IDPV = l.IDPV
GO

CREATE PROCEDURE uspInsLogFlusso @IDPV INT, @CodTipo INT, @Data DATETIME, @DataFlusso DATETIME, @IDLogFlusso INT OUTPUT AS
INSERT INTO LogFlussi (IDPV, CodTipo, Data, DataFlusso) VALUES (@IDPV, @CodTipo, @Data, @DataFlusso);
SET @IDLogFlusso = SCOPE_IDENTITY();
GO

CREATE PROCEDURE uspDelLogFlusso @IDLogFlusso INT AS
DELETE FROM LogFlussi WHERE IDLogFlusso = @IDLogFlusso;
GO

CREATE TABLE TPPos_ToolbarComandi (
   IDComando INT IDENTITY(1,1) PRIMARY KEY,
   Comando NVARCHAR(255) NOT NULL,
   Parametri NVARCHAR(255) NULL,
   StileEsecuzione SMALLINT NOT NULL DEFAULT 1,
   TempoAttesa SMALLINT NOT NULL DEFAULT 0,
   Posizione TINYINT NOT NULL,
   Descrizione NVARCHAR(100) NOT NULL,
   ToolTip NVARCHAR(255) NULL,
   Icona NVARCHAR(MAX) NULL,
   FLAttivo BIT NOT NULL DEFAULT 1,
   FLAttendiTermine BIT NOT NULL DEFAULT 1,
   WaitMsg NVARCHAR(255) NULL,
   FLOnlyAdmin BIT NOT NULL DEFAULT 0,
   TimeStampCol ROWVERSION
)
GO

CREATE VIEW viewTPPos_ToolbarComandi AS
SELECT t.*, CASE t.StileEsecuzione WHEN 0 THEN 'Hide' WHEN 1 THEN 'NormalFocus' WHEN 2 THEN 'MinimizedFocus' WHEN 3 THEN 'MaximizedFocus'
   WHEN 4 THEN 'NormalNoFocus' WHEN 6 THEN 'MinimizedNoFocus' END AS DescrStileEsecuzione
FROM TPPos_ToolbarComandi t
GO

CREATE PROCEDURE uspInsTPPosToolbarComando @Comando NVARCHAR(255), @Parametri NVARCHAR(255), @StileEsecuzione SMALLINT, @TempoAttesa SMALLINT,
   @Posizione TINYINT, @Descrizione NVARCHAR(100), @ToolTip NVARCHAR(255), @Icona NVARCHAR(MAX), @FLAttivo BIT, @FLAttendiTermine BIT,
   @FLOnlyAdmin BIT, @WaitMsg NVARCHAR(255), @TimeStampCol BINARY(8) OUTPUT, @IDComando INT OUTPUT AS
INSERT INTO TPPos_ToolbarComandi (Comando, Parametri, StileEsecuzione, TempoAttesa, Posizione, Descrizione, ToolTip, Icona, FLAttivo, FLAttendiTermine, FLOnlyAdmin, WaitMsg)
VALUES (@Comando, @Parametri, @StileEsecuzione, @TempoAttesa, @Posizione, @Descrizione, @ToolTip, @Icona, @FLAttivo, @FLAttendiTermine, @FLOnlyAdmin, @WaitMsg);
SET @IDComando = SCOPE_IDENTITY();
SET @TimeStampCol = (SELECT TimeStampCol FROM TPPos_ToolbarComandi WHERE IDComando = @IDComando);
GO

CREATE PROCEDURE uspUpdTPPosToolbarComando @IDComando INT, @Comando NVARCHAR(255), @Parametri NVARCHAR(255), @StileEsecuzione SMALLINT,
   @TempoAttesa SMALLINT, @Posizione TINYINT, @Descrizione NVARCHAR(100), @ToolTip NVARCHAR(255), @Icona NVARCHAR(MAX), @FLAttivo BIT,
   @FLAttendiTermine BIT, @FLOnlyAdmin BIT, @WaitMsg NVARCHAR(255), @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT AS
UPDATE TPPos_ToolbarComandi SET Comando = @Comando, Parametri = @Parametri, StileEsecuzione = @StileEsecuzione, TempoAttesa = @TempoAttesa,
   Posizione = @Posizione, Descrizione = @Descrizione, ToolTip = @ToolTip, Icona = @Icona, FLAttivo = @FLAttivo,
   FLAttendiTermine = @FLAttendiTermine, FLOnlyAdmin = @FLOnlyAdmin, WaitMsg = @WaitMsg
WHERE IDComando = @IDComando AND TimeStampCol = @OriginalTimeStampCol;
SET @TimeStampCol = (SELECT TimeStampCol FROM TPPos_ToolbarComandi WHERE IDComando = @IDComando);
GO

CREATE PROCEDURE uspDelTPPosToolbarComando @IDComando INT, @TimeStampCol BINARY(8) AS
DELETE FROM TPPos_ToolbarComandi WHERE IDComando = @IDComando AND TimeStampCol = @TimeStampCol;
GO

CREATE PROCEDURE uspTPPosToolbarComandoCambiaPosizione @PosizionePartenza TINYINT, @PosizioneDestinazione TINYINT AS
UPDATE TPPos_ToolbarComandi SET Posizione = 0 WHERE Posizione = @PosizionePartenza;
UPDATE TPPos_ToolbarComandi SET Posizione = Posizione - 1
WHERE Posizione > @PosizionePartenza AND Posizione <= @PosizioneDestinazione AND EXISTS (SELECT 1 FROM TPPos_ToolbarComandi WHERE Posizione = 0);
UPDATE TPPos_ToolbarComandi SET Posizione = Posizione + 1
WHERE Posizione >= @PosizioneDestinazione AND Posizione < @PosizionePartenza AND EXISTS (SELECT 1 FROM TPPos_ToolbarComandi WHERE Posizione = 0);
UPDATE TPPos_ToolbarComandi SET Posizione = @PosizioneDestinazione WHERE Posizione = 0;
GO
