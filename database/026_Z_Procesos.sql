-- Payroll processes that 014's TPlanillas (WELVAVEX.Planillas) and 026's classes run. The payroll of a
-- company and payroll type (Pl_TipoPlanilla: the open run NumNomina, its days Dias_periodo) is computed
-- into PL_SalarioActual (one line per employee and concept, Tipo "I" income / "D" deduction), closed into
-- PL_SalarioHisto, pl_TipoPlanillaHisto and the salary book Pl_LibroSalarios. The concepts come from the
-- company's payroll parameters (PL_ParametrosPlanilla: Ordinario the salary, CCSS the social security,
-- Renta the income tax, AdelantoPago the advance) and their rates from PL_Ingresos_Deducciones (Valor, a
-- percentage when IndMontoPorc) and Pl_RangosRenta.

-- PL_GenPlanilla: the open run of each active employee (Estado "A") of the payroll type: the salary of the
-- period (SalarioBase / 30 per day), the temporary incomes and deductions still in force (an amount, or a
-- percentage "P" of that salary), the advance of the run, the social security on the incomes not excluded
-- from it, and the income tax of the range that holds the monthly equivalent of the incomes.
CREATE PROCEDURE dbo.PL_GenPlanilla @Empresa int, @TipoPlanilla int, @Periodicidad int, @UltimaMes bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @NumNomina int, @Dias decimal(18,2), @Ordinario int, @CCSS int, @Renta int, @AdelantoPago int;
    SELECT @NumNomina = NumNomina, @Dias = Dias_periodo FROM Pl_TipoPlanilla WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    IF ISNULL(@Dias, 0) = 0
        SET @Dias = CASE @Periodicidad WHEN 3 THEN 15 WHEN 4 THEN 7 WHEN 5 THEN 14 ELSE 30 END;
    SELECT @Ordinario = Ordinario, @CCSS = CCSS, @Renta = Renta, @AdelantoPago = AdelantoPago FROM PL_ParametrosPlanilla WHERE Empresa = @Empresa;
    DELETE FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    INSERT INTO PL_SalarioActual (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, IndPorcMonto, Cantidad, Porcentaje, Monto, Vigencia, Prioridad, Distribuido, Excluido_CS, TipoClasificacion)
    SELECT E.Empresa, E.Empleado, @TipoPlanilla, @NumNomina, ISNULL(@Ordinario, 0), 'I', 'M', @Dias, 0, ROUND(ISNULL(E.SalarioBase, 0) / 30 * @Dias, 2), 0, 0, 0, 0, ''
    FROM PL_Empleados E
    WHERE E.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A';
    INSERT INTO PL_SalarioActual (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, IndPorcMonto, Cantidad, Porcentaje, Monto, Vigencia, Prioridad, Distribuido, Excluido_CS, TipoClasificacion)
    SELECT T.Empresa, T.Empleado, @TipoPlanilla, @NumNomina, T.IngresoDeduccion, T.Tipo, T.IndPorcMonto, ISNULL(T.Cantidad, 0), ISNULL(T.Porcentaje, 0),
           CASE WHEN T.IndPorcMonto = 'P' THEN ROUND(ISNULL(E.SalarioBase, 0) / 30 * @Dias * T.Porcentaje / 100, 2) ELSE ISNULL(T.Monto, 0) END,
           T.Vigencia, ISNULL(T.Prioridad, 0), 0, ISNULL(I.Excluido_CS, 0), ISNULL(I.TipoClasificacion, '')
    FROM Pl_IngDedTemporales T
    INNER JOIN PL_Empleados E ON E.Empresa = T.Empresa AND E.Empleado = T.Empleado
    LEFT JOIN PL_Ingresos_Deducciones I ON I.Empresa = T.Empresa AND I.Id = T.IngresoDeduccion AND I.Tipo = T.Tipo
    WHERE T.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A' AND ISNULL(T.Vigencia, 0) <> 0;
    IF @AdelantoPago IS NOT NULL
        INSERT INTO PL_SalarioActual (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, IndPorcMonto, Cantidad, Porcentaje, Monto, Vigencia, Prioridad, Distribuido, Excluido_CS, TipoClasificacion)
        SELECT A.Empresa, A.Empleado, @TipoPlanilla, @NumNomina, @AdelantoPago, 'D', A.IndMontoPorc, 0, 0,
               CASE WHEN A.IndMontoPorc = 'P' THEN ROUND(A.SalarioBase * A.Valor / 100, 2) ELSE A.Valor END, 0, 0, 0, 1, ''
        FROM pl_SalarioAdelanto A
        INNER JOIN PL_Empleados E ON E.Empresa = A.Empresa AND E.Empleado = A.Empleado
        WHERE A.Empresa = @Empresa AND A.TipoPlanilla = @TipoPlanilla AND A.NumNomina = @NumNomina AND E.Estado = 'A';
    IF @CCSS IS NOT NULL
        INSERT INTO PL_SalarioActual (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, IndPorcMonto, Cantidad, Porcentaje, Monto, Vigencia, Prioridad, Distribuido, Excluido_CS, TipoClasificacion)
        SELECT S.Empresa, S.Empleado, @TipoPlanilla, @NumNomina, @CCSS, 'D', 'P', 0, I.Valor, ROUND(SUM(S.Monto) * I.Valor / 100, 2), 0, ISNULL(I.Prioridad, 0), 0, 0, ''
        FROM PL_SalarioActual S
        INNER JOIN PL_Ingresos_Deducciones I ON I.Empresa = S.Empresa AND I.Id = @CCSS AND I.Tipo = 'D'
        WHERE S.Empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I' AND ISNULL(S.Excluido_CS, 0) = 0 AND ISNULL(I.Valor, 0) <> 0
        GROUP BY S.Empresa, S.Empleado, I.Valor, I.Prioridad;
    IF @Renta IS NOT NULL
        INSERT INTO PL_SalarioActual (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, IndPorcMonto, Cantidad, Porcentaje, Monto, Vigencia, Prioridad, Distribuido, Excluido_CS, TipoClasificacion)
        SELECT S.Empresa, S.Empleado, @TipoPlanilla, @NumNomina, @Renta, 'D', 'P', 0, R.Porcentaje,
               ROUND((ISNULL(R.Base, 0) + (SUM(S.Monto) * 30 / @Dias - R.Desde) * R.Porcentaje / 100) * @Dias / 30, 2), 0, 0, 0, 0, ''
        FROM PL_SalarioActual S, Pl_RangosRenta R
        WHERE S.Empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I' AND ISNULL(R.Porcentaje, 0) <> 0
        GROUP BY S.Empresa, S.Empleado, R.Desde, R.Hasta, R.Porcentaje, R.Base
        HAVING SUM(S.Monto) * 30 / @Dias > R.Desde AND SUM(S.Monto) * 30 / @Dias <= R.Hasta;
END
GO
-- PL_GenCortePlanilla: cuts the open run: its lines take the run number and the payroll type and the
-- temporary incomes and deductions it applied are marked as cut (Corte_Realizado), so they are no longer
-- edited for this run.
CREATE PROCEDURE dbo.PL_GenCortePlanilla @Empresa int, @TipoPlanilla int, @NumNomina int, @FechaDesde datetime, @FechaHasta datetime, @UltimaMes bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_SalarioActual SET NumNomina = @NumNomina WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    UPDATE Pl_IngDedTemporales SET Corte_Realizado = 1
    WHERE Empresa = @Empresa AND ISNULL(Vigencia, 0) <> 0
      AND Empleado IN (SELECT Empleado FROM PL_Empleados WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla);
    UPDATE Pl_TipoPlanilla SET Corte_Realizado = 1 WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
END
GO
-- PL_GenCierrePlanilla: closes the run: the period goes to pl_TipoPlanillaHisto, the lines to
-- PL_SalarioHisto (with the period's end), each employee's incomes, deductions and income tax to the
-- month of the salary book; the temporary incomes and deductions lose one payment of their count
-- (Vigencia), and the open lines are cleared for the next run.
CREATE PROCEDURE dbo.PL_GenCierrePlanilla @Empresa int, @TipoPlanilla int, @Periodicidad int, @NumNomina int, @DiasPeriodo decimal(18,2), @HrsPeriodo decimal(18,2),
    @FechaDesde datetime, @FechaHasta datetime, @UltimaMes bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Ano int, @Mes int, @Renta int;
    SET @Ano = YEAR(@FechaHasta);
    SET @Mes = MONTH(@FechaHasta);
    SELECT @Renta = Renta FROM PL_ParametrosPlanilla WHERE Empresa = @Empresa;
    DELETE FROM pl_TipoPlanillaHisto WHERE empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
    INSERT INTO pl_TipoPlanillaHisto (empresa, TipoPlanilla, NumNomina, Mes, Ano, Desde, Hasta) VALUES (@Empresa, @TipoPlanilla, @NumNomina, @Mes, @Ano, @FechaDesde, @FechaHasta)
    INSERT INTO PL_SalarioHisto (empresa, empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, Prioridad, Cantidad, Monto, Hasta)
    SELECT Empresa, Empleado, TipoPlanilla, @NumNomina, IngresoDeduccion, Tipo, Prioridad, Cantidad, Monto, @FechaHasta
    FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    INSERT INTO Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, Ingresos_Moneda_Extranjera, Deducciones, Renta, DiasLaborados)
    SELECT DISTINCT S.Empresa, S.Empleado, @Ano, @Mes, 0, 0, 0, 0, 0
    FROM PL_SalarioActual S
    WHERE S.Empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla
      AND NOT EXISTS (SELECT 1 FROM Pl_LibroSalarios L WHERE L.Empresa = S.Empresa AND L.Empleado = S.Empleado AND L.Ano = @Ano AND L.Mes = @Mes);
    UPDATE Pl_LibroSalarios SET
        Ingresos = ISNULL(Ingresos, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I'),
        Deducciones = ISNULL(Deducciones, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'D'),
        Renta = ISNULL(Renta, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'D' AND S.IngresoDeduccion = @Renta),
        DiasLaborados = ISNULL(DiasLaborados, 0) + @DiasPeriodo
    WHERE Empresa = @Empresa AND Ano = @Ano AND Mes = @Mes
      AND Empleado IN (SELECT Empleado FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla);
    UPDATE Pl_IngDedTemporales SET Vigencia = Vigencia - 1, Corte_Realizado = 0
    WHERE Empresa = @Empresa AND Vigencia > 0
      AND Empleado IN (SELECT Empleado FROM PL_Empleados WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla);
    DELETE FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    UPDATE Pl_TipoPlanilla SET Corte_Realizado = 0 WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
END
GO
-- PL_GenAdelanto: the advance of the run for each active employee of the payroll type: the employee's own
-- percentage (IndAdelPorc) or amount (MontoAdelPorc), or else the payroll type's percentage (Porc_Adelanto),
-- of the salary; PL_GenPlanilla deducts it.
CREATE PROCEDURE dbo.PL_GenAdelanto @Empresa int, @TipoPlanilla int, @NumNomina int AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM pl_SalarioAdelanto WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
    INSERT INTO pl_SalarioAdelanto (Empresa, Empleado, TipoPlanilla, NumNomina, IndMontoPorc, Valor, SalarioBase, Moneda_Salario, Salario_Adelanto_Extranjera, Tipo_Cambio)
    SELECT E.Empresa, E.Empleado, @TipoPlanilla, @NumNomina,
           CASE WHEN ISNULL(E.MontoAdelPorc, 0) = 0 OR E.IndAdelPorc = 1 THEN 'P' ELSE 'M' END,
           CASE WHEN ISNULL(E.MontoAdelPorc, 0) = 0 THEN T.Porc_Adelanto ELSE E.MontoAdelPorc END,
           ISNULL(E.SalarioBase, 0), E.Moneda_Salario, E.Salario_Base_Extranjera, 1
    FROM PL_Empleados E
    INNER JOIN Pl_TipoPlanilla T ON T.Empresa = E.Empresa AND T.TipoPlanilla = @TipoPlanilla
    WHERE E.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A'
      AND (ISNULL(E.MontoAdelPorc, 0) <> 0 OR ISNULL(T.Porc_Adelanto, 0) <> 0);
END
GO
-- PL_GenAguinaldo: the year-end bonus of each active employee of the payroll type: a twelfth of the
-- incomes of the salary book from MesIni/AnoIni to MesFin/AnoFin (Acumulado), under the year AnoFin and
-- the months of the period.
CREATE PROCEDURE dbo.PL_GenAguinaldo @Empresa int, @TipoPlanilla int, @NumNomina int, @AnoIni int, @MesIni int, @AnoFin int, @MesFin int, @Usuario varchar(50) = '' AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Meses int;
    SET @Meses = (@AnoFin * 12 + @MesFin) - (@AnoIni * 12 + @MesIni) + 1;
    DELETE FROM Pl_Aguinaldo WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND Ano = @AnoFin AND Meses = @Meses;
    INSERT INTO Pl_Aguinaldo (Empresa, Empleado, TipoPlanilla, Ano, Meses, Acumulado, Monto, Embargo, Usuario_Modifica, Usuario_Fecha_Actualiza)
    SELECT E.Empresa, E.Empleado, @TipoPlanilla, @AnoFin, @Meses, SUM(L.Ingresos), ROUND(SUM(L.Ingresos) / 12, 2), 0, @Usuario, GETDATE()
    FROM PL_Empleados E
    INNER JOIN Pl_LibroSalarios L ON L.Empresa = E.Empresa AND L.Empleado = E.Empleado
    WHERE E.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A'
      AND L.Ano * 100 + L.Mes >= @AnoIni * 100 + @MesIni AND L.Ano * 100 + L.Mes <= @AnoFin * 100 + @MesFin
    GROUP BY E.Empresa, E.Empleado;
END
GO
-- PL_GenBono14: the same for the bonus of pl_Bono14, under the run number.
CREATE PROCEDURE dbo.PL_GenBono14 @Empresa int, @TipoPlanilla int, @NumNomina int, @AnoIni int, @MesIni int, @AnoFin int, @MesFin int, @Usuario varchar(50) = '' AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Meses int;
    SET @Meses = (@AnoFin * 12 + @MesFin) - (@AnoIni * 12 + @MesIni) + 1;
    DELETE FROM pl_Bono14 WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND Ano = @AnoFin AND Meses = @Meses;
    INSERT INTO pl_Bono14 (Empresa, Empleado, TipoPlanilla, NumNomina, Ano, Meses, Monto, Valor)
    SELECT E.Empresa, E.Empleado, @TipoPlanilla, @NumNomina, @AnoFin, @Meses, ROUND(SUM(L.Ingresos) / 12, 2), SUM(L.Ingresos)
    FROM PL_Empleados E
    INNER JOIN Pl_LibroSalarios L ON L.Empresa = E.Empresa AND L.Empleado = E.Empleado
    WHERE E.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A'
      AND L.Ano * 100 + L.Mes >= @AnoIni * 100 + @MesIni AND L.Ano * 100 + L.Mes <= @AnoFin * 100 + @MesFin
    GROUP BY E.Empresa, E.Empleado;
END
GO
-- RH_AplicarVacaciones: applies a vacation of Dias days from Desde to Hasta under the personnel action
-- NumeroAP: the employee's balance (DiasVac) goes down, the vacation is recorded with the balance left,
-- and the balance is logged in PL_BITACORA_VACACIONES.
CREATE PROCEDURE dbo.RH_AplicarVacaciones @Empresa int, @Empleado int, @Comentario varchar(500), @SalDia decimal(18,2), @DiasNoLab int, @DiasVaca int,
    @TAP_Vacaciones varchar(10), @Dias decimal(18,2), @Desde varchar(30), @Hasta varchar(30), @NumeroAP int, @idDetalleAP int AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_Empleados SET DiasVac = ISNULL(DiasVac, 0) - @Dias WHERE Empresa = @Empresa AND Empleado = @Empleado;
    DELETE FROM rh_vacaciones WHERE empresa = @Empresa AND empleado = @Empleado AND Numero = @NumeroAP;
    INSERT INTO rh_vacaciones (empresa, empleado, Numero, Desde, Hasta, CantDias, CantPendiente)
    SELECT Empresa, Empleado, @NumeroAP, CONVERT(datetime, @Desde), CONVERT(datetime, @Hasta), @Dias, DiasVac
    FROM PL_Empleados WHERE Empresa = @Empresa AND Empleado = @Empleado;
    INSERT INTO PL_BITACORA_VACACIONES (empresa, empleado, fecha, DiasActual, DiasAcumulaVacaciones, Fecha_Actualizacion)
    SELECT Empresa, Empleado, GETDATE(), DiasVac, -@Dias, GETDATE()
    FROM PL_Empleados WHERE Empresa = @Empresa AND Empleado = @Empleado;
    SELECT DiasVac FROM PL_Empleados WHERE Empresa = @Empresa AND Empleado = @Empleado;
END
GO
