-- The tables that the queries of TareasProgramadasSQL and TareasProgramadasHorariosSQL use, with
-- just the columns that they use. Run it into each base of the configuration.
CREATE TABLE dbo.Empresas (
    IdEmpresa INT NOT NULL PRIMARY KEY
);

-- The program of every task: the row whose IdParametro is 'EJECUTABLETAREAPROGRAMADA'.
CREATE TABLE dbo.Parametros (
    IdEmpresa INT NOT NULL,
    IdParametro VARCHAR(50) NOT NULL,
    ValorParametro VARCHAR(255) NULL
);

CREATE TABLE dbo.Usuarios (
    Id VARCHAR(50) NOT NULL PRIMARY KEY,
    Clave VARCHAR(50) NOT NULL
);

CREATE TABLE dbo.TareasProgramadas (
    IdTareaProgramada INT NOT NULL PRIMARY KEY,
    IdFuncion VARCHAR(50) NOT NULL,
    Usuario VARCHAR(50) NOT NULL,
    Observacion VARCHAR(255) NULL,
    UltimaFechaEjecucion DATETIME NULL
);

-- DiaSemana: Monday 1 to Sunday 7. HoraProgramada: 'HH:mm:ss'.
CREATE TABLE dbo.TareasProgramadasHorarios (
    IdTareaProgramada INT NOT NULL,
    DiaSemana INT NOT NULL,
    HoraProgramada VARCHAR(8) NOT NULL
);
