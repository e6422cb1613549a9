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
-- PL_SalarioHisto (with the period's end), each employee's incomes, overtime (the HorasExtra* /
-- HorasDobles* concepts of the parameters), subsidies (PagoIncapacidad, Maternidad), deductions, income
-- tax and the employee's unit (PL_Empleados) to the month of the salary book; the temporary incomes and
-- deductions lose one payment of their count (Vigencia), and the open lines are cleared for the next run.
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
    INSERT INTO Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, Ingresos_Moneda_Extranjera, Deducciones, Renta, DiasLaborados, CreditoFiscal, DeduccionExcluyente,
        Area, Depto, Seccion, Oficina, DiasIns, Subsidios, Extraordinario, MontoSeguroObligatorio, Usuario_Fecha_Actualiza)
    SELECT DISTINCT S.Empresa, S.Empleado, @Ano, @Mes, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, GETDATE()
    FROM PL_SalarioActual S
    WHERE S.Empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla
      AND NOT EXISTS (SELECT 1 FROM Pl_LibroSalarios L WHERE L.Empresa = S.Empresa AND L.Empleado = S.Empleado AND L.Ano = @Ano AND L.Mes = @Mes);
    UPDATE Pl_LibroSalarios SET
        Ingresos = ISNULL(Ingresos, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I'
            AND NOT EXISTS (SELECT 1 FROM PL_ParametrosPlanilla P WHERE P.Empresa = S.Empresa AND S.IngresoDeduccion IN (P.HorasExtraRM, P.HorasDoblesRM, P.HorasExtrasAG, P.HorasExtrasDoblesAG, P.PagoIncapacidad, P.Maternidad))),
        Extraordinario = ISNULL(Extraordinario, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S INNER JOIN PL_ParametrosPlanilla P ON P.Empresa = S.Empresa WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I'
            AND S.IngresoDeduccion IN (P.HorasExtraRM, P.HorasDoblesRM, P.HorasExtrasAG, P.HorasExtrasDoblesAG)),
        Subsidios = ISNULL(Subsidios, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S INNER JOIN PL_ParametrosPlanilla P ON P.Empresa = S.Empresa WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'I'
            AND S.IngresoDeduccion IN (P.PagoIncapacidad, P.Maternidad)),
        Deducciones = ISNULL(Deducciones, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'D'),
        Renta = ISNULL(Renta, 0) + (SELECT ISNULL(SUM(S.Monto), 0) FROM PL_SalarioActual S WHERE S.Empresa = Pl_LibroSalarios.Empresa AND S.Empleado = Pl_LibroSalarios.Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = 'D' AND S.IngresoDeduccion = @Renta),
        DiasLaborados = ISNULL(DiasLaborados, 0) + @DiasPeriodo
    WHERE Empresa = @Empresa AND Ano = @Ano AND Mes = @Mes
      AND Empleado IN (SELECT Empleado FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla);
    UPDATE L SET L.Area = U.Area, L.Depto = U.Depto, L.Seccion = U.Seccion, L.Oficina = U.Oficina
    FROM Pl_LibroSalarios L INNER JOIN PL_Empleados U ON U.Empresa = L.Empresa AND U.Empleado = L.Empleado
    WHERE L.Empresa = @Empresa AND L.Ano = @Ano AND L.Mes = @Mes
      AND L.Empleado IN (SELECT Empleado FROM PL_SalarioActual WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla);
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
-- PL_GenAsientoValidacion: the company's concepts that an entry can't post, as (id, message): a concept
-- without its ledger account (CtaContable), and the payroll parameters without the account of the net pay.
CREATE PROCEDURE dbo.PL_GenAsientoValidacion @Empresa int AS
BEGIN
    SET NOCOUNT ON;
    SELECT Id AS id, 'El concepto ' + CAST(Id AS varchar(10)) + ' ' + ISNULL(Descripcion, '') + ' no tiene cuenta contable' AS MsgError
    FROM PL_Ingresos_Deducciones WHERE Empresa = @Empresa AND ISNULL(CtaContable, 0) = 0
    UNION ALL
    SELECT 0, 'Los parámetros de planilla no tienen la cuenta contable de la planilla'
    FROM PL_ParametrosPlanilla WHERE Empresa = @Empresa AND ISNULL(CtaContable, 0) = 0;
END
GO
-- PL_GenAsiento: the accounting entry of a closed run (PL_Asiento, Pl_AsientoDeta): each concept's total on
-- its account, incomes debit and deductions credit, and the net pay credited to the payroll account of the
-- parameters. The run's first entry of the month (SegundaPlanilla 0) replaces the month's entry.
CREATE PROCEDURE dbo.PL_GenAsiento @Empresa int, @TipoPlanilla int, @Periodicidad int, @NumNomina int, @FechaDesde datetime, @FechaHasta datetime, @SegundaPlanilla bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Mes int, @Ano int, @Cuenta int;
    SET @Mes = MONTH(@FechaHasta);
    SET @Ano = YEAR(@FechaHasta);
    SELECT @Cuenta = CtaContable FROM PL_ParametrosPlanilla WHERE Empresa = @Empresa;
    DELETE FROM Pl_AsientoDeta WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
    DELETE FROM PL_Asiento WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
    INSERT INTO PL_Asiento (Empresa, TipoPlanilla, NumNomina, Mes, Ano, FechaCreacion, Desde, Hasta, Estado)
    VALUES (@Empresa, @TipoPlanilla, @NumNomina, @Mes, @Ano, GETDATE(), @FechaDesde, @FechaHasta, 'P');
    INSERT INTO Pl_AsientoDeta (Empresa, TipoPlanilla, NumNomina, Mes, Ano, Linea, CtaContable, Descripcion, Documento, Credito, Monto, Centro_Costo)
    SELECT @Empresa, @TipoPlanilla, @NumNomina, @Mes, @Ano, S.IngresoDeduccion * 10 + CASE S.Tipo WHEN 'I' THEN 1 ELSE 2 END, ISNULL(I.CtaContable, 0),
           ISNULL(I.Descripcion, ''), CAST(@NumNomina AS varchar(10)), CASE S.Tipo WHEN 'D' THEN 1 ELSE 0 END, SUM(S.Monto), ISNULL(I.Centro_Costo, 0)
    FROM PL_SalarioHisto S
    LEFT JOIN PL_Ingresos_Deducciones I ON I.Empresa = S.empresa AND I.Id = S.IngresoDeduccion AND I.Tipo = S.Tipo
    WHERE S.empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.NumNomina = @NumNomina
    GROUP BY S.IngresoDeduccion, S.Tipo, I.CtaContable, I.Descripcion, I.Centro_Costo;
    INSERT INTO Pl_AsientoDeta (Empresa, TipoPlanilla, NumNomina, Mes, Ano, Linea, CtaContable, Descripcion, Documento, Credito, Monto, Centro_Costo)
    SELECT @Empresa, @TipoPlanilla, @NumNomina, @Mes, @Ano, 0, ISNULL(@Cuenta, 0), 'Planilla por pagar', CAST(@NumNomina AS varchar(10)), 1,
           SUM(CASE S.Tipo WHEN 'I' THEN S.Monto ELSE -S.Monto END), 0
    FROM PL_SalarioHisto S
    WHERE S.empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.NumNomina = @NumNomina
    HAVING COUNT(*) > 0;
END
GO
-- PL_GenSicere: the social-security report of the period (PL_Sicere): per employee and month of the closed
-- runs between the dates, the salary paid (incomes not excluded from social security) and the employee's data.
CREATE PROCEDURE dbo.PL_GenSicere @Empresa int, @FechaDesde datetime, @FechaHasta datetime, @UltimaMes bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM PL_Sicere WHERE Empresa = @Empresa AND Ano * 100 + Mes >= YEAR(@FechaDesde) * 100 + MONTH(@FechaDesde) AND Ano * 100 + Mes <= YEAR(@FechaHasta) * 100 + MONTH(@FechaHasta);
    INSERT INTO PL_Sicere (Empresa, Empleado, Ano, Mes, Linea, OrdenCambio, TipoCambio, NumJornada, ClaseJornada, CodigoCambio, Desde, Hasta, TipoSeguro, TipoIdentificacion, Identificacion, Salario)
    SELECT S.empresa, S.empleado, H.Ano, H.Mes, 1, 0, '', '', CAST(ISNULL(E.TipoJornada, 0) AS varchar(10)), '', MIN(H.Desde), MAX(H.Hasta),
           CAST(ISNULL(E.TipoSeguro, 0) AS varchar(10)), ISNULL(E.TipoCedula, 0), ISNULL(E.Cedula, ''), SUM(S.Monto)
    FROM PL_SalarioHisto S
    INNER JOIN pl_TipoPlanillaHisto H ON H.empresa = S.empresa AND H.TipoPlanilla = S.TipoPlanilla AND H.NumNomina = S.NumNomina
    INNER JOIN PL_Empleados E ON E.Empresa = S.empresa AND E.Empleado = S.empleado
    LEFT JOIN PL_Ingresos_Deducciones I ON I.Empresa = S.empresa AND I.Id = S.IngresoDeduccion AND I.Tipo = S.Tipo
    WHERE S.empresa = @Empresa AND S.Tipo = 'I' AND ISNULL(I.Excluido_CS, 0) = 0 AND H.Hasta >= @FechaDesde AND H.Hasta <= @FechaHasta
    GROUP BY S.empresa, S.empleado, H.Ano, H.Mes, E.TipoJornada, E.TipoSeguro, E.TipoCedula, E.Cedula;
END
GO
-- PL_GenAdelantoCesantia: an advance of severance run (Pl_Encabezado_AdelantoCesantia under a new Id) for
-- the active employees of the payroll type who take it (Adelanto_Cesantia): the salaries of the last six
-- months of the salary book, their average, and the days of severance of the range of PL_TablaLiquidacion
-- that holds the days of service, at that average / 30.
CREATE PROCEDURE dbo.PL_GenAdelantoCesantia @Empresa int, @TipoPlanilla int, @Fecha_Ejecucion datetime AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Id int;
    SELECT @Id = ISNULL(MAX(Id), 0) + 1 FROM Pl_Encabezado_AdelantoCesantia WHERE Empresa = @Empresa;
    INSERT INTO Pl_Encabezado_AdelantoCesantia (Empresa, Id, TipoPlanilla, Fecha_Ejecucion, Estado, Usuario_Fecha_Actualiza)
    VALUES (@Empresa, @Id, @TipoPlanilla, @Fecha_Ejecucion, 'A', GETDATE());
    INSERT INTO Pl_AdelantoCesantia (Empresa, Id, Empleado, Dias_Cesantia, Total_Salarios, Promedio_Salario, Total_Cesantia)
    SELECT E.Empresa, @Id, E.Empleado, ISNULL(MAX(R.Valor), 0), SUM(L.Ingresos), ROUND(SUM(L.Ingresos) / 6, 2), ROUND(SUM(L.Ingresos) / 6 / 30 * ISNULL(MAX(R.Valor), 0), 2)
    FROM PL_Empleados E
    INNER JOIN Pl_LibroSalarios L ON L.Empresa = E.Empresa AND L.Empleado = E.Empleado
    LEFT JOIN PL_TablaLiquidacion R ON DATEDIFF(day, E.fec_IniCesantia, @Fecha_Ejecucion) >= R.Desde AND DATEDIFF(day, E.fec_IniCesantia, @Fecha_Ejecucion) <= R.Hasta
    WHERE E.Empresa = @Empresa AND E.TipoPlanilla = @TipoPlanilla AND E.Estado = 'A' AND E.Adelanto_Cesantia = 1
      AND L.Ano * 12 + L.Mes > YEAR(@Fecha_Ejecucion) * 12 + MONTH(@Fecha_Ejecucion) - 6 AND L.Ano * 12 + L.Mes <= YEAR(@Fecha_Ejecucion) * 12 + MONTH(@Fecha_Ejecucion)
    GROUP BY E.Empresa, E.Empleado;
END
GO
-- PL_GenDedNoAplicadas: the deductions of the open run that its incomes can't cover go, lowest priority
-- first, to PL_DeducNoAplicadas with their balance, and leave the run.
CREATE PROCEDURE dbo.PL_GenDedNoAplicadas @Empresa int, @TipoPlanilla int, @NumNomina int AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM PL_DeducNoAplicadas WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
    INSERT INTO PL_DeducNoAplicadas (Empresa, Empleado, IngresoDeduccion, Tipo, TipoPlanilla, NumNomina, Monto, Saldo, prioridad)
    SELECT D.Empresa, D.Empleado, D.IngresoDeduccion, D.Tipo, @TipoPlanilla, @NumNomina, D.Monto, D.Monto, D.Prioridad
    FROM PL_SalarioActual D
    WHERE D.Empresa = @Empresa AND D.TipoPlanilla = @TipoPlanilla AND D.Tipo = 'D'
      AND (SELECT ISNULL(SUM(I.Monto), 0) FROM PL_SalarioActual I WHERE I.Empresa = D.Empresa AND I.Empleado = D.Empleado AND I.TipoPlanilla = D.TipoPlanilla AND I.Tipo = 'I')
        < (SELECT SUM(X.Monto) FROM PL_SalarioActual X WHERE X.Empresa = D.Empresa AND X.Empleado = D.Empleado AND X.TipoPlanilla = D.TipoPlanilla AND X.Tipo = 'D'
             AND (ISNULL(X.Prioridad, 0) < ISNULL(D.Prioridad, 0) OR (ISNULL(X.Prioridad, 0) = ISNULL(D.Prioridad, 0) AND X.IngresoDeduccion <= D.IngresoDeduccion)));
    DELETE FROM PL_SalarioActual
    WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND Tipo = 'D'
      AND EXISTS (SELECT 1 FROM PL_DeducNoAplicadas N WHERE N.Empresa = PL_SalarioActual.Empresa AND N.Empleado = PL_SalarioActual.Empleado AND N.IngresoDeduccion = PL_SalarioActual.IngresoDeduccion
                  AND N.Tipo = 'D' AND N.TipoPlanilla = @TipoPlanilla AND N.NumNomina = @NumNomina);
END
GO
-- PL_AplicarDedNoAplicada: pays Abono of a deduction left unapplied: its balance goes down by it.
CREATE PROCEDURE dbo.PL_AplicarDedNoAplicada @Empresa int, @Empleado int, @IngresoDeduccion int, @Tipo varchar(1), @TipoPlanilla int, @NumNomina int, @Abono decimal(18,2) AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_DeducNoAplicadas SET Saldo = CASE WHEN Saldo - @Abono < 0 THEN 0 ELSE Saldo - @Abono END
    WHERE Empresa = @Empresa AND Empleado = @Empleado AND IngresoDeduccion = @IngresoDeduccion AND Tipo = @Tipo AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina;
END
GO
-- PL_SalarioPromedioPorMesYTipoMov: the average per month of the employee's lines of the movement type
-- (Tipo "I"/"D") of the closed runs of the last CantidadMeses months.
CREATE PROCEDURE dbo.PL_SalarioPromedioPorMesYTipoMov @Empresa int, @Empleado int, @TipoPlanilla int, @TipoMovimiento varchar(1), @CantidadMeses int AS
BEGIN
    SET NOCOUNT ON;
    SELECT CAST(ISNULL(SUM(S.Monto), 0) / CASE WHEN @CantidadMeses > 0 THEN @CantidadMeses ELSE 1 END AS decimal(18,2)) AS Promedio
    FROM PL_SalarioHisto S
    INNER JOIN pl_TipoPlanillaHisto H ON H.empresa = S.empresa AND H.TipoPlanilla = S.TipoPlanilla AND H.NumNomina = S.NumNomina
    WHERE S.empresa = @Empresa AND S.empleado = @Empleado AND S.TipoPlanilla = @TipoPlanilla AND S.Tipo = @TipoMovimiento
      AND H.Hasta > DATEADD(month, -@CantidadMeses, GETDATE());
END
GO
-- PL_GenCheques / PL_GenNotas: a cheque (Pl_ChequesGen) or bank note (Pl_NotasGen) per employee for the net
-- pay of a closed run, with its accounting lines: the payroll account debited and the bank account credited.
CREATE PROCEDURE dbo.PL_GenCheques @Empresa int, @TipoPlanilla int, @NumNomina int, @TipoCheque int, @CtaBancaria int, @CtaContable int,
    @Centro_Costo int, @Centro_Costo2 int, @Centro_Costo3 int, @Centro_Costo4 int, @Centro_Costo5 int, @Fecha datetime AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM Pl_ChequesGenDetalle WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoCheque = @TipoCheque;
    DELETE FROM Pl_ChequesGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoCheque = @TipoCheque;
    INSERT INTO Pl_ChequesGen (Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, CtaBancaria, PagarA, Fecha, Monto, Concepto)
    SELECT S.empresa, S.empleado, @TipoPlanilla, @NumNomina, @TipoCheque, @CtaBancaria, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')),
           @Fecha, SUM(CASE S.Tipo WHEN 'I' THEN S.Monto ELSE -S.Monto END), 'Pago de planilla ' + CAST(@NumNomina AS varchar(10))
    FROM PL_SalarioHisto S
    INNER JOIN PL_Empleados E ON E.Empresa = S.empresa AND E.Empleado = S.empleado
    WHERE S.empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.NumNomina = @NumNomina
    GROUP BY S.empresa, S.empleado, E.Nombre, E.Apellido1, E.Apellido2;
    INSERT INTO Pl_ChequesGenDetalle (Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, Linea, CtaContable, Descripcion, Credito, Monto, Centro_Costo, Centro_Costo2, Centro_Costo3, Centro_Costo4, Centro_Costo5)
    SELECT Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, 1, @CtaContable, Concepto, 0, Monto, @Centro_Costo, @Centro_Costo2, @Centro_Costo3, @Centro_Costo4, @Centro_Costo5
    FROM Pl_ChequesGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoCheque = @TipoCheque;
    INSERT INTO Pl_ChequesGenDetalle (Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, Linea, CtaContable, Descripcion, Credito, Monto, Centro_Costo, Centro_Costo2, Centro_Costo3, Centro_Costo4, Centro_Costo5)
    SELECT Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, 2, @CtaBancaria, Concepto, 1, Monto, @Centro_Costo, @Centro_Costo2, @Centro_Costo3, @Centro_Costo4, @Centro_Costo5
    FROM Pl_ChequesGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoCheque = @TipoCheque;
END
GO
CREATE PROCEDURE dbo.PL_GenNotas @Empresa int, @TipoPlanilla int, @NumNomina int, @TipoNota int, @CtaBancaria int, @CtaContable int,
    @Centro_Costo int, @Centro_Costo2 int, @Centro_Costo3 int, @Centro_Costo4 int, @Centro_Costo5 int, @Fecha datetime AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM Pl_NotasGenDetalle WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoNota = @TipoNota;
    DELETE FROM Pl_NotasGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoNota = @TipoNota;
    INSERT INTO Pl_NotasGen (Empresa, Empleado, TipoPlanilla, NumNomina, TipoNota, CtaBancaria, Fecha, Monto, Concepto)
    SELECT S.empresa, S.empleado, @TipoPlanilla, @NumNomina, @TipoNota, @CtaBancaria, @Fecha, SUM(CASE S.Tipo WHEN 'I' THEN S.Monto ELSE -S.Monto END),
           'Pago de planilla ' + CAST(@NumNomina AS varchar(10))
    FROM PL_SalarioHisto S
    WHERE S.empresa = @Empresa AND S.TipoPlanilla = @TipoPlanilla AND S.NumNomina = @NumNomina
    GROUP BY S.empresa, S.empleado;
    INSERT INTO Pl_NotasGenDetalle (Empresa, Empleado, TipoPlanilla, NumNomina, TipoNota, Linea, CtaContable, Descripcion, Credito, Monto, Centro_Costo, Centro_Costo2, Centro_Costo3, Centro_Costo4, Centro_Costo5)
    SELECT Empresa, Empleado, TipoPlanilla, NumNomina, TipoNota, 1, @CtaContable, Concepto, 0, Monto, @Centro_Costo, @Centro_Costo2, @Centro_Costo3, @Centro_Costo4, @Centro_Costo5
    FROM Pl_NotasGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoNota = @TipoNota;
    INSERT INTO Pl_NotasGenDetalle (Empresa, Empleado, TipoPlanilla, NumNomina, TipoNota, Linea, CtaContable, Descripcion, Credito, Monto, Centro_Costo, Centro_Costo2, Centro_Costo3, Centro_Costo4, Centro_Costo5)
    SELECT Empresa, Empleado, TipoPlanilla, NumNomina, TipoNota, 2, @CtaBancaria, Concepto, 1, Monto, @Centro_Costo, @Centro_Costo2, @Centro_Costo3, @Centro_Costo4, @Centro_Costo5
    FROM Pl_NotasGen WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla AND NumNomina = @NumNomina AND TipoNota = @TipoNota;
END
GO
-- PL_GenINS: the work-risk insurance report (PL_DatosINS) of a policy and month: per employee of the policy
-- (TipoPoliza) and the location (Ubicacion, "" for all), the salary of the month's book and its days.
CREATE PROCEDURE dbo.PL_GenINS @Empresa int, @Poliza int, @Ano int, @Mes int, @Ubicacion varchar(50) = '' AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM PL_DatosINS WHERE Empresa = @Empresa AND Poliza = CAST(@Poliza AS varchar(20)) AND Ano = @Ano AND Mes = @Mes;
    INSERT INTO PL_DatosINS (Empresa, Empleado, Poliza, Ano, Mes, Salario, Dias, Horas, CodOcupacion, Ubicacion, Area, Depto, Seccion, Oficina, Semana, Usuario_Fecha_Actualiza)
    SELECT E.Empresa, E.Empleado, CAST(@Poliza AS varchar(20)), @Ano, @Mes, ISNULL(L.Ingresos, 0), ISNULL(L.DiasLaborados, 0), ISNULL(L.DiasLaborados, 0) * 8,
           CAST(ISNULL(E.Puesto, 0) AS varchar(20)), @Ubicacion, E.Area, E.Depto, E.Seccion, E.Oficina, 0, GETDATE()
    FROM PL_Empleados E
    INNER JOIN Pl_LibroSalarios L ON L.Empresa = E.Empresa AND L.Empleado = E.Empleado AND L.Ano = @Ano AND L.Mes = @Mes
    WHERE E.Empresa = @Empresa AND ISNULL(E.TipoPoliza, 0) = @Poliza
      AND ((@Ubicacion IS NULL OR @Ubicacion = '') OR CAST(E.Area AS varchar(10)) + '-' + CAST(E.Depto AS varchar(10)) + '-' + CAST(E.Seccion AS varchar(10)) + '-' + CAST(E.Oficina AS varchar(10)) = @Ubicacion);
END
GO
-- PL_SalEmpleado: the employee's daily and hourly salary from the monthly one, the hours of the day of the
-- work-schedule type (PL_TipoJornada), 8 when it has none.
CREATE PROCEDURE dbo.PL_SalEmpleado @Empresa int, @Empleado int, @FechaHasta datetime AS
BEGIN
    SET NOCOUNT ON;
    UPDATE PL_Empleados SET SalDia = ROUND(ISNULL(SalarioBase, 0) / 30, 2),
        SalHora = ROUND(ISNULL(SalarioBase, 0) / 30 / ISNULL((SELECT CASE WHEN ISNULL(J.DiasPeriodo, 0) = 0 OR ISNULL(J.HorasPeriodo, 0) = 0 THEN NULL ELSE J.HorasPeriodo / J.DiasPeriodo END
                                                            FROM PL_TipoJornada J WHERE J.Id = PL_Empleados.TipoJornada), 8), 2),
        Usuario_Fecha_Actualiza = GETDATE()
    WHERE Empresa = @Empresa AND Empleado = @Empleado;
END
GO
-- PL_ProcesaEmbPens: a payment of a garnishment or alimony (pl_EmbargosPensiones): its pending amount goes
-- down by the amount to pay (the whole of it on the last payment, Ultima), and it ends when nothing is left.
CREATE PROCEDURE dbo.PL_ProcesaEmbPens @Empresa int, @Empleado int, @Embargo int, @Tipo varchar(5), @Ultima bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    UPDATE pl_EmbargosPensiones SET Monto_restante = CASE WHEN @Ultima = 1 OR ISNULL(Monto_restante, 0) <= ISNULL(Monto_pagar, 0) THEN 0 ELSE Monto_restante - Monto_pagar END,
        Usuario_Fecha_Actualiza = GETDATE()
    WHERE Empresa = @Empresa AND Empleado = @Empleado AND Embargo = @Embargo AND Tipo = @Tipo;
    UPDATE pl_EmbargosPensiones SET Estado = 'F'
    WHERE Empresa = @Empresa AND Empleado = @Empleado AND Embargo = @Embargo AND Tipo = @Tipo AND ISNULL(Monto_restante, 0) = 0;
END
GO
-- PL_ArchivoCargaAplica: applies an Excel load of incomes or deductions (PL_CargaIngDed_Excel and its lines):
-- each line becomes the employee's temporary income/deduction of the concept, and the load is marked applied.
CREATE PROCEDURE dbo.PL_ArchivoCargaAplica @Empresa int, @ID int, @Usuario varchar(50) AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM Pl_IngDedTemporales
    WHERE Empresa = @Empresa AND EXISTS (SELECT 1 FROM PL_CargaIngDed_Excel_detalle D WHERE D.Empresa = @Empresa AND D.ID = @ID
                                         AND D.Empleado = Pl_IngDedTemporales.Empleado AND D.IngDed = Pl_IngDedTemporales.IngresoDeduccion AND D.Tipo = Pl_IngDedTemporales.Tipo);
    INSERT INTO Pl_IngDedTemporales (Empresa, Empleado, IngresoDeduccion, Tipo, IndPorcMonto, Porcentaje, Cantidad, Monto, Prioridad, Vigencia, Corte_Realizado, Usuario_Modifica, Usuario_Fecha_Actualiza)
    SELECT D.Empresa, D.Empleado, D.IngDed, D.Tipo, 'M', 0, 0, D.MontoAplica, ISNULL(I.Prioridad, 0), D.Vigencia, 0, @Usuario, GETDATE()
    FROM PL_CargaIngDed_Excel_detalle D
    LEFT JOIN PL_Ingresos_Deducciones I ON I.Empresa = D.Empresa AND I.Id = D.IngDed AND I.Tipo = D.Tipo
    WHERE D.Empresa = @Empresa AND D.ID = @ID;
    UPDATE PL_CargaIngDed_Excel SET Estado = 1, Usuario_aplica = @Usuario, Fecha_Aplica = GETDATE() WHERE Empresa = @Empresa AND ID = @ID;
END
GO
-- PL_CalcAguinaldoNicaragua: the year-end bonus of one employee between two dates: a twelfth of the incomes
-- of the salary book of the months between them.
CREATE PROCEDURE dbo.PL_CalcAguinaldoNicaragua @Empresa int, @TipoPlanilla int, @Empleado int, @FechaInicial varchar(8), @FechaFinal varchar(8) AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Desde datetime, @Hasta datetime;
    SET @Desde = CONVERT(datetime, @FechaInicial);
    SET @Hasta = CONVERT(datetime, @FechaFinal);
    SELECT @Empresa AS Empresa, @Empleado AS Empleado, @TipoPlanilla AS TipoPlanilla, YEAR(@Hasta) AS Ano,
           (YEAR(@Hasta) * 12 + MONTH(@Hasta)) - (YEAR(@Desde) * 12 + MONTH(@Desde)) + 1 AS Mes,
           CAST(ISNULL(SUM(L.Ingresos), 0) AS float) AS Acumulado, CAST(ROUND(ISNULL(SUM(L.Ingresos), 0) / 12, 2) AS float) AS Monto
    FROM Pl_LibroSalarios L
    WHERE L.Empresa = @Empresa AND L.Empleado = @Empleado
      AND L.Ano * 100 + L.Mes >= YEAR(@Desde) * 100 + MONTH(@Desde) AND L.Ano * 100 + L.Mes <= YEAR(@Hasta) * 100 + MONTH(@Hasta);
END
GO
-- pl_DiasAplicar: the days of the payroll type's work week (Dias_Laborados: L K M J V S D) between two dates
-- that are no company holiday (PL_ExcepcionesFeriados).
CREATE PROCEDURE dbo.pl_DiasAplicar @Empresa int, @TipoPlanilla int, @Desde varchar(8), @Hasta varchar(8) AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Dia datetime, @Fin datetime, @Laborados varchar(50), @Aplicar int;
    SET @Dia = CONVERT(datetime, @Desde);
    SET @Fin = CONVERT(datetime, @Hasta);
    SET @Aplicar = 0;
    SELECT @Laborados = ISNULL(Dias_Laborados, 'LKMJV') FROM Pl_TipoPlanilla WHERE Empresa = @Empresa AND TipoPlanilla = @TipoPlanilla;
    IF @Laborados IS NULL
        SET @Laborados = 'LKMJV';
    WHILE @Dia <= @Fin
    BEGIN
        IF CHARINDEX(SUBSTRING('LKMJVSD', DATEDIFF(day, '19000101', @Dia) % 7 + 1, 1), @Laborados) > 0
           AND NOT EXISTS (SELECT 1 FROM PL_ExcepcionesFeriados WHERE Empresa = @Empresa AND Dia = DAY(@Dia) AND Mes = MONTH(@Dia) AND ISNULL(Estado, 1) = 1)
            SET @Aplicar = @Aplicar + 1;
        SET @Dia = DATEADD(day, 1, @Dia);
    END
    SELECT @Aplicar AS Aplicar;
END
GO
-- RH_ListaAprobacionesPendientes / RH_ListaAprobacionesHistoricos: the self-service requests (RH_Autogestion)
-- of the employees who report to the approver (ReportarA), from FechaDesde to FechaHasta (yyyyMMdd, "" for
-- any) and of the request type ("" for any): those still waiting (PE, EP) or, in the history, the others but
-- the deleted (EL) in the state asked ("" for any).
CREATE PROCEDURE dbo.RH_ListaAprobacionesPendientes @Empresa int, @Empleado int, @FechaDesde varchar(20) = '', @FechaHasta varchar(20) = '', @TipoSolicitud varchar(5) = '', @Pendientes varchar(5) = 'true' AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Gestion_id, A.Empresa, A.Empleado, A.Gestion_Tipo, A.Gestion_SubTipo, A.Gestion_DiasSolicitado, A.Gestion_FechaDesde, A.Gestion_FechaHasta,
           A.Gestion_FechaSolicitud, A.Gestion_Comentario, A.Gestion_Estado, A.Gestion_FecActualizacion, CAST(ISNULL(E.DiasVac, 0) AS decimal(18,2)) AS Gestion_DiasDisponibles,
           1 AS Pendiente, 0 AS Anterior, 0 AS siguiente, CAST(ISNULL(A.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Oficina, 0) AS varchar(10)) AS UbicacionAutogestion,
           CAST(ISNULL(E.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Oficina, 0) AS varchar(10)) AS EmpleadoUbicacion,
           ISNULL(P.Descripcion, '') AS EmpleadoPuesto, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')) AS EmpleadoNombre, 'AG' AS Origen
    FROM RH_Autogestion A
    INNER JOIN PL_Empleados E ON E.Empresa = A.Empresa AND E.Empleado = A.Empleado
    LEFT JOIN PL_Puestos P ON P.id = E.Puesto
    WHERE A.Empresa = @Empresa AND E.ReportarA = @Empleado AND A.Gestion_Estado IN ('PE', 'EP')
      AND (@TipoSolicitud IS NULL OR @TipoSolicitud = '' OR A.Gestion_Tipo = @TipoSolicitud)
      AND A.Gestion_FechaDesde >= CONVERT(datetime, CASE WHEN @FechaDesde IS NULL OR @FechaDesde = '' THEN '19000101' ELSE @FechaDesde END)
      AND A.Gestion_FechaDesde <= CONVERT(datetime, CASE WHEN @FechaHasta IS NULL OR @FechaHasta = '' THEN '99991231' ELSE @FechaHasta END)
    ORDER BY A.Gestion_FechaSolicitud;
END
GO
CREATE PROCEDURE dbo.RH_ListaAprobacionesHistoricos @Empresa int, @Empleado int, @FechaDesde varchar(20) = '', @FechaHasta varchar(20) = '', @TipoSolicitud varchar(5) = '', @Estado varchar(5) = '' AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Gestion_id, A.Empresa, A.Empleado, A.Gestion_Tipo, A.Gestion_SubTipo, A.Gestion_DiasSolicitado, A.Gestion_FechaDesde, A.Gestion_FechaHasta,
           A.Gestion_FechaSolicitud, A.Gestion_Comentario, A.Gestion_Estado, A.Gestion_FecActualizacion, CAST(ISNULL(E.DiasVac, 0) AS decimal(18,2)) AS Gestion_DiasDisponibles,
           0 AS Pendiente, 0 AS Anterior, 0 AS siguiente, CAST(ISNULL(A.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(A.Oficina, 0) AS varchar(10)) AS UbicacionAutogestion,
           CAST(ISNULL(E.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Oficina, 0) AS varchar(10)) AS EmpleadoUbicacion,
           ISNULL(P.Descripcion, '') AS EmpleadoPuesto, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')) AS EmpleadoNombre, 'AG' AS Origen
    FROM RH_Autogestion A
    INNER JOIN PL_Empleados E ON E.Empresa = A.Empresa AND E.Empleado = A.Empleado
    LEFT JOIN PL_Puestos P ON P.id = E.Puesto
    WHERE A.Empresa = @Empresa AND E.ReportarA = @Empleado AND A.Gestion_Estado NOT IN ('PE', 'EP', 'EL')
      AND (@Estado IS NULL OR @Estado = '' OR A.Gestion_Estado = @Estado)
      AND (@TipoSolicitud IS NULL OR @TipoSolicitud = '' OR A.Gestion_Tipo = @TipoSolicitud)
      AND A.Gestion_FechaDesde >= CONVERT(datetime, CASE WHEN @FechaDesde IS NULL OR @FechaDesde = '' THEN '19000101' ELSE @FechaDesde END)
      AND A.Gestion_FechaDesde <= CONVERT(datetime, CASE WHEN @FechaHasta IS NULL OR @FechaHasta = '' THEN '99991231' ELSE @FechaHasta END)
    ORDER BY A.Gestion_FechaSolicitud DESC;
END
GO
-- RH_ListaAprobacionesPendientesJefe / RH_ListaAprobacionesHistoricosJefe: the same for the managers'
-- requests (RH_Autogestion_Jefe) of the employees whose manager (ReportaAJefe) is the approver.
CREATE PROCEDURE dbo.RH_ListaAprobacionesPendientesJefe @Empresa int, @Empleado int, @FechaDesde varchar(20) = '', @FechaHasta varchar(20) = '', @TipoSolicitud varchar(5) = '', @Pendientes varchar(5) = 'true' AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Gestion_id, A.Empresa, A.Empleado, A.Gestion_Tipo, A.Gestion_SubTipo, A.Gestion_DiasSolicitado, A.Gestion_FechaDesde, A.Gestion_FechaHasta,
           A.Gestion_FechaSolicitud, A.Gestion_Comentario, A.Gestion_Estado, A.Gestion_FecActualizacion, CAST(ISNULL(E.DiasVac, 0) AS decimal(18,2)) AS Gestion_DiasDisponibles,
           1 AS Pendiente, 0 AS Anterior, 0 AS siguiente, '' AS UbicacionAutogestion,
           CAST(ISNULL(E.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Oficina, 0) AS varchar(10)) AS EmpleadoUbicacion,
           ISNULL(P.Descripcion, '') AS EmpleadoPuesto, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')) AS EmpleadoNombre, 'AGJ' AS Origen
    FROM RH_Autogestion_Jefe A
    INNER JOIN PL_Empleados E ON E.Empresa = A.Empresa AND E.Empleado = A.Empleado
    LEFT JOIN PL_Puestos P ON P.id = E.Puesto
    WHERE A.Empresa = @Empresa AND E.ReportaAJefe = @Empleado AND A.Gestion_Estado IN ('PE', 'EP')
      AND (@TipoSolicitud IS NULL OR @TipoSolicitud = '' OR A.Gestion_Tipo = @TipoSolicitud)
      AND A.Gestion_FechaDesde >= CONVERT(datetime, CASE WHEN @FechaDesde IS NULL OR @FechaDesde = '' THEN '19000101' ELSE @FechaDesde END)
      AND A.Gestion_FechaDesde <= CONVERT(datetime, CASE WHEN @FechaHasta IS NULL OR @FechaHasta = '' THEN '99991231' ELSE @FechaHasta END)
    ORDER BY A.Gestion_FechaSolicitud;
END
GO
CREATE PROCEDURE dbo.RH_ListaAprobacionesHistoricosJefe @Empresa int, @Empleado int, @FechaDesde varchar(20) = '', @FechaHasta varchar(20) = '', @TipoSolicitud varchar(5) = '', @Estado varchar(5) = '' AS
BEGIN
    SET NOCOUNT ON;
    SELECT A.Gestion_id, A.Empresa, A.Empleado, A.Gestion_Tipo, A.Gestion_SubTipo, A.Gestion_DiasSolicitado, A.Gestion_FechaDesde, A.Gestion_FechaHasta,
           A.Gestion_FechaSolicitud, A.Gestion_Comentario, A.Gestion_Estado, A.Gestion_FecActualizacion, CAST(ISNULL(E.DiasVac, 0) AS decimal(18,2)) AS Gestion_DiasDisponibles,
           0 AS Pendiente, 0 AS Anterior, 0 AS siguiente, '' AS UbicacionAutogestion,
           CAST(ISNULL(E.Area, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Depto, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Seccion, 0) AS varchar(10)) + '-' + CAST(ISNULL(E.Oficina, 0) AS varchar(10)) AS EmpleadoUbicacion,
           ISNULL(P.Descripcion, '') AS EmpleadoPuesto, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')) AS EmpleadoNombre, 'AGJ' AS Origen
    FROM RH_Autogestion_Jefe A
    INNER JOIN PL_Empleados E ON E.Empresa = A.Empresa AND E.Empleado = A.Empleado
    LEFT JOIN PL_Puestos P ON P.id = E.Puesto
    WHERE A.Empresa = @Empresa AND E.ReportaAJefe = @Empleado AND A.Gestion_Estado NOT IN ('PE', 'EP', 'EL')
      AND (@Estado IS NULL OR @Estado = '' OR A.Gestion_Estado = @Estado)
      AND (@TipoSolicitud IS NULL OR @TipoSolicitud = '' OR A.Gestion_Tipo = @TipoSolicitud)
      AND A.Gestion_FechaDesde >= CONVERT(datetime, CASE WHEN @FechaDesde IS NULL OR @FechaDesde = '' THEN '19000101' ELSE @FechaDesde END)
      AND A.Gestion_FechaDesde <= CONVERT(datetime, CASE WHEN @FechaHasta IS NULL OR @FechaHasta = '' THEN '99991231' ELSE @FechaHasta END)
    ORDER BY A.Gestion_FechaSolicitud DESC;
END
GO
-- RH_AplicarGestionJefatura: the approver's answer to a manager's request: the approval is recorded with its
-- comment and the request takes the state given.
CREATE PROCEDURE dbo.RH_AplicarGestionJefatura @Empresa int, @Empleado int, @Gestion_id bigint, @Tipo varchar(5), @Estado varchar(5), @DiaHoraAplicar int, @Comentario varchar(500) AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO RH_Autogestion_Jefe_Aprobaciones (Gestion_id, Gestion_Fecha, Empresa, Empleado, Gestion_Comentario, Gestion_Estado)
    VALUES (@Gestion_id, GETDATE(), @Empresa, @Empleado, @Comentario, @Estado);
    UPDATE RH_Autogestion_Jefe SET Gestion_Estado = @Estado, Gestion_FecActualizacion = GETDATE() WHERE Gestion_id = @Gestion_id;
END
GO
-- PL_ObtenerMarcasJustificar: per employee (all of the company when 0) the first and last clock mark of each
-- weekday between the dates (PLMarca_Registro_Marcas), as "HH:mm - HH:mm".
CREATE PROCEDURE dbo.PL_ObtenerMarcasJustificar @Empresa int, @Empleado int, @FechaDesde datetime, @FechaHasta datetime AS
BEGIN
    SET NOCOUNT ON;
    SELECT E.Empresa, E.Empleado, RTRIM(ISNULL(E.Nombre, '')) + ' ' + RTRIM(ISNULL(E.Apellido1, '')) + ' ' + RTRIM(ISNULL(E.Apellido2, '')) AS Nombre,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 0 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 0 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Lunes,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 1 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 1 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Martes,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 2 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 2 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Miercoles,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 3 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 3 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Jueves,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 4 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 4 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Viernes,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 5 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 5 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Sabado,
           ISNULL(MIN(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 6 THEN CONVERT(varchar(5), M.FechaMarca, 108) END) + ' - ' + MAX(CASE WHEN DATEDIFF(day, '19000101', M.FechaMarca) % 7 = 6 THEN CONVERT(varchar(5), M.FechaMarca, 108) END), '') AS Domingo
    FROM PL_Empleados E
    INNER JOIN PLMarca_Registro_Marcas M ON M.Empresa = E.Empresa AND M.Empleado = E.Empleado
    WHERE E.Empresa = @Empresa AND (@Empleado = 0 OR E.Empleado = @Empleado) AND M.FechaMarca >= @FechaDesde AND M.FechaMarca < DATEADD(day, 1, @FechaHasta)
    GROUP BY E.Empresa, E.Empleado, E.Nombre, E.Apellido1, E.Apellido2;
END
GO
-- PL_ObtenerSemanasAJustificar: the weeks with clock marks of the employee that have no justification yet
-- (PLMarca_Justificacion_Horario_Encabezado), with their first and last day, pending ("P").
CREATE PROCEDURE dbo.PL_ObtenerSemanasAJustificar @Empresa int, @Empleado int AS
BEGIN
    SET NOCOUNT ON;
    SELECT M.Empresa, MONTH(MIN(M.FechaMarca)) AS Mes, DATEPART(week, M.FechaMarca) AS Semana, MIN(M.FechaMarca) AS HorarioID, MAX(M.FechaMarca) AS Descripcion,
           @Empleado AS Usuario, 'P' AS Estado
    FROM PLMarca_Registro_Marcas M
    WHERE M.Empresa = @Empresa AND M.Empleado = @Empleado
      AND NOT EXISTS (SELECT 1 FROM PLMarca_Justificacion_Horario_Encabezado J WHERE J.Empresa = M.Empresa AND J.Usuario = @Empleado
                      AND M.FechaMarca >= J.FechaDesde AND M.FechaMarca < DATEADD(day, 1, J.FechaHasta))
    GROUP BY M.Empresa, DATEPART(week, M.FechaMarca);
END
GO
-- RH_Promedio50Semanas: the average pay of the employee over the 50 weeks (350 days) up to FechaHasta, from the
-- incomes of the payrolls closed in that span (PL_SalarioHisto), as the pay of CantidadDias days at that daily
-- average; in the foreign currency (MonedaExtranjera = 1) at TipoCambio. Resultado = 1 also returns it as a row.
CREATE PROCEDURE dbo.RH_Promedio50Semanas @Empresa int, @Empleado int, @Monto money OUTPUT, @CantidadDias int, @FechaHasta datetime,
    @Resultado bit = 0, @MonedaExtranjera varchar(1) = '0', @TipoCambio decimal(18,4) = 1 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @Total money;
    SELECT @Total = ISNULL(SUM(Monto), 0) FROM PL_SalarioHisto
    WHERE empresa = @Empresa AND empleado = @Empleado AND Tipo = 'I' AND Hasta > DATEADD(day, -350, @FechaHasta) AND Hasta <= @FechaHasta;
    SET @Monto = ROUND(@Total / 350 * @CantidadDias, 2);
    IF @MonedaExtranjera = '1' AND @TipoCambio <> 0
        SET @Monto = ROUND(@Monto / @TipoCambio, 2);
    IF @Resultado = 1
        SELECT @Monto AS Monto;
END
GO
-- PL_GetSalario: the employee's salary of the type asked (SB base, SN net of the last payroll), as dbo.FPL_GetSalario.
CREATE PROCEDURE dbo.PL_GetSalario @Empresa int, @Empleado int, @TipoSalario varchar(5), @Salarios money OUTPUT AS
BEGIN
    SET NOCOUNT ON;
    SET @Salarios = dbo.FPL_GetSalario(@Empresa, @Empleado, @TipoSalario);
END
GO
