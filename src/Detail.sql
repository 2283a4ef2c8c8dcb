-- Schema of the database Detail: the tables that dcSplioDataContext maps, and its routines.
CREATE TABLE dbo.CarteFidel (
    [id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [numInterne] VARCHAR(50) NULL,
    [idMag] INT NOT NULL DEFAULT 0,
    [intitule] SMALLINT NOT NULL DEFAULT 0,
    [nom] VARCHAR(20) NULL,
    [prenom] VARCHAR(20) NULL,
    [email] VARCHAR(250) NULL,
    [mobile] VARCHAR(15) NULL,
    [mobileNorm] VARCHAR(15) NULL,
    [adr] VARCHAR(50) NULL,
    [adr2] VARCHAR(50) NULL,
    [cp] VARCHAR(10) NULL,
    [ville] VARCHAR(20) NULL,
    [pays] VARCHAR(20) NULL,
    [moisNaiss] SMALLINT NULL,
    [anneeNaiss] SMALLINT NULL,
    [dateCreation] DATETIME NOT NULL DEFAULT (GETDATE()),
    [dateModif] DATETIME NOT NULL DEFAULT (GETDATE()),
    [observations] VARCHAR(500) NULL,
    [provenance] VARCHAR(50) NULL,
    [nbrPassages] INT NOT NULL DEFAULT 0,
    [nbrArticles] INT NOT NULL DEFAULT 0,
    [totMontant] DECIMAL(19,2) NOT NULL DEFAULT 0,
    [isOptOut] BIT NOT NULL DEFAULT 0,
    [isMailOptOut] BIT NOT NULL DEFAULT 0,
    [dateModifOptOutMail] DATETIME NULL,
    [dateModifOptOutSMS] DATETIME NULL,
    [enceinte] BIT NOT NULL DEFAULT 0,
    [dateAccouchement] DATETIME NULL
);
CREATE TABLE dbo.CarteFidelEnfant (
    [id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [idFidel] INT NOT NULL,
    [genre] INT NOT NULL DEFAULT 0,
    [prenom] VARCHAR(50) NULL,
    [dateNaissance] VARCHAR(20) NULL,
    [lienParente] INT NOT NULL DEFAULT 0
);
CREATE TABLE dbo.CarteFidelDetail (
    [id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [idCarteFidel] INT NOT NULL
);
CREATE TABLE dbo.FournMag (
    [id] INT NOT NULL PRIMARY KEY,
    [type] SMALLINT NOT NULL DEFAULT 0,
    [raison_sociale] VARCHAR(50) NULL,
    [adresse] VARCHAR(50) NULL,
    [adresse2] VARCHAR(50) NULL,
    [code_postal] VARCHAR(10) NULL,
    [ville] VARCHAR(50) NULL,
    [pays] VARCHAR(20) NULL
);
CREATE TABLE dbo.Poste (
    [id] INT NOT NULL PRIMARY KEY,
    [idMag] INT NOT NULL,
    [isClosed] BIT NOT NULL DEFAULT 0
);
CREATE TABLE dbo.Caisse (
    [id] INT NOT NULL PRIMARY KEY,
    [idMag] INT NOT NULL,
    [date] DATETIME NOT NULL,
    [closed] BIT NOT NULL DEFAULT 0
);
CREATE TABLE dbo.Vendeur (
    [id] INT NOT NULL PRIMARY KEY,
    [nom] VARCHAR(20) NULL,
    [prenom] VARCHAR(20) NULL
);
CREATE TABLE dbo.Ticket (
    [id] INT NOT NULL PRIMARY KEY,
    [idCaisse] INT NOT NULL,
    [idVendeur] INT NOT NULL DEFAULT 0,
    [idFidel] INT NOT NULL DEFAULT 0,
    [optionTicket] INT NOT NULL DEFAULT 0,
    [heure] DATETIME NOT NULL,
    [montant] DECIMAL(19,2) NOT NULL DEFAULT 0
);
CREATE TABLE dbo.TicketLigne (
    [id] INT NOT NULL PRIMARY KEY,
    [idTicket] INT NOT NULL,
    [idArticle] BIGINT NOT NULL,
    [qte] INT NOT NULL DEFAULT 1,
    [pVente] DECIMAL(19,2) NOT NULL DEFAULT 0,
    [remise] DECIMAL(19,2) NULL,
    [TVA] DECIMAL(19,2) NOT NULL DEFAULT 0
);
CREATE TABLE dbo.Article (
    [id] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [idMod] INT NOT NULL,
    [idCoul] INT NOT NULL DEFAULT 0,
    [idTail] INT NOT NULL DEFAULT 0,
    [idLong] INT NULL,
    [dernierPA] DECIMAL(19,2) NOT NULL DEFAULT 0,
    [codeB_EAN] VARCHAR(15) NULL,
    [visible] BIT NULL
);
CREATE TABLE dbo.StockMag (
    [id] INT NOT NULL PRIMARY KEY,
    [idArt] BIGINT NOT NULL
);
CREATE TABLE dbo.Model (
    [id] INT NOT NULL PRIMARY KEY,
    [nom] VARCHAR(50) NULL,
    [marque] VARCHAR(50) NULL,
    [description] VARCHAR(250) NULL,
    [pVente] DECIMAL(19,2) NOT NULL DEFAULT 0,
    [idCat] INT NOT NULL,
    [idSousCat] INT NOT NULL
);
CREATE TABLE dbo.couleur ([id] INT NOT NULL PRIMARY KEY);
CREATE TABLE dbo.Taille ([id] INT NOT NULL PRIMARY KEY);
CREATE TABLE dbo.Categorie ([id] INT NOT NULL PRIMARY KEY, [nom] VARCHAR(50) NULL);
CREATE TABLE dbo.SousCategorie ([id] INT NOT NULL PRIMARY KEY, [nom] VARCHAR(50) NULL);
CREATE TABLE dbo.Critere ([id] INT NOT NULL PRIMARY KEY, [nom] VARCHAR(50) NULL);
CREATE TABLE dbo.Mod_Crit ([idMod] INT NOT NULL, [idCrit] INT NOT NULL, PRIMARY KEY ([idMod], [idCrit]));
CREATE TABLE dbo.TypeRemise ([id] INT NOT NULL PRIMARY KEY);
CREATE TABLE dbo.Version ([id] INT NOT NULL PRIMARY KEY);
GO

-- Adds a card unless one has the same non-empty numInterne; @id is the card's id either way.
CREATE PROCEDURE dbo.AddFidel @id INT OUTPUT, @idMag INT, @intitule SMALLINT, @nom VARCHAR(20), @prenom VARCHAR(20),
    @tel VARCHAR(15), @mobile VARCHAR(15), @adr VARCHAR(50), @adr2 VARCHAR(50), @cp VARCHAR(10), @ville VARCHAR(20),
    @pays VARCHAR(20), @moisNaiss SMALLINT, @anneeNaiss SMALLINT, @dateCreation VARCHAR(10), @obs VARCHAR(500),
    @email VARCHAR(250), @nbrPass INT, @nbrArt INT, @totMontant DECIMAL(19,2), @numInterne VARCHAR(50),
    @txFixe DECIMAL(19,2), @found INT OUTPUT
AS
BEGIN
    SET @found = 0;
    SELECT @id = id, @found = 1 FROM dbo.CarteFidel WHERE numInterne = @numInterne AND @numInterne <> '';
    INSERT INTO dbo.CarteFidel (idMag, intitule, nom, prenom, mobile, adr, adr2, cp, ville, pays, moisNaiss, anneeNaiss,
        dateCreation, dateModif, observations, email, nbrPassages, nbrArticles, totMontant, numInterne)
    SELECT @idMag, @intitule, @nom, @prenom, @mobile, @adr, @adr2, @cp, @ville, @pays, @moisNaiss, @anneeNaiss,
        CONVERT(DATETIME, @dateCreation), GETDATE(), @obs, @email, @nbrPass, @nbrArt, @totMontant, @numInterne
    WHERE @found = 0;
    SELECT @id = id FROM dbo.CarteFidel WHERE @found = 0 AND id = SCOPE_IDENTITY();
END
GO

CREATE PROCEDURE dbo._SOLLENEX_UpdateFidel_AID @id INT, @numInterne VARCHAR(MAX), @mobile VARCHAR(MAX)
AS
BEGIN
    UPDATE dbo.CarteFidel SET numInterne = @numInterne, mobile = @mobile WHERE id = @id;
END
GO

-- The names of the model's criteria, joined with ", ".
CREATE FUNCTION dbo.GetModCritNoms (@idMod INT) RETURNS VARCHAR(MAX)
AS
BEGIN
    RETURN (SELECT STRING_AGG(c.nom, ', ') FROM dbo.Critere AS c JOIN dbo.Mod_Crit AS mc ON mc.idCrit = c.id WHERE mc.idMod = @idMod)
END
GO
