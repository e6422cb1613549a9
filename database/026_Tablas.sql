-- Payroll and HR tables of 026_WELVAVEXPlanillas that its classes read and write beyond the other 026 scripts
-- (columns as the classes name them; types after their records).
-- PL_Auditoria (TAuditoria.cs:38).
CREATE TABLE PL_Auditoria (
    Empresa int NULL,
    Movimiento varchar(200) NULL,
    Fecha datetime NULL,
    Usuario varchar(200) NULL,
    Comentario varchar(200) NULL
)
GO
-- pl_Bono14 (TEmpleado.cs:217).
CREATE TABLE pl_Bono14 (
    Valor money NULL,
    Monto money NULL,
    Empresa int NULL,
    Empleado int NULL,
    TipoPlanilla int NULL,
    NumNomina int NULL,
    Ano int NULL,
    Meses int NULL
)
GO
-- PL_CargaIngDed_Excel (TCargaIngDedExcel.cs:50).
CREATE TABLE PL_CargaIngDed_Excel (
    Usuario_Crea varchar(200) NULL,
    Fecha_crea datetime NULL,
    IngDed int NULL,
    Tipo varchar(200) NULL,
    Estado smallint NULL,
    Usuario_aplica varchar(200) NULL,
    Fecha_Aplica datetime NULL,
    Empresa int NULL,
    ID int NULL
)
GO
-- PL_CargaIngDed_Excel_detalle (TCargaIngDedExceldetalle.cs:40).
CREATE TABLE PL_CargaIngDed_Excel_detalle (
    Nombre varchar(200) NULL,
    Empleado int NULL,
    MontoPorc money NULL,
    MontoAplica money NULL,
    Vigencia int NULL,
    Empresa int NULL,
    ID int NULL,
    Cedula varchar(200) NULL,
    IngDed int NULL,
    Tipo varchar(200) NULL
)
GO
-- Pl_ChequesGen (TPLChequesGen.cs:56).
CREATE TABLE Pl_ChequesGen (
    CtaBancaria int NULL,
    PagarA varchar(200) NULL,
    Fecha datetime NULL,
    Monto money NULL,
    Concepto varchar(200) NULL,
    FechaCierre datetime NULL,
    Empresa int NULL,
    Empleado int NULL,
    TipoPlanilla int NULL,
    NumNomina int NULL,
    TipoCheque int NULL
)
GO
-- PL_DatosINS (TDatosINS.cs:69).
CREATE TABLE PL_DatosINS (
    Empresa int NULL,
    Empleado int NULL,
    Poliza varchar(200) NULL,
    Ano int NULL,
    Mes int NULL,
    Salario money NULL,
    Dias money NULL,
    Horas float NULL,
    CodOcupacion varchar(200) NULL,
    Ubicacion varchar(200) NULL,
    Area int NULL,
    Depto int NULL,
    Seccion int NULL,
    Oficina int NULL,
    Semana int NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
-- PL_DocumentosEmbPension (TDocumentosEmbPension.cs:40).
CREATE TABLE PL_DocumentosEmbPension (
    Documento_Estado varchar(200) NULL,
    Documento_Descripcion varchar(200) NULL,
    Documento_Ubicacion varchar(200) NULL,
    Documento_Fecha_Creacion datetime NULL,
    Documento_Usuario_Creacion varchar(200) NULL,
    Documento_Fecha_Inactiva datetime NULL,
    Documento_Usuario_Inactiva varchar(200) NULL,
    Documento_Motivo_Anula varchar(200) NULL,
    Documento_Ubicacion_Guardado varchar(200) NULL,
    Empresa int NULL,
    Empleado int NULL,
    Documento_Nombre varchar(200) NULL,
    Numero_Pension int NULL
)
GO
-- pl_EmbargosPensiones (TDocumentosEmbPension.cs:222).
CREATE TABLE pl_EmbargosPensiones (
    Empresa int NULL,
    Embargo int NULL,
    Tipo varchar(200) NULL,
    Monto_inicial money NULL,
    Monto_pagar money NULL,
    Monto_restante money NULL,
    Beneficiario varchar(200) NULL,
    Alcaldia varchar(200) NULL,
    CuentaBancaria varchar(200) NULL,
    Estado varchar(200) NULL,
    ComentarioAnula varchar(200) NULL,
    UsuarioAnula varchar(200) NULL,
    FechaAnula datetime NULL,
    Monto_Aguinaldo money NULL,
    SalarioEscolar money NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Empleado int NULL
)
GO
-- PL_Empleados_Salud_Contactos (TInfoGeneral.cs:384).
CREATE TABLE PL_Empleados_Salud_Contactos (
    Contacto_Nombre varchar(200) NULL,
    Contacto_Telefono varchar(200) NULL,
    Contacto_Email varchar(200) NULL,
    Contacto_Parentesco varchar(200) NULL,
    Contacto_Direccion varchar(200) NULL,
    Empresa int NULL,
    Empleado int NULL
)
GO
-- Pl_NotasGen (TPLNotasGen.cs:38).
CREATE TABLE Pl_NotasGen (
    CtaBancaria int NULL,
    Fecha datetime NULL,
    Monto money NULL,
    Concepto varchar(200) NULL,
    FechaCierre datetime NULL,
    Empresa int NULL,
    Empleado int NULL,
    TipoPlanilla int NULL,
    NumNomina int NULL,
    TipoNota int NULL
)
GO
-- Pl_NotasGenDetalle (TPLNotasGenDetalle.cs:40).
CREATE TABLE Pl_NotasGenDetalle (
    CtaContable int NULL,
    Descripcion varchar(200) NULL,
    Credito bit NULL,
    Monto money NULL,
    Centro_Costo int NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    Empresa int NULL,
    Empleado int NULL,
    TipoPlanilla int NULL,
    NumNomina int NULL,
    TipoNota int NULL,
    Linea int NULL
)
GO
-- PL_Polizas (TPolizas.cs:71).
CREATE TABLE PL_Polizas (
    Empresa int NULL,
    id int NULL,
    Provision int NULL,
    Numero varchar(200) NULL,
    Descripcion varchar(200) NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL
)
GO
-- PL_ProvEmpleado (TProvEmpleado.cs:110).
CREATE TABLE PL_ProvEmpleado (
    Empresa int NULL,
    Empleado int NULL,
    Provision int NULL,
    TipoPlanilla int NULL,
    NumNomina int NULL,
    Monto money NULL,
    Mes int NULL,
    Ano int NULL
)
GO
-- PL_Provisiones (TCtasProvision.cs:427).
CREATE TABLE PL_Provisiones (
    id int NULL,
    Descripcion varchar(200) NULL,
    Empresa int NULL,
    Cuenta_Gasto int NULL,
    Aplica varchar(200) NULL,
    CtaContable int NULL,
    Porcentaje money NULL,
    Centro_Costo int NULL,
    Porcentaje_Pensionados money NULL,
    MontoMaximoDeduccion money NULL,
    Excluye_EmpleadosMagisterio bit NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL
)
GO
-- PL_RangoReparto (TRangoReparto.cs:37).
CREATE TABLE PL_RangoReparto (
    Hasta money NULL,
    Porcentaje money NULL,
    Empresa int NULL,
    Tipo varchar(200) NULL,
    Consecutivo int NULL,
    Desde money NULL
)
GO
-- PL_RangosEmbargo (TRangosEmbargo.cs:36).
CREATE TABLE PL_RangosEmbargo (
    Hasta money NULL,
    Porcentaje money NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Desde money NULL,
    Consecutivo int NULL
)
GO
-- Pl_RangosRenta (TRangosRenta.cs:49).
CREATE TABLE Pl_RangosRenta (
    Hasta money NULL,
    Porcentaje money NULL,
    Base money NULL,
    Exceso money NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    Desde money NULL,
    Consecutivo int IDENTITY(1,1) NOT NULL
)
GO
-- PL_SalarioActual (TDetalleSalario.cs:151).
CREATE TABLE PL_SalarioActual (
    Empresa int NULL,
    Empleado int NULL,
    TipoPlanilla int NULL,
    Prioridad int NULL,
    Tipo varchar(1) NULL,
    Cantidad money NULL,
    NumNomina int NULL,
    IngresoDeduccion int NULL,
    Hasta datetime NULL,
    IndPorcMonto varchar(1) NULL,
    Porcentaje money NULL,
    Monto money NULL,
    Vigencia int NULL,
    Distribuido bit NULL,
    Excluido_CS bit NULL,
    TipoClasificacion varchar(200) NULL
)
GO
-- PL_Sicere (TSicere.cs:49).
CREATE TABLE PL_Sicere (
    OrdenCambio int NULL,
    TipoCambio varchar(200) NULL,
    NumJornada varchar(200) NULL,
    ClaseJornada varchar(200) NULL,
    CodigoCambio varchar(200) NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    TipoSeguro varchar(200) NULL,
    TipoIdentificacion int NULL,
    Identificacion varchar(200) NULL,
    Salario money NULL,
    Empresa int NULL,
    Empleado int NULL,
    Ano int NULL,
    Mes int NULL,
    Linea int NULL
)
GO
-- PL_TablaLiquidacion (TTablaLiquidacion.cs:40).
CREATE TABLE PL_TablaLiquidacion (
    Valor float NULL,
    Desde int NULL,
    Hasta int NULL,
    BasePromedioDias money NULL,
    Usuario_Modifica varchar(200) NULL,
    Usuario_Fecha_Actualiza datetime NULL,
    id int IDENTITY(1,1) NOT NULL,
    Tipo int NULL
)
GO
-- PLMarca_Asignacion_Horario_x_Empleado (THorarioMarcasAsignacion.cs:86).
CREATE TABLE PLMarca_Asignacion_Horario_x_Empleado (
    HorarioID int NULL,
    FechaActualizacion datetime NULL,
    FechaInicial datetime NULL,
    FechaFinal datetime NULL,
    UsuarioModifica varchar(200) NULL,
    Empresa int NULL,
    Empleado int NULL,
    FechaCreacion datetime NULL,
    Descripcion varchar(200) NULL,
    Activo bit NULL,
    TipoJornada int NULL
)
GO
-- PLMarca_Justificacion_Horario_Detalle (THorarioMarcasJustificacionDeta.cs:99).
CREATE TABLE PLMarca_Justificacion_Horario_Detalle (
    Empresa int NULL,
    Empleado int NULL,
    JustificacionID int NULL,
    JustificacionDetalleID int NULL,
    Semana int NULL,
    Dia varchar(200) NULL,
    FechaMarca datetime NULL,
    Estado varchar(200) NULL,
    HorasLaborables int NULL,
    HorasLaboradas int NULL,
    Justificacion varchar(200) NULL
)
GO
-- PLMarca_Justificacion_Horario_Encabezado (THorarioMarcasJustificacion.cs:71).
CREATE TABLE PLMarca_Justificacion_Horario_Encabezado (
    Estado varchar(200) NULL,
    Empresa int NULL,
    JustificacionID int NULL,
    Usuario int NULL,
    Mes int NULL,
    Semana int NULL,
    FechaRevision datetime NULL,
    FechaJustificacion datetime NULL,
    FechaDesde datetime NULL,
    FechaHasta datetime NULL
)
GO
-- PLMarca_Registro_Marcas (THorarioMarcasIngreso.cs:87).
CREATE TABLE PLMarca_Registro_Marcas (
    FechaMarca datetime NULL,
    Empresa int NULL,
    Empleado int NULL,
    Dia varchar(200) NULL,
    RegistroID int NULL
)
GO
-- RH_DocumentosxEmpleado (TInfoGeneral.cs:462).
CREATE TABLE RH_DocumentosxEmpleado (
    Documento_Nombre varchar(200) NULL,
    Documento_Descripcion varchar(200) NULL,
    Documento_Fecha_Obtencion datetime NULL,
    Empresa int NULL,
    TipoDocumento_id int NULL,
    Documento_GradoId int NULL,
    Empleado int NULL,
    Documento_Estado varchar(200) NULL
)
GO
-- RH_Grados (TInfoGeneral.cs:465).
CREATE TABLE RH_Grados (
    Grado_Nombre varchar(200) NULL,
    Empresa int NULL,
    Grado_Id int NULL,
    Grado_MostrarAutogestion bit NULL
)
GO
-- RH_Tipo_Documentos (TInfoGeneral.cs:460).
CREATE TABLE RH_Tipo_Documentos (
    Descripcion varchar(200) NULL,
    Empresa int NULL,
    Id int NULL
)
GO
-- rh_vacaciones (TDetalleAccion.cs:353).
CREATE TABLE rh_vacaciones (
    empleado int NULL,
    Numero int NULL,
    Desde datetime NULL,
    Hasta datetime NULL,
    CantDias float NULL,
    CantPendiente float NULL,
    empresa int NULL
)
GO
-- RM_Control_Entradas_Encabezado (TControlEntradasEncabezado.cs:36).
CREATE TABLE RM_Control_Entradas_Encabezado (
    HorasExtra money NULL,
    HorasNoLab money NULL,
    HorasDobles money NULL,
    Ajuste money NULL,
    Estado varchar(200) NULL,
    Comentario varchar(200) NULL,
    Fecha_Crea datetime NULL,
    Usuario_Crea varchar(200) NULL,
    Fecha_AplicaRM datetime NULL,
    NominaAplicaRM int NULL,
    Usuario_AplicaRM varchar(200) NULL,
    Fecha_AplicaPL datetime NULL,
    NominaAplicaPL int NULL,
    Usuario_AplicaPL varchar(200) NULL,
    ID bigint IDENTITY(1,1) NOT NULL,
    Empresa int NULL,
    Sucursal int NULL,
    Empleado int NULL
)
GO
-- Pl_ChequesGenDetalle: the accounting lines of a generated payroll cheque (TPLChequesGenDetalle, TRegPLChequesGenDetalle).
CREATE TABLE Pl_ChequesGenDetalle (
    Empresa int NOT NULL,
    Empleado int NOT NULL,
    TipoPlanilla int NOT NULL,
    NumNomina int NOT NULL,
    TipoCheque int NOT NULL,
    Linea int NOT NULL,
    CtaContable int NULL,
    Descripcion varchar(200) NULL,
    Credito bit NULL,
    Monto decimal(18,4) NULL,
    Centro_Costo int NULL,
    Centro_Costo2 int NULL,
    Centro_Costo3 int NULL,
    Centro_Costo4 int NULL,
    Centro_Costo5 int NULL,
    CONSTRAINT PK_Pl_ChequesGenDetalle PRIMARY KEY (Empresa, Empleado, TipoPlanilla, NumNomina, TipoCheque, Linea)
)
GO
-- RH_Autogestion_Jefe_Aprobaciones: the approvals of a manager's request (TAutogestion with origin AGJ, TAutogestionJefe).
CREATE TABLE RH_Autogestion_Jefe_Aprobaciones (
    Gestion_id bigint NOT NULL,
    Gestion_Fecha datetime NULL,
    Empresa int NULL,
    Empleado int NULL,
    Gestion_Comentario varchar(500) NULL,
    Gestion_Estado varchar(5) NULL
)
GO
