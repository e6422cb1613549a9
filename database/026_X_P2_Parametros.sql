-- Columns of payroll setup tables created by earlier scripts (014 TPlanilla over 026); sorts after them.
-- PL_ParametrosPlanilla (created in 026_RH_AumentoRetroactivo_Liquidacion.sql): the rest of a company's payroll settings (TParametrosPlanilla).
ALTER TABLE PL_ParametrosPlanilla ADD AdelantoPago int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Aguinaldo int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Ahorro_Escolar int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Aplica_AumentoRetroactivoInclusiones bit NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Aplica_Auto_Permisos bit NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Aplica_Auto_Vacaciones bit NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD AportaEspecialCCSSMAG int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD AporteAsoc int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD AporteMagisterio int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD AportePatrono int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Aporte_NormaReparto int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD AumentoRetro int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD BcoPopular int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD CCSS int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD CedJuridica varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD cedulapatrono varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Centro_Costo int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Centro_Costo2 int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Centro_Costo3 int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Centro_Costo4 int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Centro_Costo5 int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Cesantia int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD CobroJudicial int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD CtaContable int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD CuentaBanco varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD DiasAcumulaVacaciones decimal(18,2) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD DiasNoLab int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD DiasSuspencion int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD FondoCapit int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Funcionario varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD GastoPersonalDeducible decimal(18,2) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HorasDoblesRM int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HorasExtraRM int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HorasExtrasAG int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HorasExtrasDoblesAG int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HorasNoLabRM int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD HrsNoLab int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Maternidad int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD NumCliente int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD NumEnvio int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD NumPlan varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD NumTransferencia int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD OficCtaBanco varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PagoIncapacidad int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PagoPermiso int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PagoVacaciones int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD pais varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PensAliment int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PensionComp int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD PrestAsoc int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Razon varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD RebajanDiasINS varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD RebajanDiasNoLab varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD RebajoCxC int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD RebajoCxCND int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Recargo int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD ReintegroSalario int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Renta int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Sector varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Segregacion varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Sicere_Extension varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD SucCCSS varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD TipoAsiento int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD tipocedula int NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD TipoEstimacionRenta smallint NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Tipopago_PreavisoCensantia smallint NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD TipoRebajoIncapacidad smallint NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD TipoRebajoVacaciones smallint NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD TipoRebajoVacacionesLiquida smallint NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Usuario_Fecha_Actualiza datetime NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Usuario_Modifica varchar(100) NULL
GO
ALTER TABLE PL_ParametrosPlanilla ADD Vacaciones int NULL
GO
