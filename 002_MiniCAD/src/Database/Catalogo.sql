-- MiniCAD block catalog database (the main database): the tables the catalog screens
-- (CatalogoSelectorForm, ArticleDetailsDialog, GenerateTabellaCommand) read and write. T-SQL for
-- SQL Server; the SQL Server stand-in (stubs/sqlserver) runs it when it creates database "Catalogo".

-- Tree of catalog nodes; Percorso and Ordine give the display order.
CREATE TABLE CatalogoNodi (
    NodoID int IDENTITY(1,1) PRIMARY KEY,
    NodoParentID int NULL,
    Descrizione nvarchar(255) NULL,
    Percorso nvarchar(400) NULL,
    Ordine int NULL
)
GO
-- Catalog articles with their 2D/3D blocks (DWG paths), image and sizes.
CREATE TABLE Articoli (
    ArticoloID int IDENTITY(1,1) PRIMARY KEY,
    NodoID int NULL,
    Codice nvarchar(100) NULL,
    [2D] nvarchar(400) NULL,
    [3D] nvarchar(400) NULL,
    IMG01 nvarchar(400) NULL,
    DimL float NULL,
    DimH float NULL,
    DimP float NULL,
    ConsumoWatt float NULL,
    Peso float NULL,
    Attivo bit NULL
)
GO
-- Article descriptions per language (LinguaID 1 = Italian).
CREATE TABLE ArticoliDescrizioni (
    ArticoloID int NOT NULL,
    LinguaID int NOT NULL,
    DescCorta nvarchar(400) NULL,
    PRIMARY KEY (ArticoloID, LinguaID)
)
GO
