/*
 * Holds one company's payroll parameters as a flat record with no logic besides its constructor.
 * Most members are int fields named after payroll items, from Cesantia and Vacaciones through
 * CCSS, Renta and PagoIncapacidad, followed by text for bank and employer data, short-typed
 * selectors, flags, decimal amounts, cost-center slots and audit fields. The constructor zeroes
 * every int, short and decimal, empties every string, clears every flag and sets the update date
 * to 1 January 1900, so a new record has no null strings.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParametrosPlanilla
    {
        public int Empresa { get; set; }
        /// <summary>
        /// CtaContable through PagoIncapacidad are plain ints with zero as default; the type does
        /// not say whether zero means unassigned, so each caller settles that meaning itself.
        /// </summary>
        public int CtaContable { get; set; }
        public int Cesantia { get; set; }
        public int Vacaciones { get; set; }
        public int Aguinaldo { get; set; }
        public int FondoCapit { get; set; }
        public int Ordinario { get; set; }
        public int ReintegroSalario { get; set; }
        public int PagoVacaciones { get; set; }
        public int Maternidad { get; set; }
        public int DiasNoLab { get; set; }
        public int HrsNoLab { get; set; }
        public int DiasSuspencion { get; set; }
        public int PagoPermiso { get; set; }
        public int AumentoRetro { get; set; }
        public int CCSS { get; set; }
        public int BcoPopular { get; set; }
        public int Renta { get; set; }
        public int PrestAsoc { get; set; }
        public int AporteAsoc { get; set; }
        public int AportePatrono { get; set; }
        public int PensAliment { get; set; }
        public int CobroJudicial { get; set; }
        public int PensionComp { get; set; }
        public int AdelantoPago { get; set; }
        public int PagoIncapacidad { get; set; }
        /// <summary>
        /// CuentaBanco and OficCtaBanco are strings, not numbers, so leading zeros or separators in
        /// them are kept as given.
        /// </summary>
        public string CuentaBanco { get; set; }
        public string OficCtaBanco { get; set; }
        public string Razon { get; set; }
        public string Funcionario { get; set; }
        public int NumCliente { get; set; }
        public int NumTransferencia { get; set; }
        public string CedJuridica { get; set; }
        public string Sector { get; set; }
        public string Segregacion { get; set; }
        public string SucCCSS { get; set; }
        public string NumPlan { get; set; }
        public int NumEnvio { get; set; }
        /// <summary>
        /// pais and cedulapatrono are text starting empty, while tipocedula beside them is an int
        /// starting at zero.
        /// </summary>
        public string pais { get; set; }
        public string cedulapatrono { get; set; }
        public int tipocedula { get; set; }
        public int TipoAsiento { get; set; }
        public int RebajoCxC { get; set; }
        /// <summary>
        /// TipoRebajoVacaciones, TipoRebajoVacacionesLiquida, TipoRebajoIncapacidad,
        /// Tipopago_PreavisoCensantia and TipoEstimacionRenta are shorts, so each fits in 16 bits;
        /// what each value selects is not defined in this class.
        /// </summary>
        public short TipoRebajoVacaciones { get; set; }
        public int RebajoCxCND { get; set; }
        /// <summary>
        /// RebajanDiasNoLab and RebajanDiasINS are strings rather than flags; they start empty, and
        /// nothing here limits what text they hold.
        /// </summary>
        public string RebajanDiasNoLab { get; set; }
        public int HorasExtraRM { get; set; }
        public int HorasNoLabRM { get; set; }
        public int HorasDoblesRM { get; set; }
        public int Centro_Costo { get; set; }
        public string Sicere_Extension { get; set; }
        public short TipoRebajoVacacionesLiquida { get; set; }
        public short TipoRebajoIncapacidad { get; set; }
        public int Ahorro_Escolar { get; set; }
        public int Recargo { get; set; }
        public string RebajanDiasINS { get; set; }
        public short Tipopago_PreavisoCensantia { get; set; }
        public short TipoEstimacionRenta { get; set; }
        /// <summary>
        /// DiasAcumulaVacaciones is decimal, so fractional day counts can be stored; the
        /// constructor's integer literal 0 converts to 0M.
        /// </summary>
        public decimal DiasAcumulaVacaciones { get; set; }
        /// <summary>
        /// Aplica_AumentoRetroactivoInclusiones, Aplica_Auto_Vacaciones and Aplica_Auto_Permisos
        /// start false, so each of these options is off on a new record.
        /// </summary>
        public bool Aplica_AumentoRetroactivoInclusiones { get; set; }
        public int AporteMagisterio { get; set; }
        public int AportaEspecialCCSSMAG { get; set; }
        public bool Aplica_Auto_Vacaciones { get; set; }
        public bool Aplica_Auto_Permisos { get; set; }
        public int HorasExtrasAG { get; set; }
        public int HorasExtrasDoblesAG { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// GastoPersonalDeducible is decimal and, like DiasAcumulaVacaciones, receives an integer
        /// literal 0 that converts to 0M.
        /// </summary>
        public decimal GastoPersonalDeducible { get; set; }
        public int Aporte_NormaReparto { get; set; }
        /// <summary>
        /// Centro_Costo2 to Centro_Costo5 follow Centro_Costo as separate int slots, the same
        /// five-slot layout the check, note and office records use.
        /// </summary>
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }

        /// <summary>
        /// Assignments follow declaration order except MsgError, which comes last; a new string
        /// property must get its default here too, or it starts as null.
        /// </summary>
        public TRegParametrosPlanilla()
        {
            Empresa = 0;
            CtaContable = 0;
            Cesantia = 0;
            Vacaciones = 0;
            Aguinaldo = 0;
            FondoCapit = 0;
            Ordinario = 0;
            ReintegroSalario = 0;
            PagoVacaciones = 0;
            Maternidad = 0;
            DiasNoLab = 0; 
            HrsNoLab = 0;
            DiasSuspencion = 0;
            PagoPermiso = 0;
            AumentoRetro = 0;
            CCSS = 0;
            BcoPopular = 0;
            Renta = 0;
            PrestAsoc = 0;
            AporteAsoc = 0;
            AportePatrono = 0;
            PensAliment = 0;
            CobroJudicial = 0;
            PensionComp = 0;
            AdelantoPago = 0;
            PagoIncapacidad = 0;
            CuentaBanco = "";
            OficCtaBanco = "";
            Razon = "";
            Funcionario = "";
            NumCliente = 0;
            NumTransferencia = 0;
            CedJuridica = "";
            Sector = "";
            Segregacion = "";
            SucCCSS = "";
            NumPlan = "";
            NumEnvio = 0;
            pais = "";
            cedulapatrono = "";
            tipocedula = 0;
            TipoAsiento = 0;
            RebajoCxC = 0;
            TipoRebajoVacaciones = 0;
            RebajoCxCND = 0;
            RebajanDiasNoLab = "";
            HorasExtraRM = 0;
            HorasNoLabRM = 0;
            HorasDoblesRM = 0;
            Centro_Costo = 0;
            Sicere_Extension = "";
            TipoRebajoVacacionesLiquida = 0;
            TipoRebajoIncapacidad = 0;
            Ahorro_Escolar = 0;
            Recargo = 0;
            RebajanDiasINS = "";
            Tipopago_PreavisoCensantia = 0;
            TipoEstimacionRenta = 0;
            DiasAcumulaVacaciones = 0;
            Aplica_AumentoRetroactivoInclusiones = false;
            AporteMagisterio = 0;
            AportaEspecialCCSSMAG = 0;
            Aplica_Auto_Vacaciones = false;
            Aplica_Auto_Permisos = false;
            HorasExtrasAG = 0;
            HorasExtrasDoblesAG = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900,1,1);
            GastoPersonalDeducible = 0;
            Aporte_NormaReparto = 0;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
            MsgError = "";
        }			        
    }
}
