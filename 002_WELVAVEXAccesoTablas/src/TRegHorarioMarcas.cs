/*
 * Describes a named Horario for a company together with its list of TRegHorarioMarcasDetalle rows.
 * It also keeps creation and update times, the modifying user, an Activo flag, Areaid and
 * DepartamentoId. The constructor prepares an empty detail list, so rows can be added straight
 * away.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;
using System.Collections.Generic;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcas
    {
        public int Empresa { get; set; }
        public int HorarioID { get; set; }
        public String Descripcion { get; set; }
        public List<TRegHorarioMarcasDetalle> Detalle { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime FechaActualizacion { get; set; }
        public String UsuarioModifica { get; set; }
        public Boolean Activo { get; set; }

        public int Areaid { get; set; }

        /// <summary>
        /// DepartamentoId is a string while Areaid is an int, so the two are compared and stored
        /// differently.
        /// </summary>
        public string DepartamentoId { get; set; }
        public String MsgError { get; set; }

        /// <summary>
        /// MsgError is not assigned here and starts as null, unlike the other strings in this
        /// class.
        /// </summary>
        public TRegHorarioMarcas()
        {
            this.HorarioID = 0;
            this.Empresa = 0;
            this.Descripcion = "";
            // Detail starts as an empty list rather than null, so Detalle.Add and Detalle.Count
            // work on a new instance.
            this.Detalle = new List<TRegHorarioMarcasDetalle>();
            // DateTime.Now is local time read at construction. It is read twice, so the two
            // timestamps can differ by a few ticks.
            this.FechaCreacion = DateTime.Now;
            this.FechaActualizacion = DateTime.Now;
            this.UsuarioModifica = "";
            // A new Horario is Activo by default, while most booleans in these records start
            // false.
            this.Activo = true;
            Areaid = 0;
            DepartamentoId = "";
        }
    }
}
