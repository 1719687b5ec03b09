-- colavirtualcentral: the log of synchronizations that sincronizacionesTableAdapter reads and writes.
CREATE TABLE [sincronizaciones] (
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ejecutado] datetime NULL,
    [idagencia] smallint NULL,
    [agencia] nvarchar(100) NULL,
    [linkedserver] nvarchar(100) NULL,
    [tabla] nvarchar(100) NULL,
    [totalregistros] int NULL
);
