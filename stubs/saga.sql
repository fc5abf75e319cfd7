-- Stand-in for the schema of the outside system's database saga (Equinsa's parking cash system): only the tables
-- and columns the program reads (shifts tur, cash operations opecaj, payments cob and their lines detcob).
-- Load it into the SQL Server stand-in with: SqlServer --load saga stubs/saga.sql
CREATE TABLE tur (
    cod int NOT NULL PRIMARY KEY,
    tipapa int NOT NULL,
    numapa int NOT NULL,
    fechorape datetime NULL,
    codopeape int NULL,
    salini decimal(12,2) NULL
);
GO
CREATE TABLE opecaj (
    cod int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    codtur int NOT NULL,
    imptot decimal(12,2) NULL,
    codforpag int NULL,
    codtipopecaj int NULL,
    fechor datetime NULL
);
GO
CREATE TABLE cob (
    codins int NOT NULL,
    cod int NOT NULL,
    codtur int NULL,
    imptot decimal(12,2) NULL,
    codforpag int NULL,
    fechor datetime NULL,
    mos nvarchar(200) NULL,
    PRIMARY KEY (codins, cod)
);
GO
CREATE TABLE detcob (
    codins int NOT NULL,
    codcob int NOT NULL,
    imptot decimal(12,2) NULL
);
GO
