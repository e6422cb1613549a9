' Adds the payroll employee fields to the shared TRegEmpleado class as plain auto-properties.
' Texts start as empty strings and most dates start at 1 January 1900, so a new record has no
' Nothing in those fields. The exceptions are the nullable Integer fields and Fecha_Salida, which
' start as Nothing. NombreCompleto is the only computed member and is rebuilt on every read.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' The payroll employee (Pl_Empleados) that part 026 reads and writes, beside the fingerprint fields of TRegEmpleado.vb.
    ''' </summary>
    Partial Public Class TRegEmpleado
        Public Property Acumula_Antiguedad As Boolean
        Public Property Acumula_Vacaciones As Integer
        Public Property Acumulado As Decimal
        Public Property Adelanto_Cesantia As Boolean
        Public Property Ahorro_escolar As Boolean
        Public Property Ano As Integer
        Public Property Antiguedad_Acumula As Integer
        Public Property Antiguedad_Empresa As Integer
        Public Property Antiguedad_Reconocida As Integer
        Public Property Apartado As String = ""
        Public Property Apellido1 As String = ""
        Public Property Apellido2 As String = ""
        Public Property Aplica_Auto_Permisos As Boolean
        Public Property Aplica_Auto_Vacaciones As Boolean
        Public Property AportaMagisterio As Boolean
        Public Property ApruebaAcciones As Boolean
        Public Property Area As Integer
        Public Property Asociado As Boolean
        Public Property CambiaPassword As Boolean
        Public Property Cant_hijos As Integer
        Public Property CantidadEncargados As Integer
        Public Property CantidadEncargadosJefe As Integer
        Public Property Categoria As Integer
        Public Property Cedula As String = ""
        Public Property Conyuge As String = ""
        Public Property Cotiza_caja As Boolean
        ''' <summary>
        ''' Cta_BAnco and CuentaBanco are two separate stored properties; nothing in this class
        ''' copies one into the other.
        ''' </summary>
        Public Property Cta_BAnco As String = ""
        Public Property CuentaBanco As String = ""
        Public Property Depto As Integer
        ''' <summary>
        ''' The _l fields (Depto_l, Oficina_l, Seccion_l, area_l) are nullable beside the plain
        ''' Integer Depto, Oficina, Seccion and Area. Here Nothing means no value, which a plain
        ''' Integer cannot express because its default is 0.
        ''' </summary>
        Public Property Depto_l As Integer?
        Public Property DescripcionArea As String = ""
        Public Property DescripcionDepto As String = ""
        Public Property DescripcionOfic As String = ""
        Public Property DescripcionPuesto As String = ""
        Public Property DescripcionSec As String = ""
        Public Property DescripcionTipoP As String = ""
        ''' <summary>
        ''' Desde and Hasta are held as text, not as dates, so they are not range-checked or
        ''' compared as dates here.
        ''' </summary>
        Public Property Desde As String = ""
        Public Property DiasPendientesRH As Decimal
        ''' <summary>
        ''' The day counts are Decimal, so fractions of a day are kept exactly.
        ''' </summary>
        Public Property DiasVac As Decimal
        Public Property DiasVacaciones As Decimal
        Public Property Direccion As String = ""
        Public Property Email2 As String = ""
        Public Property Embargo As Decimal
        Public Property Empleado As Integer
        Public Property Empresa As Integer
        Public Property EmpresaNombre As String = ""
        Public Property Est_Civil As Integer
        Public Property Estado As String = ""
        ''' <summary>
        ''' 1 January 1900 is the starting value for these dates, so code that reads them sees that
        ''' date, not Nothing, when no date was set.
        ''' </summary>
        Public Property FechaFoto As Date = New Date(1900, 1, 1)
        Public Property FechaFotoRH As Date = New Date(1900, 1, 1)
        Public Property Fecha_Antiguedad As Date = New Date(1900, 1, 1)
        ''' <summary>
        ''' Fecha_Salida is the one nullable date in this class, so an employee without an exit date
        ''' holds Nothing rather than the 1900 default the other dates use.
        ''' </summary>
        Public Property Fecha_Salida As Date?
        Public Property Hasta As String = ""
        Public Property HorarioID As Integer
        Public Property Incapacitado As String = ""
        Public Property IndAdelPorc As Boolean
        Public Property IndPensionado As Boolean
        Public Property Irtra As String = ""
        Public Property Lista_Negra As Boolean
        Public Property Llave As String = ""
        Public Property Magisterio_Reparto As Boolean
        Public Property Marca_Tarjeta As Boolean
        Public Property Meses As Integer
        Public Property Moneda_Salario As Integer
        Public Property Monto As Decimal
        Public Property MontoAdelPorc As Decimal
        Public Property MontoMensualPC As Decimal
        Public Property MontoPromedio50Sem As Decimal
        Public Property MsgError As String = ""
        Public Property Muestra_DiasVacaciones As Boolean
        Public Property NIT As String = ""
        Public Property NomCompleto As String = ""
        ''' <summary>
        ''' NomCompleto and NomCompleto2 are stored values set by whoever fills the record. They are
        ''' separate from the computed NombreCompleto below.
        ''' </summary>
        Public Property NomCompleto2 As String = ""
        ''' <summary>Nombre, Apellido1 and Apellido2, each trimmed, joined by spaces.</summary>
        Public ReadOnly Property NombreCompleto As String
            Get
                ' Each part is trimmed, and a Nothing part becomes an empty string, but the two
                ' separating spaces are always added. For example, Nombre "X", Apellido1 " Y " and
                ' Apellido2 "" give "X Y " with a trailing space. Nombre comes from the other part
                ' of this partial class.
                Return Trim(Nombre) & " " & Trim(Apellido1) & " " & Trim(Apellido2)
            End Get
        End Property
        Public Property NumAsegurado As String = ""
        Public Property NumTarjeta As String = ""
        Public Property NumeroContratoPC As String = ""
        Public Property OficCtaBanco As String = ""
        Public Property Oficina As Integer
        Public Property Oficina_l As Integer?
        Public Property Password As String = ""
        Public Property PermiteSolicitudHorasExtra As Boolean
        Public Property Preliquidado As Boolean
        Public Property Prestamo_Pendiente As Boolean
        Public Property Puesto As Integer
        Public Property RHUbicacionFotos As String = ""
        Public Property RHUbicacionFotosEmpresa As String = ""
        Public Property ReportaAJefe As Integer
        Public Property ReportarA As Integer
        Public Property ReportarARelojMarcador As Integer
        Public Property SalDia As Decimal
        Public Property SalDiaAnterior As Decimal
        Public Property SalHora As Decimal
        Public Property SalarioBase As Decimal
        Public Property SalarioBaseAnterior As Decimal
        Public Property SalarioBruto As Decimal
        Public Property Salario_Base_Extranjera As Decimal
        Public Property Seccion As Integer
        Public Property Seccion_l As Integer?
        Public Property TipoBanco As String = ""
        Public Property TipoCtaBanco As Integer
        Public Property TipoJornada As Integer
        Public Property TipoPago As Integer
        Public Property TipoPlanilla As Integer
        Public Property TipoPoliza As Integer
        ''' <summary>
        ''' TipoSalario is a Short, unlike the other type codes, which are Integer; a value assigned
        ''' from an Integer must fit the Short range.
        ''' </summary>
        Public Property TipoSalario As Short
        Public Property TipoSangre As Integer
        Public Property TipoSeguro As Integer
        Public Property UbicacionFotos As String = ""
        ''' <summary>
        ''' UsuarioBloqueado and Usuario_Bloqueado are two separate Boolean properties; neither is
        ''' derived from the other here.
        ''' </summary>
        Public Property UsuarioBloqueado As Boolean
        Public Property UsuarioLDCOM As String = ""
        Public Property UsuarioLDFAS As String = ""
        Public Property UsuarioOtros As String = ""
        Public Property UsuarioSistema As String = ""
        Public Property Usuario_Bloqueado As Boolean
        ''' <summary>
        ''' Usuario_Fecha_Actualiza and Usuario_Modifica record the last change. They start at the
        ''' 1900 default and an empty string until a caller fills them.
        ''' </summary>
        Public Property Usuario_Fecha_Actualiza As Date = New Date(1900, 1, 1)
        Public Property Usuario_Modifica As String = ""
        Public Property area_l As Integer?
        Public Property email As String = ""
        Public Property fec_IniCesantia As Date = New Date(1900, 1, 1)
        Public Property fec_ingreso As Date = New Date(1900, 1, 1)
        Public Property fec_nacimiento As Date = New Date(1900, 1, 1)
        Public Property nacionalidad As String = ""
        Public Property pais As String = ""
        Public Property profesion As String = ""
        Public Property sexo As String = ""
        Public Property telefono1 As String = ""
        Public Property telefono2 As String = ""
        Public Property telefono3 As String = ""
        Public Property telefono4 As String = ""
        Public Property tipocedula As Integer
    End Class
End Namespace
