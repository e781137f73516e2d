CREATE TABLE Tareas (
    IDTareas INT NOT NULL PRIMARY KEY,
    Descripcion VARCHAR(255) NULL,
    Procedimiento VARCHAR(255) NOT NULL,
    Frecuencia INT NOT NULL DEFAULT 0,
    ProximaEjecucion DATETIME NULL,
    Estado INT NOT NULL DEFAULT 0,
    Error VARCHAR(4000) NULL
)
GO
CREATE TABLE TareasLog (IDTareas INT NOT NULL, Fecha DATETIME NOT NULL, Error VARCHAR(4000) NULL)
GO
CREATE PROCEDURE spTareasPlanificar @IDTareas INT, @ProximaEjecucion DATETIME AS
UPDATE Tareas SET Estado = 1, ProximaEjecucion = @ProximaEjecucion WHERE IDTareas = @IDTareas
GO
CREATE PROCEDURE spTareasEstado @IDTareas INT, @Estado INT, @Error VARCHAR(4000) AS
UPDATE Tareas SET Estado = @Estado, Error = @Error WHERE IDTareas = @IDTareas
GO
CREATE PROCEDURE spTareasLog @IDTareas INT, @Error VARCHAR(4000) AS
BEGIN
    INSERT INTO TareasLog (IDTareas, Fecha, Error) VALUES (@IDTareas, CURRENT_TIMESTAMP, @Error);
    UPDATE Tareas SET Estado = 0, Error = NULL WHERE IDTareas = @IDTareas
END
GO
