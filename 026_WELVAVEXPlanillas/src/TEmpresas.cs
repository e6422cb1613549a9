/*
 * Reads and writes rows of the Empresas table, one company per TRegEmpresas record, through the
 * query builder objects TUpdate, TInsert, TDelete and TQuery. Each public method builds a fresh
 * query on the connection held by the inherited transaction, fills it from the record's
 * properties, then executes or opens it. On failure it logs the query's MSG_Error through
 * Metodos.Save_Msg and copies it into MsgError. Write methods answer with a Boolean, while read
 * methods fall back to an empty list, a blank record or -1, so callers look at MsgError to tell a
 * failure from a miss. Both single-row readers leave their result table in the shared _Data set,
 * replacing whatever it held.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Table manager for Empresas that declares no fields of its own, so all of its state lives in
    /// the TManagerTable base: the transaction whose Conexion every query uses, the MsgError text
    /// that each failing call sets and no successful call clears, and the _Data set that the key
    /// lookups refill. A message left by an earlier failure therefore stays readable until another
    /// failure overwrites it.
    /// </summary>
    public class TEmpresas : TManagerTable
    {
        /// <summary>
        /// Hands the connection object straight to the base constructor and sets up nothing else,
        /// so the database and transaction that every query below runs against are whatever the
        /// base builds from pconexion.
        /// </summary>
        public TEmpresas(Acceso_Generico pconexion) : base(pconexion)
        {

        }

        /// <summary>
        /// Rewrites most columns of the Empresas row whose ID equals pEmpresas.ID and returns true
        /// when the update executes. Columns that never reach SetValue here keep their stored
        /// values. These include Porc_Iv, Porc_Apartado, Porc_Max_Desc, Emp_TC_Venta,
        /// Emp_TC_Compra, Monto_Minimo_Cheque, Compra_Minima, Redondeo_Apartir_de, Porc_Retencion,
        /// monto_ajuste, Logo, Suc_id, Bod_id and Usuario_Modifica, so changing them takes another
        /// statement.
        /// </summary>
        public Boolean Modificar(TRegEmpresas pEmpresas)
        {
            // Starts as success and is cleared only in the failure branch below; the method does
            // not catch exceptions, so anything the query objects throw passes straight to the
            // caller.
            Boolean Ok = true;

            // A new TUpdate per call, so no column or filter from an earlier call can carry over
            // into this statement.
            TUpdate Query = new TUpdate(_Transaccion.Conexion);
            Query.Table = "Empresas";
            // Each SetValue pairs a column name, given as a plain string, with a TValue wrapping
            // the record's property; a column renamed in the table has to be renamed in this
            // string by hand, and likewise in Guardar, Listar and ListKey.
            Query.SetValue("Nombre", new TValue(pEmpresas.Nombre));
            Query.SetValue("Cedula_Juridica", new TValue(pEmpresas.Cedula_Juridica));
            Query.SetValue("Telefono", new TValue(pEmpresas.Telefono));
            Query.SetValue("Fax", new TValue(pEmpresas.Fax));
            Query.SetValue("Direccion", new TValue(pEmpresas.Direccion));
            Query.SetValue("EMail", new TValue(pEmpresas.EMail));
            // Unlike Listar, the update has no test for unset values. A null or empty string, or a
            // zero, in pEmpresas overwrites the stored column, so every property must already hold
            // its intended value before the call.
            Query.SetValue("Comentario", new TValue(pEmpresas.Comentario));
            // Dates are sent as text in the yyyyMMdd pattern, with year, month and day run
            // together without separators. A Periodo on the 5th of March gives the digits 0305
            // after the four-digit year, and the time of day is dropped.
            Query.SetValue("Periodo", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Periodo)));
            Query.SetValue("PerdGanan", new TValue(pEmpresas.PerdGanan));
            // InicioPeriodo uses the same eight-digit text. Listar and ListKey derive FinPeriodo
            // from this column, so changing it here also moves the period end that they report.
            Query.SetValue("InicioPeriodo", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.InicioPeriodo)));
            Query.SetValue("Cuenta_IV", new TValue(pEmpresas.Cuenta_IV));
            Query.SetValue("Plazo_Apartado", new TValue(pEmpresas.Plazo_Apartado));
            Query.SetValue("Orden_Compra", new TValue(pEmpresas.Orden_Compra));
            // All three Apartado dates keep only year, month and day, so any time component in the
            // record is lost when the row is saved.
            Query.SetValue("Apartado_Fecha1", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha1)));
            Query.SetValue("Apartado_Fecha2", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha2)));
            Query.SetValue("Apartado_Fecha3", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha3)));
            Query.SetValue("Apartado_Redondeo", new TValue(pEmpresas.Apartado_Redondeo));
            Query.SetValue("Nota_Credito", new TValue(pEmpresas.Nota_Credito));
            Query.SetValue("Nota_Debito", new TValue(pEmpresas.Nota_Debito));
            Query.SetValue("Interfaz_Compras_CxP", new TValue(pEmpresas.Interfaz_Compras_CxP));
            Query.SetValue("Interfaz_Pv_CxC", new TValue(pEmpresas.Interfaz_Pv_CxC));
            Query.SetValue("Activa_IN_Cxp", new TValue(pEmpresas.Activa_IN_Cxp));
            Query.SetValue("Cuenta_X_Pagar_Proveedor", new TValue(pEmpresas.Cuenta_X_Pagar_Proveedor));
            Query.SetValue("Cuenta_x_Diferencial_Cambiario", new TValue(pEmpresas.Cuenta_x_Diferencial_Cambiario));
            Query.SetValue("Tipo_Cambio", new TValue(pEmpresas.Tipo_Cambio));
            Query.SetValue("Porc_mano_obra", new TValue(pEmpresas.Porc_mano_obra));
            Query.SetValue("Factura_Pie", new TValue(pEmpresas.Factura_Pie));
            Query.SetValue("Cuenta_Bancaria", new TValue(pEmpresas.Cuenta_Bancaria));
            Query.SetValue("Pie_Factura1", new TValue(pEmpresas.Pie_Factura1));
            Query.SetValue("Pie_Factura2", new TValue(pEmpresas.Pie_Factura2));
            Query.SetValue("Pie_Factura3", new TValue(pEmpresas.Pie_Factura3));
            Query.SetValue("Pie_Factura4", new TValue(pEmpresas.Pie_Factura4));
            Query.SetValue("Pie_Factura5", new TValue(pEmpresas.Pie_Factura5));
            Query.SetValue("Prefijo_Cliente", new TValue(pEmpresas.Prefijo_Cliente));
            Query.SetValue("Acciones_x_Monto", new TValue(pEmpresas.Acciones_x_Monto));
            Query.SetValue("Leyenda", new TValue(pEmpresas.Leyenda));
            Query.SetValue("Factura_Mayoreo", new TValue(pEmpresas.Factura_Mayoreo));
            // UpdateCtl and Fecha_Diferencial keep the time: the pattern is yyyyMMdd, then two
            // spaces, then HH:mm:ss on a 24-hour clock. A time of 3:07:09 in the afternoon is
            // written as 15:07:09 after the date digits.
            Query.SetValue("UpdateCtl", new TValue(string.Format("{0:yyyyMMdd  HH:mm:ss}", pEmpresas.UpdateCtl)));
            Query.SetValue("Fecha_Diferencial", new TValue(string.Format("{0:yyyyMMdd  HH:mm:ss}", pEmpresas.Fecha_Diferencial)));
            // Consecutivo_Proforma is copied as given; nothing in this method advances it, so any
            // new number must already be in the record.
            Query.SetValue("Consecutivo_Proforma", new TValue(pEmpresas.Consecutivo_Proforma));
            Query.SetValue("Prefijo_Articulo", new TValue(pEmpresas.Prefijo_Articulo));
            Query.SetValue("Cuenta_x_Pagar", new TValue(pEmpresas.Cuenta_x_Pagar));
            Query.SetValue("Cuenta_Impuesto_Venta", new TValue(pEmpresas.Cuenta_Impuesto_Venta));
            Query.SetValue("Valida_Clientes", new TValue(pEmpresas.Valida_Clientes));
            Query.SetValue("Url_Servicios_Publicos", new TValue(pEmpresas.Url_Servicios_Publicos));
            // The four Cons_ Mayoreo values are copied straight from the record with no
            // arithmetic, so any advance of these values happens before the call.
            Query.SetValue("Cons_FactCredito_Mayoreo", new TValue(pEmpresas.Cons_FactCredito_Mayoreo));
            Query.SetValue("Cons_DevCredito_Mayoreo", new TValue(pEmpresas.Cons_DevCredito_Mayoreo));
            Query.SetValue("Cons_Contado_Mayoreo", new TValue(pEmpresas.Cons_Contado_Mayoreo));
            Query.SetValue("Cons_DevContado_Mayoreo", new TValue(pEmpresas.Cons_DevContado_Mayoreo));
            Query.SetValue("Imprime_Formulario", new TValue(pEmpresas.Imprime_Formulario));
            Query.SetValue("Comentario_Factura_Proforma", new TValue(pEmpresas.Comentario_Factura_Proforma));
            Query.SetValue("Comentario_Consignacion", new TValue(pEmpresas.Comentario_Consignacion));
            Query.SetValue("Comentario_Factura_Nacional", new TValue(pEmpresas.Comentario_Factura_Nacional));
            Query.SetValue("Comentario_Factura_Exterior", new TValue(pEmpresas.Comentario_Factura_Exterior));
            Query.SetValue("Redondeo_Factor", new TValue(pEmpresas.Redondeo_Factor));
            Query.SetValue("Titulo_Etiqueta", new TValue(pEmpresas.Titulo_Etiqueta));
            Query.SetValue("Servicio_Subsidiado", new TValue(pEmpresas.Servicio_Subsidiado));
            Query.SetValue("Servicio_No_Subsidiado", new TValue(pEmpresas.Servicio_No_Subsidiado));
            Query.SetValue("Nombre_Archivo", new TValue(pEmpresas.Nombre_Archivo));
            Query.SetValue("Comentario_Orden_Compra", new TValue(pEmpresas.Comentario_Orden_Compra));
            Query.SetValue("Teclas_Cierre_Kiosko", new TValue(pEmpresas.Teclas_Cierre_Kiosko));
            Query.SetValue("Tipo_FormularioFact", new TValue(pEmpresas.Tipo_FormularioFact));
            // Fec_Actualizacion is filled from TGetDate rather than from the record, so whatever
            // the caller put in pEmpresas.Fec_Actualizacion never reaches the table through this
            // method.
            Query.SetValue("Fec_Actualizacion", new TGetDate());
            Query.SetValue("Catalogo_Unificado", new TValue(pEmpresas.Catalogo_Unificado));
            Query.SetValue("Empresas_Conjuntas", new TValue(pEmpresas.Empresas_Conjuntas));
            Query.SetValue("cant_copias", new TValue(pEmpresas.cant_copias));
            Query.SetValue("Empresa_Tipo_Formulario_Credito", new TValue(pEmpresas.Empresa_Tipo_Formulario_Credito));
            Query.SetValue("Empresa_Nomenclatura", new TValue(pEmpresas.Empresa_Nomenclatura));
            Query.SetValue("Tipo_FormularioFact_PV", new TValue(pEmpresas.Tipo_FormularioFact_PV));
            Query.SetValue("Emp_IV_Nombre", new TValue(pEmpresas.Emp_IV_Nombre));
            Query.SetValue("Autorizado", new TValue(pEmpresas.Autorizado));
            Query.SetValue("Copias_Contado", new TValue(pEmpresas.Copias_Contado));
            Query.SetValue("Copias_Credito", new TValue(pEmpresas.Copias_Credito));
            Query.SetValue("cuenta_ajuste", new TValue(pEmpresas.cuenta_ajuste));
            Query.SetValue("Usa_Interfaz_Contable", new TValue(pEmpresas.Usa_Interfaz_Contable));
            Query.SetValue("Costo_Ultima_Compra", new TValue(pEmpresas.Costo_Ultima_Compra));
            // Fecha_Actualizacion is stamped through TGetDate here, whereas Guardar writes the
            // record's own Fecha_Actualizacion as yyyyMMdd text. The column is therefore filled
            // from different sources depending on which method last wrote it.
            Query.SetValue("Fecha_Actualizacion", new TGetDate());
            // ListKey reads this column back with Field<Int16>, so its stored type must come back
            // as a 16-bit integer for that read to succeed.
            Query.SetValue("Corporacion_id", new TValue(pEmpresas.Corporacion_id));
            Query.SetValue("PerdGananCC", new TValue(pEmpresas.PerdGananCC));
            Query.SetValue("UtilizaCentroCosto", new TValue(pEmpresas.UtilizaCentroCosto));
            // Nombre_Comercial is written here and by Guardar, but of the readers only ListKey
            // selects it.
            Query.SetValue("Nombre_Comercial", new TValue(pEmpresas.Nombre_Comercial));
            // The ID condition is the only filter on the update, so only the row whose ID equals
            // pEmpresas.ID is targeted; an ID that matches no row changes nothing in the table.
            Query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            // When Execute returns false, the error text is logged with this instance and a method
            // label, copied to MsgError, and the method answers false.
            if (!Query.Execute())
            {
                // Save_Msg receives this object, the query's error text and a label naming the
                // method, which is how log entries are told apart.
                Metodos.Save_Msg(this, Query.MSG_Error, "Modificar");
                // MsgError keeps the text for the caller after the method returns; a later
                // successful call leaves it unchanged.
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Changes only InicioPeriodo for one company, stores Usuario_Modifica from the record and
        /// stamps Usuario_Fecha_Actualiza through TGetDate. Because Listar and ListKey compute
        /// FinPeriodo from InicioPeriodo, this narrow update also moves the period end they report,
        /// while Periodo and every other column stay as stored.
        /// </summary>
        public Boolean ModificarLimitePeriodo(TRegEmpresas pEmpresas)
        {
            Boolean Ok = true;

            TUpdate Query = new TUpdate(_Transaccion.Conexion);
            Query.Table = "Empresas";
            // Same yyyyMMdd text as in Modificar, so any time of day in pEmpresas.InicioPeriodo is
            // discarded.
            Query.SetValue("InicioPeriodo", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.InicioPeriodo)));
            Query.SetValue("Usuario_Modifica", new TValue(pEmpresas.Usuario_Modifica));
            // The change time comes from TGetDate and not from the record, so a caller cannot
            // supply its own value for it.
            Query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
            Query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            if (!Query.Execute())
            {
                // Logged under its own method name; ModificarUsuario and ModificarImagen below
                // both pass the label Modificar instead.
                Metodos.Save_Msg(this, Query.MSG_Error, "ModificarLimitePeriodo");
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Writes only Usuario_Modifica for the row with pEmpresas.ID. No change time is stamped,
        /// unlike in ModificarLimitePeriodo, so Usuario_Fecha_Actualiza keeps its previous value.
        /// </summary>
        public Boolean ModificarUsuario(TRegEmpresas pEmpresas)
        {
            Boolean Ok = true;

            TUpdate Query = new TUpdate(_Transaccion.Conexion);
            Query.Table = "Empresas";
            Query.SetValue("Usuario_Modifica", new TValue(pEmpresas.Usuario_Modifica));
            Query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            if (!Query.Execute())
            {
                // With the label Modificar, log entries from this method look the same as those
                // from the full update, so the log alone cannot separate the two.
                Metodos.Save_Msg(this, Query.MSG_Error, "Modificar");
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Stores pEmpresas.UbicacionImagen in the UbicacionImagen column of the row with that ID.
        /// It leaves alone the Logo column, which Listar and ListKey read as bytes.
        /// </summary>
        public Boolean ModificarImagen(TRegEmpresas pEmpresas)
        {
            Boolean Ok = true;

            TUpdate Query = new TUpdate(_Transaccion.Conexion);
            Query.Table = "Empresas";
            Query.SetValue("UbicacionImagen", new TValue(pEmpresas.UbicacionImagen));
            Query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            if (!Query.Execute())
            {
                // Logged under the same Modificar label as the two methods above.
                Metodos.Save_Msg(this, Query.MSG_Error, "Modificar");
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Deletes the Empresas row whose ID equals pEmpresas.ID. Only ID is read from the record,
        /// so a record holding just the ID is enough.
        /// </summary>
        public Boolean Eliminar(TRegEmpresas pEmpresas)
        {
            Boolean Ok = true;

            TDelete Query = new TDelete(_Transaccion.Conexion);
            Query.Table = "Empresas";
            // This condition is the only thing that limits the delete; without it the statement
            // would carry no filter at all.
            Query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            if (!Query.Execute())
            {
                Metodos.Save_Msg(this, Query.MSG_Error, "Eliminar");
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Inserts a new Empresas row from pEmpresas and returns true when the insert executes. Its
        /// column set differs from that of Modificar. It adds Porc_Iv, Porc_Apartado,
        /// Porc_Max_Desc, Emp_TC_Venta, Emp_TC_Compra, Monto_Minimo_Cheque, Movimiento_apartado,
        /// Compra_Minima, Redondeo_Apartir_de, Porc_Retencion, monto_ajuste and Usuario_Modifica.
        /// It leaves out columns that Modificar writes, such as Interfaz_Compras_CxP,
        /// Prefijo_Cliente, UpdateCtl and Tipo_FormularioFact, which get whatever the table
        /// supplies for an omitted column.
        /// </summary>
        public Boolean Guardar(TRegEmpresas pEmpresas)
        {
            Boolean Ok = true;

            // ID is never passed to Into, so the new row's ID is not chosen here; ListKeyCreada
            // can find the stored row by Nombre and Cedula_Juridica to learn it.
            TInsert Query = new TInsert(_Transaccion.Conexion);
            Query.Table = "Empresas";
            Query.Into("Nombre", new TValue(pEmpresas.Nombre));
            Query.Into("Cedula_Juridica", new TValue(pEmpresas.Cedula_Juridica));
            Query.Into("Telefono", new TValue(pEmpresas.Telefono));
            Query.Into("Fax", new TValue(pEmpresas.Fax));
            Query.Into("Direccion", new TValue(pEmpresas.Direccion));
            Query.Into("EMail", new TValue(pEmpresas.EMail));
            Query.Into("Comentario", new TValue(pEmpresas.Comentario));
            // Period dates go in as yyyyMMdd text, the same form Modificar uses, so created rows
            // and updated rows store these dates alike.
            Query.Into("Periodo", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Periodo)));
            Query.Into("PerdGanan", new TValue(pEmpresas.PerdGanan));
            Query.Into("InicioPeriodo", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.InicioPeriodo)));
            Query.Into("Porc_Iv", new TValue(pEmpresas.Porc_Iv));
            Query.Into("Porc_Apartado", new TValue(pEmpresas.Porc_Apartado));
            Query.Into("Porc_Max_Desc", new TValue(pEmpresas.Porc_Max_Desc));
            Query.Into("Cuenta_IV", new TValue(pEmpresas.Cuenta_IV));
            Query.Into("Plazo_Apartado", new TValue(pEmpresas.Plazo_Apartado));
            Query.Into("Orden_Compra", new TValue(pEmpresas.Orden_Compra));
            Query.Into("Apartado_Fecha1", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha1)));
            Query.Into("Apartado_Fecha2", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha2)));
            Query.Into("Apartado_Fecha3", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Apartado_Fecha3)));
            Query.Into("Apartado_Redondeo", new TValue(pEmpresas.Apartado_Redondeo));
            Query.Into("Nota_Credito", new TValue(pEmpresas.Nota_Credito));
            Query.Into("Nota_Debito", new TValue(pEmpresas.Nota_Debito));
            Query.Into("Cuenta_X_Pagar_Proveedor", new TValue(pEmpresas.Cuenta_X_Pagar_Proveedor));
            Query.Into("Cuenta_x_Diferencial_Cambiario", new TValue(pEmpresas.Cuenta_x_Diferencial_Cambiario));
            Query.Into("Tipo_Cambio", new TValue(pEmpresas.Tipo_Cambio));
            Query.Into("Porc_mano_obra", new TValue(pEmpresas.Porc_mano_obra));
            Query.Into("Factura_Pie", new TValue(pEmpresas.Factura_Pie));
            Query.Into("Emp_TC_Venta", new TValue(pEmpresas.Emp_TC_Venta));
            Query.Into("Emp_TC_Compra", new TValue(pEmpresas.Emp_TC_Compra));
            Query.Into("Cuenta_Bancaria", new TValue(pEmpresas.Cuenta_Bancaria));
            Query.Into("Monto_Minimo_Cheque", new TValue(pEmpresas.Monto_Minimo_Cheque));
            Query.Into("Pie_Factura1", new TValue(pEmpresas.Pie_Factura1));
            Query.Into("Pie_Factura2", new TValue(pEmpresas.Pie_Factura2));
            Query.Into("Pie_Factura3", new TValue(pEmpresas.Pie_Factura3));
            Query.Into("Pie_Factura4", new TValue(pEmpresas.Pie_Factura4));
            Query.Into("Pie_Factura5", new TValue(pEmpresas.Pie_Factura5));
            Query.Into("Movimiento_apartado", new TValue(pEmpresas.Movimiento_apartado));
            Query.Into("Compra_Minima", new TValue(pEmpresas.Compra_Minima));
            Query.Into("Acciones_x_Monto", new TValue(pEmpresas.Acciones_x_Monto));
            Query.Into("Leyenda", new TValue(pEmpresas.Leyenda));
            Query.Into("Factura_Mayoreo", new TValue(pEmpresas.Factura_Mayoreo));
            // Consecutivo_Proforma starts from whatever the record holds; the insert supplies no
            // starting number of its own.
            Query.Into("Consecutivo_Proforma", new TValue(pEmpresas.Consecutivo_Proforma));
            Query.Into("Comentario_Factura_Proforma", new TValue(pEmpresas.Comentario_Factura_Proforma));
            Query.Into("Comentario_Consignacion", new TValue(pEmpresas.Comentario_Consignacion));
            Query.Into("Comentario_Factura_Nacional", new TValue(pEmpresas.Comentario_Factura_Nacional));
            Query.Into("Comentario_Factura_Exterior", new TValue(pEmpresas.Comentario_Factura_Exterior));
            Query.Into("Redondeo_Factor", new TValue(pEmpresas.Redondeo_Factor));
            Query.Into("Redondeo_Apartir_de", new TValue(pEmpresas.Redondeo_Apartir_de));
            Query.Into("Comentario_Orden_Compra", new TValue(pEmpresas.Comentario_Orden_Compra));
            Query.Into("Porc_Retencion", new TValue(pEmpresas.Porc_Retencion));
            Query.Into("cuenta_ajuste", new TValue(pEmpresas.cuenta_ajuste));
            Query.Into("monto_ajuste", new TValue(pEmpresas.monto_ajuste));
            // Here Fecha_Actualizacion comes from the caller's record, cut to its date, instead of
            // from TGetDate as in Modificar.
            Query.Into("Fecha_Actualizacion", new TValue(string.Format("{0:yyyyMMdd}", pEmpresas.Fecha_Actualizacion)));
            // Listar filters on Corporacion_id only when the value is above zero, so a company
            // stored with zero here cannot be searched for by that value.
            Query.Into("Corporacion_id", new TValue(pEmpresas.Corporacion_id));
            Query.Into("PerdGananCC", new TValue(pEmpresas.PerdGananCC));
            Query.Into("UtilizaCentroCosto", new TValue(pEmpresas.UtilizaCentroCosto));
            Query.Into("Nombre_Comercial", new TValue(pEmpresas.Nombre_Comercial));
            // Usuario_Modifica is written at creation, in the same column that ModificarUsuario
            // and ModificarLimitePeriodo overwrite later.
            Query.Into("Usuario_Modifica", new TValue(pEmpresas.Usuario_Modifica));

            if (!Query.Execute())
            {
                Metodos.Save_Msg(this, Query.MSG_Error, "Guardar");
                MsgError = Query.MSG_Error;
                Ok = false;
            }

            return Ok;
        }

        /// <summary>
        /// Query by example: each property of pEmpresas that differs from its empty value adds one
        /// equality condition on the matching column, and each returned row becomes a new
        /// TRegEmpresas in the list. Strings count as set when neither null nor empty, and numbers
        /// when greater than zero; dates and booleans are never used as filters. A freshly
        /// constructed record therefore lists every company.
        /// </summary>
        public List<TRegEmpresas> Listar(TRegEmpresas pEmpresas)
        {
            // Returned as it is when nothing matches or when the query fails, so callers get an
            // empty list in both cases and need MsgError to tell them apart.
            List<TRegEmpresas> Lista = new List<TRegEmpresas>();

            // Output columns are added one by one with Selected, each qualified by the alias A
            // that the From call below gives to Empresas; the mapping loop reads them back by
            // these same names.
            TQuery Query = new TQuery(_Transaccion.Conexion);
            Query.Selected(new TField("A", "ID"));
            Query.Selected(new TField("A", "Nombre"));
            Query.Selected(new TField("A", "Cedula_Juridica"));
            Query.Selected(new TField("A", "Telefono"));
            Query.Selected(new TField("A", "Fax"));
            Query.Selected(new TField("A", "Direccion"));
            Query.Selected(new TField("A", "EMail"));
            Query.Selected(new TField("A", "Comentario"));
            Query.Selected(new TField("A", "Periodo"));
            Query.Selected(new TField("A", "PerdGanan"));
            Query.Selected(new TField("A", "InicioPeriodo"));
            Query.Selected(new TField("A", "Logo"));
            Query.Selected(new TField("A", "Porc_Iv"));
            Query.Selected(new TField("A", "Porc_Apartado"));
            Query.Selected(new TField("A", "Porc_Max_Desc"));
            Query.Selected(new TField("A", "Cuenta_IV"));
            Query.Selected(new TField("A", "Plazo_Apartado"));
            Query.Selected(new TField("A", "Orden_Compra"));
            Query.Selected(new TField("A", "Apartado_Fecha1"));
            Query.Selected(new TField("A", "Apartado_Fecha2"));
            Query.Selected(new TField("A", "Apartado_Fecha3"));
            Query.Selected(new TField("A", "Apartado_Redondeo"));
            Query.Selected(new TField("A", "Suc_id"));
            Query.Selected(new TField("A", "Bod_id"));
            Query.Selected(new TField("A", "Nota_Credito"));
            Query.Selected(new TField("A", "Nota_Debito"));
            Query.Selected(new TField("A", "Interfaz_Compras_CxP"));
            Query.Selected(new TField("A", "Interfaz_Pv_CxC"));
            Query.Selected(new TField("A", "Activa_IN_Cxp"));
            Query.Selected(new TField("A", "Cuenta_X_Pagar_Proveedor"));
            Query.Selected(new TField("A", "Cuenta_x_Diferencial_Cambiario"));
            Query.Selected(new TField("A", "Tipo_Cambio"));
            Query.Selected(new TField("A", "Porc_mano_obra"));
            Query.Selected(new TField("A", "Factura_Pie"));
            Query.Selected(new TField("A", "Emp_TC_Venta"));
            Query.Selected(new TField("A", "Emp_TC_Compra"));
            Query.Selected(new TField("A", "Cuenta_Bancaria"));
            Query.Selected(new TField("A", "Monto_Minimo_Cheque"));
            Query.Selected(new TField("A", "Pie_Factura1"));
            Query.Selected(new TField("A", "Pie_Factura2"));
            Query.Selected(new TField("A", "Pie_Factura3"));
            Query.Selected(new TField("A", "Pie_Factura4"));
            Query.Selected(new TField("A", "Pie_Factura5"));
            Query.Selected(new TField("A", "Movimiento_apartado"));
            Query.Selected(new TField("A", "Prefijo_Cliente"));
            Query.Selected(new TField("A", "Compra_Minima"));
            Query.Selected(new TField("A", "Acciones_x_Monto"));
            Query.Selected(new TField("A", "Leyenda"));
            Query.Selected(new TField("A", "Factura_Mayoreo"));
            Query.Selected(new TField("A", "UpdateCtl"));
            Query.Selected(new TField("A", "Fecha_Diferencial"));
            Query.Selected(new TField("A", "Consecutivo_Proforma"));
            Query.Selected(new TField("A", "Prefijo_Articulo"));
            Query.Selected(new TField("A", "Cuenta_x_Pagar"));
            Query.Selected(new TField("A", "Cuenta_Impuesto_Venta"));
            Query.Selected(new TField("A", "Valida_Clientes"));
            Query.Selected(new TField("A", "Url_Servicios_Publicos"));
            Query.Selected(new TField("A", "Cons_FactCredito_Mayoreo"));
            Query.Selected(new TField("A", "Cons_DevCredito_Mayoreo"));
            Query.Selected(new TField("A", "Cons_Contado_Mayoreo"));
            Query.Selected(new TField("A", "Cons_DevContado_Mayoreo"));
            Query.Selected(new TField("A", "Imprime_Formulario"));
            Query.Selected(new TField("A", "Sucursal_Origen"));
            Query.Selected(new TField("A", "Comentario_Factura_Proforma"));
            Query.Selected(new TField("A", "Comentario_Consignacion"));
            Query.Selected(new TField("A", "Comentario_Factura_Nacional"));
            Query.Selected(new TField("A", "Comentario_Factura_Exterior"));
            Query.Selected(new TField("A", "Redondeo_Factor"));
            Query.Selected(new TField("A", "Redondeo_Apartir_de"));
            Query.Selected(new TField("A", "Titulo_Etiqueta"));
            Query.Selected(new TField("A", "Servicio_Subsidiado"));
            Query.Selected(new TField("A", "Servicio_No_Subsidiado"));
            Query.Selected(new TField("A", "Nombre_Archivo"));
            Query.Selected(new TField("A", "Comentario_Orden_Compra"));
            Query.Selected(new TField("A", "Teclas_Cierre_Kiosko"));
            Query.Selected(new TField("A", "Tipo_FormularioFact"));
            Query.Selected(new TField("A", "Porc_Retencion"));
            Query.Selected(new TField("A", "Fec_Actualizacion"));
            Query.Selected(new TField("A", "Catalogo_Unificado"));
            Query.Selected(new TField("A", "Empresas_Conjuntas"));
            Query.Selected(new TField("A", "Actualizar_Registros"));
            Query.Selected(new TField("A", "cant_copias"));
            Query.Selected(new TField("A", "Transmitido_Remoto"));
            Query.Selected(new TField("A", "Empresa_Tipo_Formulario_Credito"));
            Query.Selected(new TField("A", "Empresa_Nomenclatura"));
            Query.Selected(new TField("A", "Tipo_FormularioFact_PV"));
            Query.Selected(new TField("A", "Lineas_Proforma"));
            Query.Selected(new TField("A", "Proforma_Vigencia"));
            Query.Selected(new TField("A", "Variacion_Facturas"));
            Query.Selected(new TField("A", "Emp_Art_Libre"));
            Query.Selected(new TField("A", "Emp_Art_Controlado"));
            Query.Selected(new TField("A", "Emp_IV_Nombre"));
            Query.Selected(new TField("A", "Autorizado"));
            Query.Selected(new TField("A", "Copias_Contado"));
            Query.Selected(new TField("A", "Copias_Credito"));
            Query.Selected(new TField("A", "cuenta_ajuste"));
            Query.Selected(new TField("A", "monto_ajuste"));
            Query.Selected(new TField("A", "Usa_Interfaz_Contable"));
            Query.Selected(new TField("A", "Costo_Ultima_Compra"));
            Query.Selected(new TField("A", "Fecha_Actualizacion"));
            Query.Selected(new TField("A", "Corporacion_id"));
            Query.Selected(new TField("A", "PerdGananCC"));
            Query.Selected(new TField("A", "UtilizaCentroCosto"));
            // FinPeriodo is computed, not stored: TDateADD adds 11 in unit PartOfDate.MM to
            // InicioPeriodo and names the result FinPeriodo. Read as months, as with SQL DATEADD,
            // a period starting on the first of February ends on the first of January of the next
            // year. The result is the same day of the eleventh month after the start, not the last
            // day of a month.
            Query.Selected(new TDateADD(new TField("A", "InicioPeriodo"), new TValue(11), PartOfDate.MM, "FinPeriodo"));
            // Empresas gets alias A, which every TField above and every condition below has to
            // use.
            Query.From(new TFrom("Empresas", "A", true));
            // ID filters only when it is positive, so 0 or a negative ID means the list is not
            // limited by ID.
            if (pEmpresas.ID > 0)
            {
                Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));
            }
            // The single & evaluates both comparisons. This does no harm because the string !=
            // operator never dereferences a null. Text made only of spaces still counts as set and
            // is compared like any other value.
            if (pEmpresas.Nombre != null & pEmpresas.Nombre != "")
            {
                // The test is equality, not a partial match, so this finds only companies whose
                // stored Nombre equals the given text as the database compares strings.
                Query.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pEmpresas.Nombre));
            }
            if (pEmpresas.Cedula_Juridica != null & pEmpresas.Cedula_Juridica != "")
            {
                Query.Where(new TField("A", "Cedula_Juridica"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cedula_Juridica));
            }
            if (pEmpresas.Telefono != null & pEmpresas.Telefono != "")
            {
                Query.Where(new TField("A", "Telefono"), OperadoresFiltros.Igual, new TValue(pEmpresas.Telefono));
            }
            if (pEmpresas.Fax != null & pEmpresas.Fax != "")
            {
                Query.Where(new TField("A", "Fax"), OperadoresFiltros.Igual, new TValue(pEmpresas.Fax));
            }
            if (pEmpresas.Direccion != null & pEmpresas.Direccion != "")
            {
                Query.Where(new TField("A", "Direccion"), OperadoresFiltros.Igual, new TValue(pEmpresas.Direccion));
            }
            if (pEmpresas.EMail != null & pEmpresas.EMail != "")
            {
                Query.Where(new TField("A", "EMail"), OperadoresFiltros.Igual, new TValue(pEmpresas.EMail));
            }
            if (pEmpresas.Comentario != null & pEmpresas.Comentario != "")
            {
                Query.Where(new TField("A", "Comentario"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario));
            }
            // Numeric filters apply only above zero, so a search can never ask for rows where
            // PerdGanan, or any other numeric column in this list, is zero or negative.
            if (pEmpresas.PerdGanan > 0)
            {
                Query.Where(new TField("A", "PerdGanan"), OperadoresFiltros.Igual, new TValue(pEmpresas.PerdGanan));
            }
            if (pEmpresas.Porc_Iv > 0)
            {
                Query.Where(new TField("A", "Porc_Iv"), OperadoresFiltros.Igual, new TValue(pEmpresas.Porc_Iv));
            }
            if (pEmpresas.Porc_Apartado > 0)
            {
                Query.Where(new TField("A", "Porc_Apartado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Porc_Apartado));
            }
            if (pEmpresas.Porc_Max_Desc > 0)
            {
                Query.Where(new TField("A", "Porc_Max_Desc"), OperadoresFiltros.Igual, new TValue(pEmpresas.Porc_Max_Desc));
            }
            // Cuenta_IV is tested as a number, while Cuenta_X_Pagar_Proveedor, Cuenta_Bancaria,
            // Cuenta_x_Pagar and Cuenta_Impuesto_Venta below are tested as strings, so each
            // follows the rule for its own property type.
            if (pEmpresas.Cuenta_IV > 0)
            {
                Query.Where(new TField("A", "Cuenta_IV"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_IV));
            }
            if (pEmpresas.Plazo_Apartado > 0)
            {
                Query.Where(new TField("A", "Plazo_Apartado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Plazo_Apartado));
            }
            if (pEmpresas.Orden_Compra > 0)
            {
                Query.Where(new TField("A", "Orden_Compra"), OperadoresFiltros.Igual, new TValue(pEmpresas.Orden_Compra));
            }
            if (pEmpresas.Apartado_Redondeo > 0)
            {
                Query.Where(new TField("A", "Apartado_Redondeo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Apartado_Redondeo));
            }
            // Suc_id and Bod_id can narrow the list, but neither Modificar nor Guardar writes
            // them, so this class never sets the values searched for here.
            if (pEmpresas.Suc_id > 0)
            {
                Query.Where(new TField("A", "Suc_id"), OperadoresFiltros.Igual, new TValue(pEmpresas.Suc_id));
            }
            if (pEmpresas.Bod_id > 0)
            {
                Query.Where(new TField("A", "Bod_id"), OperadoresFiltros.Igual, new TValue(pEmpresas.Bod_id));
            }
            if (pEmpresas.Nota_Credito > 0)
            {
                Query.Where(new TField("A", "Nota_Credito"), OperadoresFiltros.Igual, new TValue(pEmpresas.Nota_Credito));
            }
            if (pEmpresas.Nota_Debito > 0)
            {
                Query.Where(new TField("A", "Nota_Debito"), OperadoresFiltros.Igual, new TValue(pEmpresas.Nota_Debito));
            }
            // These three are string properties, so they use the null-or-empty test and must be
            // given in exactly the text the table stores.
            if (pEmpresas.Interfaz_Compras_CxP != null & pEmpresas.Interfaz_Compras_CxP != "")
            {
                Query.Where(new TField("A", "Interfaz_Compras_CxP"), OperadoresFiltros.Igual, new TValue(pEmpresas.Interfaz_Compras_CxP));
            }
            if (pEmpresas.Interfaz_Pv_CxC != null & pEmpresas.Interfaz_Pv_CxC != "")
            {
                Query.Where(new TField("A", "Interfaz_Pv_CxC"), OperadoresFiltros.Igual, new TValue(pEmpresas.Interfaz_Pv_CxC));
            }
            if (pEmpresas.Activa_IN_Cxp != null & pEmpresas.Activa_IN_Cxp != "")
            {
                Query.Where(new TField("A", "Activa_IN_Cxp"), OperadoresFiltros.Igual, new TValue(pEmpresas.Activa_IN_Cxp));
            }
            if (pEmpresas.Cuenta_X_Pagar_Proveedor != null & pEmpresas.Cuenta_X_Pagar_Proveedor != "")
            {
                Query.Where(new TField("A", "Cuenta_X_Pagar_Proveedor"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_X_Pagar_Proveedor));
            }
            if (pEmpresas.Cuenta_x_Diferencial_Cambiario != null & pEmpresas.Cuenta_x_Diferencial_Cambiario != "")
            {
                Query.Where(new TField("A", "Cuenta_x_Diferencial_Cambiario"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_x_Diferencial_Cambiario));
            }
            // Tipo_Cambio is compared for equality. If the column holds decimals, a rounded rate
            // will not find a row stored with more digits.
            if (pEmpresas.Tipo_Cambio > 0)
            {
                Query.Where(new TField("A", "Tipo_Cambio"), OperadoresFiltros.Igual, new TValue(pEmpresas.Tipo_Cambio));
            }
            if (pEmpresas.Porc_mano_obra > 0)
            {
                Query.Where(new TField("A", "Porc_mano_obra"), OperadoresFiltros.Igual, new TValue(pEmpresas.Porc_mano_obra));
            }
            if (pEmpresas.Factura_Pie != null & pEmpresas.Factura_Pie != "")
            {
                Query.Where(new TField("A", "Factura_Pie"), OperadoresFiltros.Igual, new TValue(pEmpresas.Factura_Pie));
            }
            if (pEmpresas.Emp_TC_Venta > 0)
            {
                Query.Where(new TField("A", "Emp_TC_Venta"), OperadoresFiltros.Igual, new TValue(pEmpresas.Emp_TC_Venta));
            }
            if (pEmpresas.Emp_TC_Compra > 0)
            {
                Query.Where(new TField("A", "Emp_TC_Compra"), OperadoresFiltros.Igual, new TValue(pEmpresas.Emp_TC_Compra));
            }
            if (pEmpresas.Cuenta_Bancaria != null & pEmpresas.Cuenta_Bancaria != "")
            {
                Query.Where(new TField("A", "Cuenta_Bancaria"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_Bancaria));
            }
            if (pEmpresas.Monto_Minimo_Cheque > 0)
            {
                Query.Where(new TField("A", "Monto_Minimo_Cheque"), OperadoresFiltros.Igual, new TValue(pEmpresas.Monto_Minimo_Cheque));
            }
            if (pEmpresas.Pie_Factura1 != null & pEmpresas.Pie_Factura1 != "")
            {
                Query.Where(new TField("A", "Pie_Factura1"), OperadoresFiltros.Igual, new TValue(pEmpresas.Pie_Factura1));
            }
            if (pEmpresas.Pie_Factura2 != null & pEmpresas.Pie_Factura2 != "")
            {
                Query.Where(new TField("A", "Pie_Factura2"), OperadoresFiltros.Igual, new TValue(pEmpresas.Pie_Factura2));
            }
            if (pEmpresas.Pie_Factura3 != null & pEmpresas.Pie_Factura3 != "")
            {
                Query.Where(new TField("A", "Pie_Factura3"), OperadoresFiltros.Igual, new TValue(pEmpresas.Pie_Factura3));
            }
            if (pEmpresas.Pie_Factura4 != null & pEmpresas.Pie_Factura4 != "")
            {
                Query.Where(new TField("A", "Pie_Factura4"), OperadoresFiltros.Igual, new TValue(pEmpresas.Pie_Factura4));
            }
            if (pEmpresas.Pie_Factura5 != null & pEmpresas.Pie_Factura5 != "")
            {
                Query.Where(new TField("A", "Pie_Factura5"), OperadoresFiltros.Igual, new TValue(pEmpresas.Pie_Factura5));
            }
            if (pEmpresas.Movimiento_apartado > 0)
            {
                Query.Where(new TField("A", "Movimiento_apartado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Movimiento_apartado));
            }
            if (pEmpresas.Prefijo_Cliente != null & pEmpresas.Prefijo_Cliente != "")
            {
                Query.Where(new TField("A", "Prefijo_Cliente"), OperadoresFiltros.Igual, new TValue(pEmpresas.Prefijo_Cliente));
            }
            if (pEmpresas.Compra_Minima > 0)
            {
                Query.Where(new TField("A", "Compra_Minima"), OperadoresFiltros.Igual, new TValue(pEmpresas.Compra_Minima));
            }
            if (pEmpresas.Acciones_x_Monto > 0)
            {
                Query.Where(new TField("A", "Acciones_x_Monto"), OperadoresFiltros.Igual, new TValue(pEmpresas.Acciones_x_Monto));
            }
            if (pEmpresas.Leyenda != null & pEmpresas.Leyenda != "")
            {
                Query.Where(new TField("A", "Leyenda"), OperadoresFiltros.Igual, new TValue(pEmpresas.Leyenda));
            }
            if (pEmpresas.Factura_Mayoreo > 0)
            {
                Query.Where(new TField("A", "Factura_Mayoreo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Factura_Mayoreo));
            }
            if (pEmpresas.Consecutivo_Proforma > 0)
            {
                Query.Where(new TField("A", "Consecutivo_Proforma"), OperadoresFiltros.Igual, new TValue(pEmpresas.Consecutivo_Proforma));
            }
            if (pEmpresas.Prefijo_Articulo != null & pEmpresas.Prefijo_Articulo != "")
            {
                Query.Where(new TField("A", "Prefijo_Articulo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Prefijo_Articulo));
            }
            if (pEmpresas.Cuenta_x_Pagar != null & pEmpresas.Cuenta_x_Pagar != "")
            {
                Query.Where(new TField("A", "Cuenta_x_Pagar"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_x_Pagar));
            }
            if (pEmpresas.Cuenta_Impuesto_Venta != null & pEmpresas.Cuenta_Impuesto_Venta != "")
            {
                Query.Where(new TField("A", "Cuenta_Impuesto_Venta"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cuenta_Impuesto_Venta));
            }
            if (pEmpresas.Valida_Clientes != null & pEmpresas.Valida_Clientes != "")
            {
                Query.Where(new TField("A", "Valida_Clientes"), OperadoresFiltros.Igual, new TValue(pEmpresas.Valida_Clientes));
            }
            if (pEmpresas.Url_Servicios_Publicos != null & pEmpresas.Url_Servicios_Publicos != "")
            {
                Query.Where(new TField("A", "Url_Servicios_Publicos"), OperadoresFiltros.Igual, new TValue(pEmpresas.Url_Servicios_Publicos));
            }
            if (pEmpresas.Cons_FactCredito_Mayoreo > 0)
            {
                Query.Where(new TField("A", "Cons_FactCredito_Mayoreo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cons_FactCredito_Mayoreo));
            }
            if (pEmpresas.Cons_DevCredito_Mayoreo > 0)
            {
                Query.Where(new TField("A", "Cons_DevCredito_Mayoreo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cons_DevCredito_Mayoreo));
            }
            if (pEmpresas.Cons_Contado_Mayoreo > 0)
            {
                Query.Where(new TField("A", "Cons_Contado_Mayoreo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cons_Contado_Mayoreo));
            }
            if (pEmpresas.Cons_DevContado_Mayoreo > 0)
            {
                Query.Where(new TField("A", "Cons_DevContado_Mayoreo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cons_DevContado_Mayoreo));
            }
            if (pEmpresas.Imprime_Formulario != null & pEmpresas.Imprime_Formulario != "")
            {
                Query.Where(new TField("A", "Imprime_Formulario"), OperadoresFiltros.Igual, new TValue(pEmpresas.Imprime_Formulario));
            }
            if (pEmpresas.Sucursal_Origen > 0)
            {
                Query.Where(new TField("A", "Sucursal_Origen"), OperadoresFiltros.Igual, new TValue(pEmpresas.Sucursal_Origen));
            }
            if (pEmpresas.Comentario_Factura_Proforma != null & pEmpresas.Comentario_Factura_Proforma != "")
            {
                Query.Where(new TField("A", "Comentario_Factura_Proforma"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario_Factura_Proforma));
            }
            if (pEmpresas.Comentario_Consignacion != null & pEmpresas.Comentario_Consignacion != "")
            {
                Query.Where(new TField("A", "Comentario_Consignacion"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario_Consignacion));
            }
            if (pEmpresas.Comentario_Factura_Nacional != null & pEmpresas.Comentario_Factura_Nacional != "")
            {
                Query.Where(new TField("A", "Comentario_Factura_Nacional"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario_Factura_Nacional));
            }
            if (pEmpresas.Comentario_Factura_Exterior != null & pEmpresas.Comentario_Factura_Exterior != "")
            {
                Query.Where(new TField("A", "Comentario_Factura_Exterior"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario_Factura_Exterior));
            }
            if (pEmpresas.Redondeo_Factor > 0)
            {
                Query.Where(new TField("A", "Redondeo_Factor"), OperadoresFiltros.Igual, new TValue(pEmpresas.Redondeo_Factor));
            }
            if (pEmpresas.Redondeo_Apartir_de > 0)
            {
                Query.Where(new TField("A", "Redondeo_Apartir_de"), OperadoresFiltros.Igual, new TValue(pEmpresas.Redondeo_Apartir_de));
            }
            if (pEmpresas.Titulo_Etiqueta != null & pEmpresas.Titulo_Etiqueta != "")
            {
                Query.Where(new TField("A", "Titulo_Etiqueta"), OperadoresFiltros.Igual, new TValue(pEmpresas.Titulo_Etiqueta));
            }
            if (pEmpresas.Servicio_Subsidiado != null & pEmpresas.Servicio_Subsidiado != "")
            {
                Query.Where(new TField("A", "Servicio_Subsidiado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Servicio_Subsidiado));
            }
            if (pEmpresas.Servicio_No_Subsidiado != null & pEmpresas.Servicio_No_Subsidiado != "")
            {
                Query.Where(new TField("A", "Servicio_No_Subsidiado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Servicio_No_Subsidiado));
            }
            if (pEmpresas.Nombre_Archivo != null & pEmpresas.Nombre_Archivo != "")
            {
                Query.Where(new TField("A", "Nombre_Archivo"), OperadoresFiltros.Igual, new TValue(pEmpresas.Nombre_Archivo));
            }
            if (pEmpresas.Comentario_Orden_Compra != null & pEmpresas.Comentario_Orden_Compra != "")
            {
                Query.Where(new TField("A", "Comentario_Orden_Compra"), OperadoresFiltros.Igual, new TValue(pEmpresas.Comentario_Orden_Compra));
            }
            if (pEmpresas.Teclas_Cierre_Kiosko != null & pEmpresas.Teclas_Cierre_Kiosko != "")
            {
                Query.Where(new TField("A", "Teclas_Cierre_Kiosko"), OperadoresFiltros.Igual, new TValue(pEmpresas.Teclas_Cierre_Kiosko));
            }
            if (pEmpresas.Tipo_FormularioFact != null & pEmpresas.Tipo_FormularioFact != "")
            {
                Query.Where(new TField("A", "Tipo_FormularioFact"), OperadoresFiltros.Igual, new TValue(pEmpresas.Tipo_FormularioFact));
            }
            // Porc_Retencion, like the other percentages here, is an exact match and not a range,
            // so a query for every company with any positive rate cannot be expressed through this
            // method.
            if (pEmpresas.Porc_Retencion > 0)
            {
                Query.Where(new TField("A", "Porc_Retencion"), OperadoresFiltros.Igual, new TValue(pEmpresas.Porc_Retencion));
            }
            if (pEmpresas.Catalogo_Unificado != null & pEmpresas.Catalogo_Unificado != "")
            {
                Query.Where(new TField("A", "Catalogo_Unificado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Catalogo_Unificado));
            }
            if (pEmpresas.Empresas_Conjuntas != null & pEmpresas.Empresas_Conjuntas != "")
            {
                Query.Where(new TField("A", "Empresas_Conjuntas"), OperadoresFiltros.Igual, new TValue(pEmpresas.Empresas_Conjuntas));
            }
            if (pEmpresas.cant_copias > 0)
            {
                Query.Where(new TField("A", "cant_copias"), OperadoresFiltros.Igual, new TValue(pEmpresas.cant_copias));
            }
            if (pEmpresas.Empresa_Tipo_Formulario_Credito != null & pEmpresas.Empresa_Tipo_Formulario_Credito != "")
            {
                Query.Where(new TField("A", "Empresa_Tipo_Formulario_Credito"), OperadoresFiltros.Igual, new TValue(pEmpresas.Empresa_Tipo_Formulario_Credito));
            }
            if (pEmpresas.Empresa_Nomenclatura != null & pEmpresas.Empresa_Nomenclatura != "")
            {
                Query.Where(new TField("A", "Empresa_Nomenclatura"), OperadoresFiltros.Igual, new TValue(pEmpresas.Empresa_Nomenclatura));
            }
            if (pEmpresas.Tipo_FormularioFact_PV != null & pEmpresas.Tipo_FormularioFact_PV != "")
            {
                Query.Where(new TField("A", "Tipo_FormularioFact_PV"), OperadoresFiltros.Igual, new TValue(pEmpresas.Tipo_FormularioFact_PV));
            }
            if (pEmpresas.Lineas_Proforma > 0)
            {
                Query.Where(new TField("A", "Lineas_Proforma"), OperadoresFiltros.Igual, new TValue(pEmpresas.Lineas_Proforma));
            }
            if (pEmpresas.Proforma_Vigencia > 0)
            {
                Query.Where(new TField("A", "Proforma_Vigencia"), OperadoresFiltros.Igual, new TValue(pEmpresas.Proforma_Vigencia));
            }
            if (pEmpresas.Variacion_Facturas > 0)
            {
                Query.Where(new TField("A", "Variacion_Facturas"), OperadoresFiltros.Igual, new TValue(pEmpresas.Variacion_Facturas));
            }
            if (pEmpresas.Emp_Art_Libre > 0)
            {
                Query.Where(new TField("A", "Emp_Art_Libre"), OperadoresFiltros.Igual, new TValue(pEmpresas.Emp_Art_Libre));
            }
            if (pEmpresas.Emp_Art_Controlado > 0)
            {
                Query.Where(new TField("A", "Emp_Art_Controlado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Emp_Art_Controlado));
            }
            if (pEmpresas.Emp_IV_Nombre != null & pEmpresas.Emp_IV_Nombre != "")
            {
                Query.Where(new TField("A", "Emp_IV_Nombre"), OperadoresFiltros.Igual, new TValue(pEmpresas.Emp_IV_Nombre));
            }
            if (pEmpresas.Autorizado != null & pEmpresas.Autorizado != "")
            {
                Query.Where(new TField("A", "Autorizado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Autorizado));
            }
            if (pEmpresas.Copias_Contado > 0)
            {
                Query.Where(new TField("A", "Copias_Contado"), OperadoresFiltros.Igual, new TValue(pEmpresas.Copias_Contado));
            }
            if (pEmpresas.Copias_Credito > 0)
            {
                Query.Where(new TField("A", "Copias_Credito"), OperadoresFiltros.Igual, new TValue(pEmpresas.Copias_Credito));
            }
            if (pEmpresas.cuenta_ajuste > 0)
            {
                Query.Where(new TField("A", "cuenta_ajuste"), OperadoresFiltros.Igual, new TValue(pEmpresas.cuenta_ajuste));
            }
            if (pEmpresas.monto_ajuste > 0)
            {
                Query.Where(new TField("A", "monto_ajuste"), OperadoresFiltros.Igual, new TValue(pEmpresas.monto_ajuste));
            }
            if (pEmpresas.Usa_Interfaz_Contable != null & pEmpresas.Usa_Interfaz_Contable != "")
            {
                Query.Where(new TField("A", "Usa_Interfaz_Contable"), OperadoresFiltros.Igual, new TValue(pEmpresas.Usa_Interfaz_Contable));
            }
            // Costo_Ultima_Compra is a string property, so its filter uses the null-or-empty test
            // and not the greater-than-zero one.
            if (pEmpresas.Costo_Ultima_Compra != null & pEmpresas.Costo_Ultima_Compra != "")
            {
                Query.Where(new TField("A", "Costo_Ultima_Compra"), OperadoresFiltros.Igual, new TValue(pEmpresas.Costo_Ultima_Compra));
            }
            if (pEmpresas.Corporacion_id > 0)
            {
                Query.Where(new TField("A", "Corporacion_id"), OperadoresFiltros.Igual, new TValue(pEmpresas.Corporacion_id));
            }
            if (pEmpresas.PerdGananCC > 0)
            {
                Query.Where(new TField("A", "PerdGananCC"), OperadoresFiltros.Igual, new TValue(pEmpresas.PerdGananCC));
            }

            // If Open returns false, the else branch logs and records the error, and the empty
            // list created at the start is returned.
            if (Query.Open())
            {
                // With zero rows the list stays empty and no error is recorded, since finding
                // nothing is not treated as a failure.
                if (Query.RowCount > 0)
                {
                    // Rows are read from Query.Data directly, unlike in ListKey, so Listar leaves
                    // the shared _Data set untouched.
                    foreach (DataRow item in Query.Data.Rows)
                    {
                        // Each row gets its own new record, so the returned items are separate
                        // objects from pEmpresas and from each other.
                        TRegEmpresas Reg = new TRegEmpresas();
                        // Field<int> unboxes exactly, so ID must come back as a 32-bit integer. A
                        // NULL here, or in any other int, Int16 or DateTime read below, throws
                        // InvalidCastException, and the exception leaves Listar with no list
                        // returned.
                        Reg.ID = item.Field<int>("ID");
                        Reg.Nombre = item.Field<string>("Nombre");
                        Reg.Cedula_Juridica = item.Field<string>("Cedula_Juridica");
                        Reg.Telefono = item.Field<string>("Telefono");
                        Reg.Fax = item.Field<string>("Fax");
                        Reg.Direccion = item.Field<string>("Direccion");
                        Reg.EMail = item.Field<string>("EMail");
                        Reg.Comentario = item.Field<string>("Comentario");
                        // Periodo is read back as a DateTime although it was written as yyyyMMdd
                        // text, so the provider must return the column as a DateTime for this read
                        // to work.
                        Reg.Periodo = item.Field<DateTime>("Periodo");
                        Reg.PerdGanan = item.Field<int>("PerdGanan");
                        Reg.InicioPeriodo = item.Field<DateTime>("InicioPeriodo");
                        // Field<byte[]> returns null for a NULL Logo instead of throwing, because
                        // byte[] is a reference type, so callers must allow for a missing logo.
                        Reg.Logo = item.Field<byte[]>("Logo");
                        Reg.Cuenta_IV = item.Field<int>("Cuenta_IV");
                        // Plazo_Apartado is read as Int16, so its column must come back as a
                        // 16-bit value; reading it with Field<int> would throw.
                        Reg.Plazo_Apartado = item.Field<Int16>("Plazo_Apartado");
                        Reg.Orden_Compra = item.Field<int>("Orden_Compra");
                        Reg.Apartado_Fecha1 = item.Field<DateTime>("Apartado_Fecha1");
                        Reg.Apartado_Fecha2 = item.Field<DateTime>("Apartado_Fecha2");
                        Reg.Apartado_Fecha3 = item.Field<DateTime>("Apartado_Fecha3");
                        Reg.Apartado_Redondeo = item.Field<int>("Apartado_Redondeo");
                        Reg.Nota_Credito = item.Field<int>("Nota_Credito");
                        Reg.Nota_Debito = item.Field<int>("Nota_Debito");
                        Reg.Interfaz_Compras_CxP = item.Field<string>("Interfaz_Compras_CxP");
                        Reg.Interfaz_Pv_CxC = item.Field<string>("Interfaz_Pv_CxC");
                        Reg.Activa_IN_Cxp = item.Field<string>("Activa_IN_Cxp");
                        Reg.Cuenta_X_Pagar_Proveedor = item.Field<string>("Cuenta_X_Pagar_Proveedor");
                        Reg.Cuenta_x_Diferencial_Cambiario = item.Field<string>("Cuenta_x_Diferencial_Cambiario");
                        Reg.Factura_Pie = item.Field<string>("Factura_Pie");
                        Reg.Cuenta_Bancaria = item.Field<string>("Cuenta_Bancaria");
                        Reg.Pie_Factura1 = item.Field<string>("Pie_Factura1");
                        Reg.Pie_Factura2 = item.Field<string>("Pie_Factura2");
                        Reg.Pie_Factura3 = item.Field<string>("Pie_Factura3");
                        Reg.Pie_Factura4 = item.Field<string>("Pie_Factura4");
                        Reg.Pie_Factura5 = item.Field<string>("Pie_Factura5");
                        Reg.Prefijo_Cliente = item.Field<string>("Prefijo_Cliente");
                        Reg.Acciones_x_Monto = item.Field<int>("Acciones_x_Monto");
                        Reg.Leyenda = item.Field<string>("Leyenda");
                        Reg.Factura_Mayoreo = item.Field<int>("Factura_Mayoreo");
                        // UpdateCtl and Fecha_Diferencial come back as full DateTime values,
                        // including the time of day that Modificar writes with them.
                        Reg.UpdateCtl = item.Field<DateTime>("UpdateCtl");
                        Reg.Fecha_Diferencial = item.Field<DateTime>("Fecha_Diferencial");
                        Reg.Consecutivo_Proforma = item.Field<int>("Consecutivo_Proforma");
                        Reg.Prefijo_Articulo = item.Field<string>("Prefijo_Articulo");
                        Reg.Cuenta_x_Pagar = item.Field<string>("Cuenta_x_Pagar");
                        Reg.Cuenta_Impuesto_Venta = item.Field<string>("Cuenta_Impuesto_Venta");
                        Reg.Valida_Clientes = item.Field<string>("Valida_Clientes");
                        Reg.Url_Servicios_Publicos = item.Field<string>("Url_Servicios_Publicos");
                        Reg.Cons_FactCredito_Mayoreo = item.Field<int>("Cons_FactCredito_Mayoreo");
                        Reg.Cons_DevCredito_Mayoreo = item.Field<int>("Cons_DevCredito_Mayoreo");
                        Reg.Cons_Contado_Mayoreo = item.Field<int>("Cons_Contado_Mayoreo");
                        Reg.Cons_DevContado_Mayoreo = item.Field<int>("Cons_DevContado_Mayoreo");
                        Reg.Imprime_Formulario = item.Field<string>("Imprime_Formulario");
                        Reg.Comentario_Factura_Proforma = item.Field<string>("Comentario_Factura_Proforma");
                        Reg.Comentario_Consignacion = item.Field<string>("Comentario_Consignacion");
                        Reg.Comentario_Factura_Nacional = item.Field<string>("Comentario_Factura_Nacional");
                        Reg.Comentario_Factura_Exterior = item.Field<string>("Comentario_Factura_Exterior");
                        Reg.Redondeo_Factor = item.Field<int>("Redondeo_Factor");
                        Reg.Titulo_Etiqueta = item.Field<string>("Titulo_Etiqueta");
                        Reg.Servicio_Subsidiado = item.Field<string>("Servicio_Subsidiado");
                        Reg.Servicio_No_Subsidiado = item.Field<string>("Servicio_No_Subsidiado");
                        Reg.Nombre_Archivo = item.Field<string>("Nombre_Archivo");
                        Reg.Comentario_Orden_Compra = item.Field<string>("Comentario_Orden_Compra");
                        Reg.Teclas_Cierre_Kiosko = item.Field<string>("Teclas_Cierre_Kiosko");
                        Reg.Tipo_FormularioFact = item.Field<string>("Tipo_FormularioFact");
                        // Modificar stamps Fec_Actualizacion through TGetDate, so after a full
                        // update this reflects that stamp and not anything the caller set.
                        Reg.Fec_Actualizacion = item.Field<DateTime>("Fec_Actualizacion");
                        Reg.Catalogo_Unificado = item.Field<string>("Catalogo_Unificado");
                        Reg.Empresas_Conjuntas = item.Field<string>("Empresas_Conjuntas");
                        Reg.cant_copias = item.Field<int>("cant_copias");
                        Reg.Empresa_Tipo_Formulario_Credito = item.Field<string>("Empresa_Tipo_Formulario_Credito");
                        Reg.Empresa_Nomenclatura = item.Field<string>("Empresa_Nomenclatura");
                        Reg.Tipo_FormularioFact_PV = item.Field<string>("Tipo_FormularioFact_PV");
                        Reg.Emp_IV_Nombre = item.Field<string>("Emp_IV_Nombre");
                        Reg.Autorizado = item.Field<string>("Autorizado");
                        Reg.Copias_Contado = item.Field<int>("Copias_Contado");
                        Reg.Copias_Credito = item.Field<int>("Copias_Credito");
                        Reg.cuenta_ajuste = item.Field<int>("cuenta_ajuste");
                        Reg.Usa_Interfaz_Contable = item.Field<string>("Usa_Interfaz_Contable");
                        Reg.Costo_Ultima_Compra = item.Field<string>("Costo_Ultima_Compra");
                        Reg.PerdGananCC = item.Field<int>("PerdGananCC");
                        // FinPeriodo is the computed column from the TDateADD above and exists
                        // only in this result set.
                        Reg.FinPeriodo = item.Field<DateTime>("FinPeriodo");
                        
                        // Rows are added in the order the query returns them; this query asks for
                        // no ordering, so the order is whatever the database gives.
                        Lista.Add(Reg);
                    }

                }

            }
            else
            {
                // The error is logged under the Listar label and kept in MsgError, and any rows
                // already mapped are not involved because the loop only runs after a successful
                // Open.
                Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                MsgError = Query.MSG_Error;
            }

            return Lista;
        }

        /// <summary>
        /// Fetches the single company whose ID equals the int argument, with more columns than
        /// Listar maps, including Nombre_Comercial, Corporacion_id and UtilizaCentroCosto. When no
        /// row has that ID, or when the query fails, the caller gets the freshly constructed
        /// TRegEmpresas created first. MsgError separates a failure from a miss.
        /// </summary>
        public TRegEmpresas ListKey(int pEmpresas)
        {
            // The fallback result, which is replaced only when a row is found and fully read.
            TRegEmpresas pRegistro = new TRegEmpresas();

            TQuery Query = new TQuery(_Transaccion.Conexion);
            Query.Selected(new TField("A", "ID"));
            Query.Selected(new TField("A", "Nombre"));
            Query.Selected(new TField("A", "Cedula_Juridica"));
            Query.Selected(new TField("A", "Telefono"));
            Query.Selected(new TField("A", "Fax"));
            Query.Selected(new TField("A", "Direccion"));
            Query.Selected(new TField("A", "EMail"));
            Query.Selected(new TField("A", "Comentario"));
            Query.Selected(new TField("A", "Periodo"));
            Query.Selected(new TField("A", "PerdGanan"));
            Query.Selected(new TField("A", "InicioPeriodo"));
            Query.Selected(new TField("A", "Logo"));
            Query.Selected(new TField("A", "Porc_Iv"));
            Query.Selected(new TField("A", "Porc_Apartado"));
            Query.Selected(new TField("A", "Porc_Max_Desc"));
            Query.Selected(new TField("A", "Cuenta_IV"));
            Query.Selected(new TField("A", "Plazo_Apartado"));
            Query.Selected(new TField("A", "Orden_Compra"));
            Query.Selected(new TField("A", "Apartado_Fecha1"));
            Query.Selected(new TField("A", "Apartado_Fecha2"));
            Query.Selected(new TField("A", "Apartado_Fecha3"));
            Query.Selected(new TField("A", "Apartado_Redondeo"));
            Query.Selected(new TField("A", "Suc_id"));
            Query.Selected(new TField("A", "Bod_id"));
            Query.Selected(new TField("A", "Nota_Credito"));
            Query.Selected(new TField("A", "Nota_Debito"));
            Query.Selected(new TField("A", "Interfaz_Compras_CxP"));
            Query.Selected(new TField("A", "Interfaz_Pv_CxC"));
            Query.Selected(new TField("A", "Activa_IN_Cxp"));
            Query.Selected(new TField("A", "Cuenta_X_Pagar_Proveedor"));
            Query.Selected(new TField("A", "Cuenta_x_Diferencial_Cambiario"));
            Query.Selected(new TField("A", "Tipo_Cambio"));
            Query.Selected(new TField("A", "Porc_mano_obra"));
            Query.Selected(new TField("A", "Factura_Pie"));
            Query.Selected(new TField("A", "Emp_TC_Venta"));
            Query.Selected(new TField("A", "Emp_TC_Compra"));
            Query.Selected(new TField("A", "Cuenta_Bancaria"));
            Query.Selected(new TField("A", "Monto_Minimo_Cheque"));
            Query.Selected(new TField("A", "Pie_Factura1"));
            Query.Selected(new TField("A", "Pie_Factura2"));
            Query.Selected(new TField("A", "Pie_Factura3"));
            Query.Selected(new TField("A", "Pie_Factura4"));
            Query.Selected(new TField("A", "Pie_Factura5"));
            Query.Selected(new TField("A", "Movimiento_apartado"));
            Query.Selected(new TField("A", "Prefijo_Cliente"));
            Query.Selected(new TField("A", "Compra_Minima"));
            Query.Selected(new TField("A", "Acciones_x_Monto"));
            Query.Selected(new TField("A", "Leyenda"));
            Query.Selected(new TField("A", "Factura_Mayoreo"));
            Query.Selected(new TField("A", "UpdateCtl"));
            Query.Selected(new TField("A", "Fecha_Diferencial"));
            Query.Selected(new TField("A", "Consecutivo_Proforma"));
            Query.Selected(new TField("A", "Prefijo_Articulo"));
            Query.Selected(new TField("A", "Cuenta_x_Pagar"));
            Query.Selected(new TField("A", "Cuenta_Impuesto_Venta"));
            Query.Selected(new TField("A", "Valida_Clientes"));
            Query.Selected(new TField("A", "Url_Servicios_Publicos"));
            Query.Selected(new TField("A", "Cons_FactCredito_Mayoreo"));
            Query.Selected(new TField("A", "Cons_DevCredito_Mayoreo"));
            Query.Selected(new TField("A", "Cons_Contado_Mayoreo"));
            Query.Selected(new TField("A", "Cons_DevContado_Mayoreo"));
            Query.Selected(new TField("A", "Imprime_Formulario"));
            Query.Selected(new TField("A", "Sucursal_Origen"));
            Query.Selected(new TField("A", "Comentario_Factura_Proforma"));
            Query.Selected(new TField("A", "Comentario_Consignacion"));
            Query.Selected(new TField("A", "Comentario_Factura_Nacional"));
            Query.Selected(new TField("A", "Comentario_Factura_Exterior"));
            Query.Selected(new TField("A", "Redondeo_Factor"));
            Query.Selected(new TField("A", "Redondeo_Apartir_de"));
            Query.Selected(new TField("A", "Titulo_Etiqueta"));
            Query.Selected(new TField("A", "Servicio_Subsidiado"));
            Query.Selected(new TField("A", "Servicio_No_Subsidiado"));
            Query.Selected(new TField("A", "Nombre_Archivo"));
            Query.Selected(new TField("A", "Comentario_Orden_Compra"));
            Query.Selected(new TField("A", "Teclas_Cierre_Kiosko"));
            Query.Selected(new TField("A", "Tipo_FormularioFact"));
            Query.Selected(new TField("A", "Porc_Retencion"));
            Query.Selected(new TField("A", "Fec_Actualizacion"));
            Query.Selected(new TField("A", "Catalogo_Unificado"));
            Query.Selected(new TField("A", "Empresas_Conjuntas"));
            Query.Selected(new TField("A", "Actualizar_Registros"));
            Query.Selected(new TField("A", "cant_copias"));
            Query.Selected(new TField("A", "Transmitido_Remoto"));
            Query.Selected(new TField("A", "Empresa_Tipo_Formulario_Credito"));
            Query.Selected(new TField("A", "Empresa_Nomenclatura"));
            Query.Selected(new TField("A", "Tipo_FormularioFact_PV"));
            Query.Selected(new TField("A", "Lineas_Proforma"));
            Query.Selected(new TField("A", "Proforma_Vigencia"));
            Query.Selected(new TField("A", "Variacion_Facturas"));
            Query.Selected(new TField("A", "Emp_Art_Libre"));
            Query.Selected(new TField("A", "Emp_Art_Controlado"));
            Query.Selected(new TField("A", "Emp_IV_Nombre"));
            Query.Selected(new TField("A", "Autorizado"));
            Query.Selected(new TField("A", "Copias_Contado"));
            Query.Selected(new TField("A", "Copias_Credito"));
            Query.Selected(new TField("A", "cuenta_ajuste"));
            Query.Selected(new TField("A", "monto_ajuste"));
            Query.Selected(new TField("A", "Usa_Interfaz_Contable"));
            Query.Selected(new TField("A", "Costo_Ultima_Compra"));
            Query.Selected(new TField("A", "Fecha_Actualizacion"));
            Query.Selected(new TField("A", "Corporacion_id"));
            Query.Selected(new TField("A", "PerdGananCC"));
            Query.Selected(new TField("A", "UtilizaCentroCosto"));
            // Nombre_Comercial is selected here but not in Listar, so of the two readers only this
            // one returns it.
            Query.Selected(new TField("A", "Nombre_Comercial"));
            // The same computed FinPeriodo as in Listar: InicioPeriodo plus 11 in unit MM.
            Query.Selected(new TDateADD(new TField("A", "InicioPeriodo"), new TValue(11), PartOfDate.MM, "FinPeriodo"));
            Query.From(new TFrom("Empresas", "A", true));
            // This ID filter is unconditional, so an ID of 0 or below is still searched for,
            // unlike in Listar where such a value turns the filter off.
            Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pEmpresas));

            if (Query.Open())
            {
                // Zero rows leaves the fallback record in place and records no error.
                if (Query.RowCount > 0)
                {
                    // The result table replaces any earlier one in the shared `_Data` set, and the
                    // row is then read from its first table.
                    _Data.Tables.Clear();
                    _Data.Tables.Add(Query.Data);
                    // Only the first row is used; if several rows shared the ID, the others would
                    // be ignored.
                    DataRow Row = _Data.Tables[0].Rows[0];
                    TRegEmpresas Registro = new TRegEmpresas();
                    // The reads from here through Costo_Ultima_Compra follow the same columns,
                    // order and types as the loop in Listar, so a change to a column's type has to
                    // be made in both places.
                    Registro.ID = Row.Field<int>("ID");
                    Registro.Nombre = Row.Field<string>("Nombre");
                    Registro.Cedula_Juridica = Row.Field<string>("Cedula_Juridica");
                    Registro.Telefono = Row.Field<string>("Telefono");
                    Registro.Fax = Row.Field<string>("Fax");
                    Registro.Direccion = Row.Field<string>("Direccion");
                    Registro.EMail = Row.Field<string>("EMail");
                    Registro.Comentario = Row.Field<string>("Comentario");
                    Registro.Periodo = Row.Field<DateTime>("Periodo");
                    Registro.PerdGanan = Row.Field<int>("PerdGanan");
                    Registro.InicioPeriodo = Row.Field<DateTime>("InicioPeriodo");
                    // As in Listar, a NULL Logo yields null, while a NULL in any of the value-type
                    // reads around it throws.
                    Registro.Logo = Row.Field<byte[]>("Logo");
                    Registro.Cuenta_IV = Row.Field<int>("Cuenta_IV");
                    Registro.Plazo_Apartado = Row.Field<Int16>("Plazo_Apartado");
                    Registro.Orden_Compra = Row.Field<int>("Orden_Compra");
                    Registro.Apartado_Fecha1 = Row.Field<DateTime>("Apartado_Fecha1");
                    Registro.Apartado_Fecha2 = Row.Field<DateTime>("Apartado_Fecha2");
                    Registro.Apartado_Fecha3 = Row.Field<DateTime>("Apartado_Fecha3");
                    Registro.Apartado_Redondeo = Row.Field<int>("Apartado_Redondeo");
                    Registro.Nota_Credito = Row.Field<int>("Nota_Credito");
                    Registro.Nota_Debito = Row.Field<int>("Nota_Debito");
                    Registro.Interfaz_Compras_CxP = Row.Field<string>("Interfaz_Compras_CxP");
                    Registro.Interfaz_Pv_CxC = Row.Field<string>("Interfaz_Pv_CxC");
                    Registro.Activa_IN_Cxp = Row.Field<string>("Activa_IN_Cxp");
                    Registro.Cuenta_X_Pagar_Proveedor = Row.Field<string>("Cuenta_X_Pagar_Proveedor");
                    Registro.Cuenta_x_Diferencial_Cambiario = Row.Field<string>("Cuenta_x_Diferencial_Cambiario");
                    Registro.Factura_Pie = Row.Field<string>("Factura_Pie");
                    Registro.Cuenta_Bancaria = Row.Field<string>("Cuenta_Bancaria");
                    Registro.Pie_Factura1 = Row.Field<string>("Pie_Factura1");
                    Registro.Pie_Factura2 = Row.Field<string>("Pie_Factura2");
                    Registro.Pie_Factura3 = Row.Field<string>("Pie_Factura3");
                    Registro.Pie_Factura4 = Row.Field<string>("Pie_Factura4");
                    Registro.Pie_Factura5 = Row.Field<string>("Pie_Factura5");
                    Registro.Prefijo_Cliente = Row.Field<string>("Prefijo_Cliente");
                    Registro.Acciones_x_Monto = Row.Field<int>("Acciones_x_Monto");
                    Registro.Leyenda = Row.Field<string>("Leyenda");
                    Registro.Factura_Mayoreo = Row.Field<int>("Factura_Mayoreo");
                    Registro.UpdateCtl = Row.Field<DateTime>("UpdateCtl");
                    Registro.Fecha_Diferencial = Row.Field<DateTime>("Fecha_Diferencial");
                    Registro.Consecutivo_Proforma = Row.Field<int>("Consecutivo_Proforma");
                    Registro.Prefijo_Articulo = Row.Field<string>("Prefijo_Articulo");
                    Registro.Cuenta_x_Pagar = Row.Field<string>("Cuenta_x_Pagar");
                    Registro.Cuenta_Impuesto_Venta = Row.Field<string>("Cuenta_Impuesto_Venta");
                    Registro.Valida_Clientes = Row.Field<string>("Valida_Clientes");
                    Registro.Url_Servicios_Publicos = Row.Field<string>("Url_Servicios_Publicos");
                    Registro.Cons_FactCredito_Mayoreo = Row.Field<int>("Cons_FactCredito_Mayoreo");
                    Registro.Cons_DevCredito_Mayoreo = Row.Field<int>("Cons_DevCredito_Mayoreo");
                    Registro.Cons_Contado_Mayoreo = Row.Field<int>("Cons_Contado_Mayoreo");
                    Registro.Cons_DevContado_Mayoreo = Row.Field<int>("Cons_DevContado_Mayoreo");
                    Registro.Imprime_Formulario = Row.Field<string>("Imprime_Formulario");
                    Registro.Comentario_Factura_Proforma = Row.Field<string>("Comentario_Factura_Proforma");
                    Registro.Comentario_Consignacion = Row.Field<string>("Comentario_Consignacion");
                    Registro.Comentario_Factura_Nacional = Row.Field<string>("Comentario_Factura_Nacional");
                    Registro.Comentario_Factura_Exterior = Row.Field<string>("Comentario_Factura_Exterior");
                    Registro.Redondeo_Factor = Row.Field<int>("Redondeo_Factor");
                    Registro.Titulo_Etiqueta = Row.Field<string>("Titulo_Etiqueta");
                    Registro.Servicio_Subsidiado = Row.Field<string>("Servicio_Subsidiado");
                    Registro.Servicio_No_Subsidiado = Row.Field<string>("Servicio_No_Subsidiado");
                    Registro.Nombre_Archivo = Row.Field<string>("Nombre_Archivo");
                    Registro.Comentario_Orden_Compra = Row.Field<string>("Comentario_Orden_Compra");
                    Registro.Teclas_Cierre_Kiosko = Row.Field<string>("Teclas_Cierre_Kiosko");
                    Registro.Tipo_FormularioFact = Row.Field<string>("Tipo_FormularioFact");
                    Registro.Fec_Actualizacion = Row.Field<DateTime>("Fec_Actualizacion");
                    Registro.Catalogo_Unificado = Row.Field<string>("Catalogo_Unificado");
                    Registro.Empresas_Conjuntas = Row.Field<string>("Empresas_Conjuntas");
                    Registro.cant_copias = Row.Field<int>("cant_copias");
                    Registro.Empresa_Tipo_Formulario_Credito = Row.Field<string>("Empresa_Tipo_Formulario_Credito");
                    Registro.Empresa_Nomenclatura = Row.Field<string>("Empresa_Nomenclatura");
                    Registro.Tipo_FormularioFact_PV = Row.Field<string>("Tipo_FormularioFact_PV");
                    Registro.Emp_IV_Nombre = Row.Field<string>("Emp_IV_Nombre");
                    Registro.Autorizado = Row.Field<string>("Autorizado");
                    Registro.Copias_Contado = Row.Field<int>("Copias_Contado");
                    Registro.Copias_Credito = Row.Field<int>("Copias_Credito");
                    Registro.cuenta_ajuste = Row.Field<int>("cuenta_ajuste");
                    Registro.Usa_Interfaz_Contable = Row.Field<string>("Usa_Interfaz_Contable");
                    Registro.Costo_Ultima_Compra = Row.Field<string>("Costo_Ultima_Compra");
                    
                    // Corporacion_id is read as Int16, so its column must come back as a 16-bit
                    // integer; among the readers in this class only this method loads it.
                    Registro.Corporacion_id = Row.Field<Int16>("Corporacion_id");
                    Registro.PerdGananCC = Row.Field<int>("PerdGananCC");
                    // UtilizaCentroCosto has to come back as a Boolean, and a NULL in it throws
                    // like the other value-type reads.
                    Registro.UtilizaCentroCosto = Row.Field<Boolean>("UtilizaCentroCosto");
                    Registro.EMail = Row.Field<string>("EMail");
                    // A NULL Nombre_Comercial is harmless, since a string read yields null.
                    Registro.Nombre_Comercial = Row.Field<string>("Nombre_Comercial");
                    // FinPeriodo follows whatever InicioPeriodo holds in the database at read
                    // time, so ModificarLimitePeriodo moves it as well.
                    Registro.FinPeriodo = Row.Field<DateTime>("FinPeriodo");
                    // The new record replaces the fallback only after every field read has
                    // succeeded; an exception from any read propagates out of the method instead.
                    pRegistro = Registro;
                }
            }
            else
            {
                // Failures here are logged under Listar, the same label the list method uses.
                Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                MsgError = Query.MSG_Error;
            }

            return pRegistro;

        }

        /// <summary>
        /// Looks up a company by its Nombre and Cedula_Juridica values and returns a record holding
        /// only ID, Nombre and Cedula_Juridica; the other properties keep the defaults of a new
        /// TRegEmpresas. After Guardar, which supplies no ID, this lookup can find the ID the
        /// stored row received. As in ListKey, a miss or a failure returns the blank record.
        /// </summary>
        public TRegEmpresas ListKeyCreada(TRegEmpresas pEmpresas)
        {
            TRegEmpresas pRegistro = new TRegEmpresas();

            TQuery Query = new TQuery(_Transaccion.Conexion);
            Query.Selected(new TField("A", "ID"));
            Query.Selected(new TField("A", "Nombre"));
            Query.Selected(new TField("A", "Cedula_Juridica"));
            Query.Selected(new TField("A", "Telefono"));
            Query.From(new TFrom("Empresas", "A", true));
            // Both conditions are added without the null-or-empty checks that Listar uses, so an
            // empty Nombre or Cedula_Juridica is searched for as a value and not ignored.
            Query.Where(new TField("A", "Nombre"), OperadoresFiltros.Igual, new TValue(pEmpresas.Nombre));
            Query.Where(new TField("A", "Cedula_Juridica"), OperadoresFiltros.Igual, new TValue(pEmpresas.Cedula_Juridica));

            if (Query.Open())
            {
                if (Query.RowCount > 0)
                {
                    // The shared _Data contents are replaced as in ListKey, so a later reader of
                    // _Data sees this smaller result in place of any earlier one.
                    _Data.Tables.Clear();
                    _Data.Tables.Add(Query.Data);
                    // When several rows share the same Nombre and Cedula_Juridica, the first
                    // returned row decides which ID comes back.
                    DataRow Row = _Data.Tables[0].Rows[0];
                    TRegEmpresas Registro = new TRegEmpresas();
                    Registro.ID = Row.Field<int>("ID");
                    Registro.Nombre = Row.Field<string>("Nombre");
                    Registro.Cedula_Juridica = Row.Field<string>("Cedula_Juridica");
                    pRegistro = Registro;
                }
            }
            else
            {
                Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
                MsgError = Query.MSG_Error;
            }

            return pRegistro;

        }

        /// <summary>
        /// Returns one more than the largest Identidad among the Empresas rows whose ID equals
        /// pEmpresas.ID. It returns 1 when there is no value to build on and -1 when the query
        /// fails. For example, stored Identidad values 7 and 41 give 42, and no matching row gives
        /// 1.
        /// </summary>
        public long GetNext_Identity(TRegEmpresas pEmpresas)
        {
            // -1 survives only on failure, since both branches of a successful Open overwrite it,
            // so callers can test for this value directly.
            long LngMax = -1;
            TRegEmpresas pRegistro = new TRegEmpresas();

            TQuery Query = new TQuery(_Transaccion.Conexion);
            // The MAX over Identidad is named Maximo. Like a SQL aggregate with no GROUP BY, it
            // yields one row even when nothing matches, with a NULL value, which is why Rows[0] is
            // read without a RowCount check.
            Query.Selected(new TMax(new TField("A", "Identidad"), "Maximo"));
            Query.From(new TFrom("Empresas", "A", true));
            // The maximum is taken only over rows with this ID, so the numbering runs per ID value
            // and not across the whole table.
            Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pEmpresas.ID));

            if (Query.Open())
            {
                // DBNull here means that no row matched or that every Identidad in the matching
                // rows was NULL, so numbering starts at 1.
                if (Convert.IsDBNull(Query.Data.Rows[0]["Maximo"]) == true)
                {
                    LngMax = 1;
                }
                else
                {
                    // Field<long> needs Maximo to come back as a 64-bit value, and a 32-bit result
                    // would make the unboxing throw. The +1 is done in long, so a maximum of 41
                    // returns 42.
                    LngMax = Query.Data.Rows[0].Field<long>("Maximo") + 1;
                }
            }
            else
            {
                // Logged under List, a label different from the Listar used by the readers above.
                Metodos.Save_Msg(this, Query.MSG_Error, "List");
                MsgError = Query.MSG_Error;
            }

            return LngMax;

        }

       
    }
}
