-- Employee columns (PL_Empleados, database/026_Planillas.sql) that the payroll façade's employee jobs
-- read or write (026 TEmpleado CambiarEstado, CambiarCategoria, CantidadPlazas); tables in 026_P1_Empleados.sql.
ALTER TABLE PL_Empleados ADD Categoria int NULL
GO
ALTER TABLE PL_Empleados ADD Usuario_Fecha_Actualiza datetime NULL
GO
ALTER TABLE PL_Empleados ADD Area int NULL
GO
ALTER TABLE PL_Empleados ADD Depto int NULL
GO
ALTER TABLE PL_Empleados ADD Seccion int NULL
GO
ALTER TABLE PL_Empleados ADD Oficina int NULL
GO
