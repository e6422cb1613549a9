/*
 * Holds plain record classes that only carry values between other code: each has public
 * auto-properties and a parameterless constructor that puts most of its fields into a known
 * starting state, and none has other methods or shared state. Numbers start at zero, strings at
 * empty text, flags at false, and dates at 1 January 1900. So a date still equal to 1 January 1900
 * means the constructor value was never replaced. A few fields are left out of their constructors:
 * strings among them start as null, and callers that read them without a null check must set them
 * first. Most classes also carry a MsgError string that starts empty.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
	/// <summary>
	/// Record with thirteen numbered decimal balance slots, Saldo_00 through Saldo_12, plus a
	/// period start and end. TRegPresupuesto and TRegPresupuestoHist have only Saldo_01 to
	/// Saldo_12, so code copying balances between these classes must map the slots by name and
	/// handle Saldo_00 on its own.
	/// </summary>
	public class TRegCatalogoxCentroCostoHist
	{
		public int Empresa { get; set; }
		public DateTime InicioPeriodo { get; set; }
		public DateTime FinPeriodo { get; set; }
		public int ID { get; set; }
		public int Centro_Costo { get; set; }
		public decimal Saldo_00 { get; set; }
		public decimal Saldo_01 { get; set; }
		public decimal Saldo_02 { get; set; }
		public decimal Saldo_03 { get; set; }
		public decimal Saldo_04 { get; set; }
		public decimal Saldo_05 { get; set; }
		public decimal Saldo_06 { get; set; }
		public decimal Saldo_07 { get; set; }
		public decimal Saldo_08 { get; set; }
		public decimal Saldo_09 { get; set; }
		public decimal Saldo_10 { get; set; }
		public decimal Saldo_11 { get; set; }
		public decimal Saldo_12 { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// Each of the thirteen balances starts at 0.0m, so an object that has not been filled sums
		/// to zero rather than failing. InicioPeriodo, FinPeriodo and Fecha_Actualizacion all get
		/// the 1900 date.
		/// </summary>
		public TRegCatalogoxCentroCostoHist()
		{
			Empresa = 0;
			InicioPeriodo = new DateTime(1900, 1, 1);
			FinPeriodo = new DateTime(1900, 1, 1);
			ID = 0;
			Centro_Costo = 0;
			Saldo_00 = 0.0m;
			Saldo_01 = 0.0m;
			Saldo_02 = 0.0m;
			Saldo_03 = 0.0m;
			Saldo_04 = 0.0m;
			Saldo_05 = 0.0m;
			Saldo_06 = 0.0m;
			Saldo_07 = 0.0m;
			Saldo_08 = 0.0m;
			Saldo_09 = 0.0m;
			Saldo_10 = 0.0m;
			Saldo_11 = 0.0m;
			Saldo_12 = 0.0m;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Record linking Empresa, Usuario_Id, Rol_Id and Cuenta. The two id fields are short, so
	/// values above 32767 cannot be stored in them.
	/// </summary>
	public class TRegCatalogoRestriccionFAS
	{
		public int Empresa { get; set; }
		public short Usuario_Id { get; set; }
		public short Rol_Id { get; set; }
		public int Cuenta { get; set; }
		public string Nombre { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// Nombre is not set here, so a new object has Nombre equal to null, not empty text, unlike
		/// the other strings in this file's constructors.
		/// </summary>
		public TRegCatalogoRestriccionFAS()
		{
			Empresa = 0;
			Usuario_Id = 0;
			Rol_Id = 0;
			Cuenta = 0;
			MsgError = "";
		}
	}

	/// <summary>
	/// Same field layout as TRegCentrosUtilidad: ID, Empresa, Numero, three text fields and two
	/// update stamps. Neither class shares a base with the other, so a change to one is not carried
	/// to the other.
	/// </summary>
	public class TRegCentrosCost
	{
		public int ID { get; set; }
		public int Empresa { get; set; }
		public int Numero { get; set; }
		public string Nombre { get; set; }
		public string Titulo { get; set; }
		public string Descripcion { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string MsgError { get; set; }
		public TRegCentrosCost()
		{
			ID = 0;
			Empresa = 0;
			Numero = 0;
			Nombre = "";
			Titulo = "";
			Descripcion = "";
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Field for field the same shape as TRegCentrosCost, with the same constructor defaults.
	/// </summary>
	public class TRegCentrosUtilidad
	{
		public int ID { get; set; }
		public int Empresa { get; set; }
		public int Numero { get; set; }
		public string Nombre { get; set; }
		public string Titulo { get; set; }
		public string Descripcion { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string MsgError { get; set; }
		public TRegCentrosUtilidad()
		{
			ID = 0;
			Empresa = 0;
			Numero = 0;
			Nombre = "";
			Titulo = "";
			Descripcion = "";
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Holds two decimal amounts, Monto1 and Monto2, for one cuenta and PeriodoIni. The lower-case
	/// cuenta property differs from the Cuenta spelling used in the other classes, which matters to
	/// any code that maps columns by name.
	/// </summary>
	public class TRegCierreFiscal
	{
		public int Empresa { get; set; }
		public DateTime PeriodoIni { get; set; }
		public int cuenta { get; set; }
		public decimal Monto1 { get; set; }
		public decimal Monto2 { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegCierreFiscal()
		{
			Empresa = 0;
			PeriodoIni = new DateTime(1900, 1, 1);
			cuenta = 0;
			Monto1 = 0.0m;
			Monto2 = 0.0m;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Every property is given a value in this constructor, including Aplica set to false and
	/// Usuario set to empty text.
	/// </summary>
	public class TRegContabilidad
	{
		public int Empresa { get; set; }
		public string Nombre { get; set; }
		public DateTime Inicio { get; set; }
		public DateTime Fecha { get; set; }
		public bool Aplica { get; set; }
		public string Usuario { get; set; }
		public int Numero { get; set; }
		public string MsgError { get; set; }
		public TRegContabilidad()
		{
			Empresa = 0;
			Nombre = "";
			Inicio = new DateTime(1900, 1, 1);
			Numero = 0;
			MsgError = "";
			Fecha = new DateTime(1900, 1, 1);
			Aplica = false;
			Usuario = "";
		}
	}

	/// <summary>
	/// The counter property is named value in lower case. Inside its own setter, the keyword value
	/// would refer to the incoming argument, but here the name is only used as an ordinary
	/// auto-property.
	/// </summary>
	public class TRegContadores
	{
		public int Empresa { get; set; }
		public DateTime InicioPeriodo { get; set; }
		public string Nombre { get; set; }
		/// <summary>
		/// Starts at 0 for a new object.
		/// </summary>
		public int value { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegContadores()
		{
			Empresa = 0;
			InicioPeriodo = new DateTime(1900, 1, 1);
			Nombre = "";
			value = 0;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Line record keyed by Asiento and Linea. It carries Monto together with separate Debe and
	/// Haber amounts and a Credito flag. Nothing here keeps those four consistent: all start at
	/// zero or false, and each is set on its own.
	/// </summary>
	public class TRegDetalleAsiento
	{
		public int Asiento { get; set; }
		public int Linea { get; set; }
		public int Cuenta { get; set; }
		public decimal Monto { get; set; }
		public decimal Haber { get; set; }
		public decimal Debe { get; set; }
		public bool Credito { get; set; }
		public string Referencia { get; set; }
		public string Referencia2 { get; set; }
		/// <summary>
		/// Declared nullable, yet the constructor sets it to 1 January 1900. A new object therefore
		/// has HasValue true, and a test for null will not find an unset date.
		/// </summary>
		public DateTime? Fecha { get; set; }
		public string Documento { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public int Centro_Costo { get; set; }
		public int TipoDoc { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// CuentaStr, NombreCuenta and Centro_CostoStr sit beside the numeric Cuenta and
		/// Centro_Costo. They are independent properties, so setting one does not update its
		/// numeric partner.
		/// </summary>
		public string CuentaStr { get; set; }
		public string NombreCuenta { get; set; }
		public string Centro_CostoStr { get; set; }
		/// <summary>
		/// pNumero starts as empty text in the constructor below.
		/// </summary>
		public string pNumero { get; set; }
		public TRegDetalleAsiento()
		{
			Asiento = 0;
			Linea = 0;
			Cuenta = 0;
			Monto = Decimal.Zero;
			Debe = Decimal.Zero;
			Haber = Decimal.Zero;
			Credito = false;
			Referencia = "";
			Referencia2 = "";
			Fecha = new DateTime(1900, 1, 1);
			Documento = "";
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Centro_Costo = 0;
			TipoDoc = 0;
			MsgError = "";
			CuentaStr = "";
			NombreCuenta = "";
			Centro_CostoStr = "";
			pNumero = "";
		}
	}

	/// <summary>
	/// Minimal pair of Centro and Cuenta with an update date. No rule here stops two objects from
	/// holding the same pair.
	/// </summary>
	public class TRegDetalleCentroCostos
	{
		public int Centro { get; set; }
		public int Cuenta { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegDetalleCentroCostos()
		{
			Centro = 0;
			Cuenta = 0;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Porcentaje is an int, so only whole percentages can be held. A share such as 12.5 would have
	/// to be rounded before it is stored.
	/// </summary>
	public class TRegDetalleCentroUtilidad
	{
		public int Centro { get; set; }
		public int TipoRef { get; set; }
		public int Referencia { get; set; }
		public int Porcentaje { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegDetalleCentroUtilidad()
		{
			Centro = 0;
			TipoRef = 0;
			Referencia = 0;
			Porcentaje = 0;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Line record with the same Cuenta, Monto, Credito, Centro_Costo and TipoDoc fields as
	/// TRegDetalleAsiento, but its date and document fields are spelled fecha and documento in
	/// lower case. Its fecha is a plain DateTime, not nullable.
	/// </summary>
	public class TRegDetalleInterfazAuxiliares
	{
		public int Empresa { get; set; }
		public int ID { get; set; }
		public int Linea { get; set; }
		public int Cuenta { get; set; }
		public decimal Monto { get; set; }
		public string Descripcion { get; set; }
		public bool Credito { get; set; }
		public DateTime fecha { get; set; }
		public string documento { get; set; }
		public int Centro_Costo { get; set; }
		public int TipoDoc { get; set; }
		public string MsgError { get; set; }
		public TRegDetalleInterfazAuxiliares()
		{
			Empresa = 0;
			ID = 0;
			Linea = 0;
			Cuenta = 0;
			Monto = 0.00m;
			Descripcion = "";
			Credito = false;
			fecha = new DateTime(1900, 1, 1);
			documento = "";
			Centro_Costo = 0;
			TipoDoc = 0;
			MsgError = "";
		}
	}

	/// <summary>
	/// Uses separate Credito and Debito decimal amounts instead of a single amount with a flag, as
	/// TRegDetalleAsiento does. Fecha is nullable, but it starts at the 1900 date.
	/// </summary>
	public class TRegDetallePlantillas
	{
		public int Plantilla { get; set; }
		public int Linea { get; set; }
		public int Cuenta { get; set; }
		public DateTime? Fecha { get; set; }
		public string Documento { get; set; }
		public string Descripcion { get; set; }
		public decimal Credito { get; set; }
		public decimal Debito { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public int Centro_Costo { get; set; }
		public string CuentaStr { get; set; }
		public string NombreCuenta { get; set; }
		public string Centro_CostoStr { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// MsgError is not set in this constructor, so a new object has MsgError equal to null, not
		/// empty text. A caller testing it with Length or an equality check against "" must allow
		/// for null.
		/// </summary>
		public TRegDetallePlantillas()
		{
			Plantilla = 0;
			Linea = 0;
			Cuenta = 0;
			Fecha = new DateTime(1900, 1, 1);
			Documento = "";
			Descripcion = "";
			Credito = Decimal.Zero;
			Debito = Decimal.Zero;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Centro_Costo = 0;
			CuentaStr = "";
			Centro_CostoStr = "";
			NombreCuenta = "";
		}
	}

	/// <summary>
	/// Fecha_Ultima_Actualizacion is the only update stamp in this file not named
	/// Fecha_Actualizacion.
	/// </summary>
	public class TRegEmpresasImagen
	{
		public int Consecutivo { get; set; }
		public int Empresa { get; set; }
		public string Nombre { get; set; }
		public DateTime Fecha_Ultima_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegEmpresasImagen()
		{
			Consecutivo = 0;
			Empresa = 0;
			Nombre = "";
			Fecha_Ultima_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Only record in this file without a MsgError property. It holds just an Id and a Fecha.
	/// </summary>
	public class TRegEncabezadoAsientoMayoriza
	{
		public int Id { get; set; }
		public DateTime Fecha { get; set; }
		public TRegEncabezadoAsientoMayoriza()
		{
			Id = 0;
			Fecha = new DateTime(1900, 1, 1);
		}
	}

	/// <summary>
	/// FechaIni, FechaFin and FechaAct are nullable, but all three start at 1 January 1900. A new
	/// object therefore reports a date range from 1900 to 1900, not an empty range.
	/// </summary>
	public class TRegEncaPlantillas
	{
		public int ID { get; set; }
		public int Empresa { get; set; }
		public int Tipo { get; set; }
		public string Nombre { get; set; }
		public string Descripcion { get; set; }
		public int Tipo_Asiento { get; set; }
		public bool Aprobado { get; set; }
		public string Comentario { get; set; }
		/// <summary>
		/// Recurrencia and Aprobado both start false.
		/// </summary>
		public bool Recurrencia { get; set; }
		public DateTime? FechaIni { get; set; }
		public DateTime? FechaFin { get; set; }
		public DateTime? FechaAct { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string MsgError { get; set; }
		public TRegEncaPlantillas()
		{
			ID = 0;
			Empresa = 0;
			Tipo = 0;
			Nombre = "";
			Descripcion = "";
			Tipo_Asiento = 0;
			Aprobado = false;
			Comentario = "";
			Recurrencia = false;
			FechaIni = new DateTime(1900, 1, 1);
			FechaFin = new DateTime(1900, 1, 1);
			FechaAct = new DateTime(1900, 1, 1);
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Asiento_ID and Total are int, so Total can hold only whole numbers. Terminado starts false
	/// and IdModulo starts at 0.
	/// </summary>
	public class TRegInterfazAuxiliares
	{
		public int Empresa { get; set; }
		public int ID { get; set; }
		public int Tipo { get; set; }
		public DateTime Fecha { get; set; }
		public string Descripcion { get; set; }
		public bool Terminado { get; set; }
		public int IdModulo { get; set; }
		public string MsgError { get; set; }
		public int Asiento_ID { get; set; }
		public int Total { get; set; }
		public TRegInterfazAuxiliares()
		{
			Empresa = 0;
			ID = 0;
			Tipo = 0;
			Fecha = new DateTime(1900, 1, 1);
			Descripcion = "";
			Terminado = false;
			IdModulo = 0;
			MsgError = "";
			Asiento_ID = 0;
			Total = 0;
		}
	}

	/// <summary>
	/// Both Fecha_Cierre and Ultima_Modificacion start at 1 January 1900. MsgError uses
	/// String.Empty, which has the same value as the "" used by the other constructors.
	/// </summary>
	public class TRegMesesCerrados
	{
		public int Empresa { get; set; }
		public DateTime Periodo { get; set; }
		public DateTime Fecha_Cierre { get; set; }
		public string Usuario { get; set; }
		public DateTime Ultima_Modificacion { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string MsgError { get; set; }
		public TRegMesesCerrados()
		{
			Empresa = 0;
			Periodo = new DateTime(1900, 1, 1);
			Fecha_Cierre = new DateTime(1900, 1, 1);
			Usuario = "";
			Ultima_Modificacion = new DateTime(1900, 1, 1);
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			MsgError = String.Empty;
		}
	}

	/// <summary>
	/// Pairs a Modulo_Constante number with two text fields, Modulo_Nombre and Modulo_Despliegue.
	/// All three start empty or zero.
	/// </summary>
	public class TRegModulosConcilia
	{
		public string Modulo_Nombre { get; set; }
		public int Modulo_Constante { get; set; }
		public string Modulo_Despliegue { get; set; }
		public string MsgError { get; set; }
		public TRegModulosConcilia()
		{
			Modulo_Nombre = "";
			Modulo_Constante = 0;
			Modulo_Despliegue = "";
			MsgError = "";
		}
	}

	/// <summary>
	/// Holds report settings as strings, two numeric settings and the usual update stamps.
	/// </summary>
	public class TRegParametros
	{
		public int Empresa { get; set; }
		public int TipoAsiento { get; set; }
		public int EstadAsienInterface { get; set; }
		public string CaractReport { get; set; }
		public string RepAsientos { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Rep_BalanceSit { get; set; }
		public string Rep_DiarioGral { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string Rep_AsientoDiario { get; set; }
		public string Rep_EstadoResult { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// CedulaJuridicaLbl and CedulaJuridicaValor are not set in the constructor below, so they
		/// start as null while every other string here starts with text.
		/// </summary>
		public string CedulaJuridicaLbl { get; set; }
		public string CedulaJuridicaValor { get; set; }
		public TRegParametros()
		{
			Empresa = 0;
			TipoAsiento = 0;
			EstadAsienInterface = 0;
			// CaractReport and RepAsientos start as the text "0.00", not as empty text. Code that
			// treats an empty string as "not set" will see these two as already set on a new
			// object.
			CaractReport = "0.00";
			RepAsientos = "0.00";
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Rep_BalanceSit = "";
			Rep_DiarioGral = "";
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			Rep_AsientoDiario = "";
			Rep_EstadoResult = "";
			MsgError = "";
		}
	}

	/// <summary>
	/// Twelve monthly decimal slots, Saldo_01 to Saldo_12, with no Saldo_00. Also holds a Cargado
	/// flag that starts false and a Centro_Costo that starts at 0.
	/// </summary>
	public class TRegPresupuesto
	{
		public int Empresa { get; set; }
		public int Cuenta { get; set; }
		public decimal Saldo_01 { get; set; }
		public decimal Saldo_02 { get; set; }
		public decimal Saldo_03 { get; set; }
		public decimal Saldo_04 { get; set; }
		public decimal Saldo_05 { get; set; }
		public decimal Saldo_06 { get; set; }
		public decimal Saldo_07 { get; set; }
		public decimal Saldo_08 { get; set; }
		public decimal Saldo_09 { get; set; }
		public decimal Saldo_10 { get; set; }
		public decimal Saldo_11 { get; set; }
		public decimal Saldo_12 { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public bool Cargado { get; set; }
		public int Centro_Costo { get; set; }
		public string MsgError { get; set; }
		public TRegPresupuesto()
		{
			Empresa = 0;
			Cuenta = 0;
			Saldo_01 = 0.0m;
			Saldo_02 = 0.0m;
			Saldo_03 = 0.0m;
			Saldo_04 = 0.0m;
			Saldo_05 = 0.0m;
			Saldo_06 = 0.0m;
			Saldo_07 = 0.0m;
			Saldo_08 = 0.0m;
			Saldo_09 = 0.0m;
			Saldo_10 = 0.0m;
			Saldo_11 = 0.0m;
			Saldo_12 = 0.0m;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Cargado = false;
			Centro_Costo = 0;
			MsgError = "";
		}
	}

	/// <summary>
	/// Same twelve slots as TRegPresupuesto, with a period start and end added and no Cargado flag.
	/// </summary>
	public class TRegPresupuestoHist
	{
		public int Empresa { get; set; }
		public DateTime InicioPeriodo { get; set; }
		public DateTime FinPeriodo { get; set; }
		public int Cuenta { get; set; }
		public decimal Saldo_01 { get; set; }
		public decimal Saldo_02 { get; set; }
		public decimal Saldo_03 { get; set; }
		public decimal Saldo_04 { get; set; }
		public decimal Saldo_05 { get; set; }
		public decimal Saldo_06 { get; set; }
		public decimal Saldo_07 { get; set; }
		public decimal Saldo_08 { get; set; }
		public decimal Saldo_09 { get; set; }
		public decimal Saldo_10 { get; set; }
		public decimal Saldo_11 { get; set; }
		public decimal Saldo_12 { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public int Centro_Costo { get; set; }
		public string MsgError { get; set; }
		public TRegPresupuestoHist()
		{
			Empresa = 0;
			InicioPeriodo = new DateTime(1900, 1, 1);
			FinPeriodo = new DateTime(1900, 1, 1);
			Cuenta = 0;
			Saldo_01 = 0.0m;
			Saldo_02 = 0.0m;
			Saldo_03 = 0.0m;
			Saldo_04 = 0.0m;
			Saldo_05 = 0.0m;
			Saldo_06 = 0.0m;
			Saldo_07 = 0.0m;
			Saldo_08 = 0.0m;
			Saldo_09 = 0.0m;
			Saldo_10 = 0.0m;
			Saldo_11 = 0.0m;
			Saldo_12 = 0.0m;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Centro_Costo = 0;
			MsgError = "";
		}
	}

	/// <summary>
	/// Dimension_Activa starts false, so a newly built object reads as inactive until a caller sets
	/// the flag.
	/// </summary>
	public class TRegSAPDimensiones
	{
		public int Empresa { get; set; }
		public int Dimension_ID { get; set; }
		public string Dimension_Nombre { get; set; }
		public bool Dimension_Activa { get; set; }
		public string MsgError { get; set; }
		public TRegSAPDimensiones()
		{
			Empresa = 0;
			Dimension_ID = 0;
			Dimension_Nombre = "";
			Dimension_Activa = false;
			MsgError = "";
		}
	}

	/// <summary>
	/// OrdenadoX and OrdenFiscal are two separate int sort keys, and both start at 0.
	/// </summary>
	public class TRegSubTiposCuentas
	{
		public int ID { get; set; }
		public int Tipo { get; set; }
		public int Empresa { get; set; }
		public string Nombre { get; set; }
		public int OrdenadoX { get; set; }
		public int OrdenFiscal { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string MsgError { get; set; }
		public TRegSubTiposCuentas()
		{
			ID = 0;
			Tipo = 0;
			Empresa = 0;
			Nombre = "";
			OrdenadoX = 0;
			OrdenFiscal = 0;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// Mensual and Auxiliar are independent flags. Both start false, and nothing here stops both
	/// from being true at once.
	/// </summary>
	public class TRegTipoAsientos
	{
		public int ID { get; set; }
		public int Empresa { get; set; }
		public string Nombre { get; set; }
		public bool Mensual { get; set; }
		public bool Auxiliar { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public string Usuario_Modifica { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string MsgError { get; set; }
		public TRegTipoAsientos()
		{
			ID = 0;
			Empresa = 0;
			Nombre = "";
			Mensual = false;
			Auxiliar = false;
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Modifica = "";
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			MsgError = "";
		}
	}

	/// <summary>
	/// TipoCambio and Venta are double, while amounts elsewhere in this file are decimal.
	/// Arithmetic that mixes them with decimal values needs an explicit conversion, and double
	/// values carry binary rounding.
	/// </summary>
	public class TRegTipoCambio
	{
		public int Empresa { get; set; }
		public int Moneda { get; set; }
		public double TipoCambio { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public DateTime Fecha { get; set; }
		/// <summary>
		/// Compra is a bool, not an amount like Venta. It starts false.
		/// </summary>
		public bool Compra { get; set; }
		public double Venta { get; set; }
		public string MsgError { get; set; }
		public TRegTipoCambio()
		{
			Fecha = new DateTime(1900, 1, 1);
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Empresa = 0;
			Moneda = 0;
			TipoCambio = 0;
			Compra = false;
			Venta = 0;
			MsgError = "";
		}
	}

	/// <summary>
	/// Record with several separate name parts, identification fields and three flags, each flag
	/// starting false.
	/// </summary>
	public class TRegCXCAgentes
	{
		public int ID { get; set; }
		public int Empresa { get; set; }
		public int Tipo { get; set; }
		public string Codigo { get; set; }
		/// <summary>
		/// Nombre1 is not set in the constructor below, so it starts as null, while Nombre starts
		/// as empty text.
		/// </summary>
		public string Nombre1 { get; set; }
		public string Nombre { get; set; }
		public string Apellido1 { get; set; }
		public string Apellido2 { get; set; }
		public bool Comision_Venta { get; set; }
		public bool Comision_Cobro { get; set; }
		public int Moneda { get; set; }
		public string Comentario { get; set; }
		public bool PasaFacturas { get; set; }
		public DateTime Fecha_Actualizacion { get; set; }
		public DateTime Usuario_Fecha_Actualiza { get; set; }
		public string Usuario_Modifica { get; set; }
		public string Tipo_Identificacion { get; set; }
		public string Cedula { get; set; }
		public string MsgError { get; set; }
		/// <summary>
		/// Sets every property except Nombre1. The order of assignments has no effect, since each
		/// one touches only its own property.
		/// </summary>
		public TRegCXCAgentes()
		{
			ID = 0;
			Empresa = 0;
			Tipo = 0;
			Moneda = 0;
			Nombre = "";
			Codigo = "";
			Cedula = "";
			Comentario = "";
			Apellido1 = "";
			Apellido2 = "";
			Usuario_Modifica = "";
			Fecha_Actualizacion = new DateTime(1900, 1, 1);
			Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
			Tipo_Identificacion = "";
			Comision_Venta = false;
			Comision_Cobro = false;
			PasaFacturas = false;
			MsgError = "";
		}
	}

}
