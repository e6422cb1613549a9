/*
 * Defines a justification header for a company, Mes and Semana, with review, application and
 * date-range times, a Usuario code, Estado and a list of TRegHorarioMarcasJustificacionDeta rows.
 * A second small class, SemanasJustificar, carries a FechaDesde–FechaHasta range with Guardado,
 * Estado and Empresa and has no constructor.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using System.Collections.Generic;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasJustificacion
    {
        public int JustificacionID { get; set; }
        public int Empresa { get; set; }
        public int Mes { get; set; }
        public int Semana { get; set; }
        public DateTime FechaRevision { get; set; }
        public DateTime FechaAplicacion { get; set; }
        /// <summary>
        /// Usuario is an int here, while the other records in these files keep users as strings.
        /// </summary>
        public int Usuario { get; set; }
        public String Estado { get; set; }
        public String Dia { get; set; }
        public List<TRegHorarioMarcasJustificacionDeta> Detalle { get; set; }
        public DateTime FechaDesde { get; set; }
        public DateTime FechaHasta { get; set; }
        public String MsgError { get; set; }

        /// <summary>
        /// Dia and MsgError are not assigned and start as null. Detalle starts as an empty list.
        /// </summary>
        public TRegHorarioMarcasJustificacion()
        {
            this.JustificacionID = 0;
            this.Empresa = 0;
            this.Mes = 0;
            this.Semana = 0;
            this.FechaRevision = DateTime.Now;
            this.FechaAplicacion = DateTime.Now;
            // FechaDesde and FechaHasta each read DateTime.Now separately, so a new header spans
            // almost no time until the range is set.
            this.FechaDesde = DateTime.Now;
            this.FechaHasta = DateTime.Now;
            this.Usuario = 0;
            this.Estado = "";
            this.Detalle = new List<TRegHorarioMarcasJustificacionDeta>();
        }
    }

    /// <summary>
    /// Without a constructor, each member keeps its type default: both dates are DateTime.MinValue,
    /// Guardado and Empresa are 0, and Estado is null.
    /// </summary>
    public class SemanasJustificar
    {
        public DateTime FechaDesde { get; set; }
        public DateTime FechaHasta { get; set; }
        public int Guardado { get; set; }
        public string Estado { get; set; }
        public int Empresa { get; set; }
    }
}
