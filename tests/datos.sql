CREATE TABLE Clientes (IDClientes INT PRIMARY KEY, Nombre VARCHAR(50), Alta DATETIME NULL, Saldo DECIMAL(10,2) NULL)
GO
INSERT INTO Clientes (IDClientes, Nombre, Alta, Saldo) VALUES (1, 'Ana', '2026-01-02 03:04:05', 10.50), (2, 'Luis', NULL, NULL)
GO
CREATE PROCEDURE spClientes AS SELECT IDClientes, Nombre, Alta, Saldo FROM Clientes ORDER BY IDClientes
GO
CREATE PROCEDURE spCliente @ID INT, @Nombre VARCHAR(50) OUTPUT AS
BEGIN
    SET @Nombre = (SELECT Nombre FROM Clientes WHERE IDClientes = @ID);
    SELECT IDClientes, Nombre FROM Clientes WHERE IDClientes = @ID
END
GO
CREATE PROCEDURE spTotal @Total INT OUTPUT AS SET @Total = (SELECT COUNT(*) FROM Clientes)
GO
CREATE PROCEDURE spRenombrar @ID INT, @Nombre VARCHAR(50) AS UPDATE Clientes SET Nombre = @Nombre WHERE IDClientes = @ID
GO
CREATE PROCEDURE spAvisar AS
BEGIN
    PRINT 'Linea uno';
    PRINT 'TRAZA interna';
    RAISERROR('Fallo del proceso', 16, 1)
END
GO
CREATE TABLE Masiva (ID INT, Nombre VARCHAR(50), Fecha DATETIME NULL)
GO
CREATE TABLE Ejecuciones (IDTareas INT)
GO
CREATE PROCEDURE spTareaNueva @IDTareas INT, @Procedimiento VARCHAR(255), @Frecuencia INT, @Estado INT AS
INSERT INTO Tareas (IDTareas, Procedimiento, Frecuencia, Estado) VALUES (@IDTareas, @Procedimiento, @Frecuencia, @Estado)
GO
CREATE PROCEDURE spTareaPlanificada AS INSERT INTO Ejecuciones (IDTareas) VALUES (2)
GO
CREATE PROCEDURE spTareaNoPlanificada AS INSERT INTO Ejecuciones (IDTareas) VALUES (4)
GO
CREATE PROCEDURE spTareaFallida AS RAISERROR('Tarea fallida', 16, 1)
GO
