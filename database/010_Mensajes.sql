-- The message log (010 Mensajes.vb, Save_Msg with a connection): one row per message a point of sale reports.
-- SQL Server script; one statement per batch.
CREATE TABLE Msg_Mensaje (
    Emp_Id int NULL,
    Suc_Id int NULL,
    Caja_Id int NULL,
    Modulo_Id int NULL,
    Mensaje_Fecha datetime NULL,
    Mensaje_Codigo varchar(50) NULL,
    Mensaje_Descripcion varchar(500) NULL,
    Mensaje_Descripcion_Full varchar(max) NULL
)
GO
