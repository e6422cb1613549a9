-- Part 014 (TContabilidad): the balances of the chart of accounts (Catalogo of 024, so this file
-- sorts after it) that posting and the closes write.
ALTER TABLE Catalogo ADD Saldo_00 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_01 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_02 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_03 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_04 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_05 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_06 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_07 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_08 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_09 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_10 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_11 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Saldo_12 decimal(18,2) NULL
GO
ALTER TABLE Catalogo ADD Usuario_Modifica varchar(50) NULL
GO
ALTER TABLE Catalogo ADD Usuario_Fecha_Actualiza datetime NULL
GO
