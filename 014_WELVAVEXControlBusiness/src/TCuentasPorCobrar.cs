/*
 * Wraps the data-access objects of LD.CuentasPorCobrar behind methods that each check the
 * connection string with the inherited ValidarConexion and build a fresh data object on the shared
 * _Transaccion.Conexion. Each method then returns either the requested record or list, or error
 * text carried in a MsgError field or in the returned string. Saves, updates and deletes run
 * inside _Transaccion.BeginTransaction and end in Commit or RollBack; reads only close the
 * connection. FacturaFE_Guardar chains an invoice insert, an optional electronic-invoicing call
 * through CXCProcesarFE and CreaServicioWebFE, and a final update, all in one transaction. Helper
 * failures reach callers through the shared MsgErrores property.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
// LD is what these lines call the program's WELVAVEX namespaces.
using LD = WELVAVEX;


namespace WELVAVEX.ControlBusiness
{
   /// <summary>
   /// Callers see outcomes in-band: a record or list item with MsgError filled, or a string that is
   /// either a result value or error text. The public methods catch exceptions themselves instead
   /// of letting them propagate.
   /// </summary>
   public class TCuentasPorCobrar : TControlBusiness
   {
      /// <summary>
      /// Shared error slot written by CreaServicioWebFE, CXCProcesarFE and
      /// CXCCierres_Ultima_Fecha_Cierre. FacturaFE_Guardar reads it after CXCProcesarFE fails. It
      /// is set to empty only in the constructor, so it holds the latest message any of those
      /// methods wrote.
      /// </summary>
      public string MsgErrores { get; set; }

      public string LDFASLogoCorreos { get; set; }

      /// <summary>
      /// Each field is reassigned with a new data object at the start of every method that uses it,
      /// so one call's Cols or ColsList never feeds the next call.
      /// </summary>
      LD.CuentasPorCobrar.TCXCCierres _CXCCierres;
      LD.CuentasPorCobrar.TCXCClientes _Clientes;
      LD.CuentasPorCobrar.TCXCAgentes _Agentes;
      LD.CuentasPorCobrar.TCXCFactura _Facturas;
      LD.CuentasPorCobrar.TCXCNotaCredito _Nota;
      LD.CuentasPorCobrar.TCXCRecibo _Recibo;

      /// <summary>
      /// The two GalvoVel values go to the TControlBusiness constructor, which is where
      /// _Transaccion and ValidarConexion, used by every method here, come from.
      /// </summary>
      public TCuentasPorCobrar()
       : base(GalvoVel.CXC, GalvoVel.LDFAS)
      {
         MsgErrores = "";
         LDFASLogoCorreos = "/Shared/images/LDFAS-logocorreos.png";
      }

      #region Cierre

      /// <summary>
      /// Looks up one record by the composite key Empresa, Fecha and Tipo. A key that matches
      /// nothing returns the blank record created at the start, with no MsgError, so callers must
      /// judge "not found" from empty fields.
      /// </summary>
      public WELVAVEX.AccesoTablas.TRegCXCCierres CXCCierres_Consulta(string pConexion, int pEmpresa, DateTime pFecha, string pTipo)
      {
         WELVAVEX.AccesoTablas.TRegCXCCierres res = new WELVAVEX.AccesoTablas.TRegCXCCierres();

         try
         {
            _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);

            if (ValidarConexion(pConexion))
            {
               _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
               _CXCCierres.Cols.Empresa = pEmpresa;
               _CXCCierres.Cols.Fecha = pFecha;
               _CXCCierres.Cols.Tipo = pTipo;
               // ListKey fills Cols from the key values set just above; only when it succeeds is
               // Cols handed back as the result.
               if (_CXCCierres.ListKey())
                  res = _CXCCierres.Cols;
            }
            else
               res = new WELVAVEX.AccesoTablas.TRegCXCCierres() { MsgError = "Conexión inválida" };

            // Reached on both the valid and the invalid-connection branch, so those two outcomes
            // close the connection before returning.
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            // Save_Msg records the exception text tagged with the method name; the caller then
            // gets a new record whose MsgError holds that same text.
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "CXCCierres_Consulta ");
            return new WELVAVEX.AccesoTablas.TRegCXCCierres { MsgError = Err.Message };
         }
      }

      /// <summary>
      /// Returns the filtered rows, or a list with a single record whose MsgError explains the
      /// failure. Callers must inspect the first item's MsgError rather than rely on the count; for
      /// example, a bad connection string yields one item reading "Conexión inválida".
      /// </summary>
      public List<WELVAVEX.AccesoTablas.TRegCXCCierres> CXCCierres_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
      {
         List<WELVAVEX.AccesoTablas.TRegCXCCierres> __Tabla = new List<WELVAVEX.AccesoTablas.TRegCXCCierres>();

         try
         {

            if (ValidarConexion(pConexion))
            {
               _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);

               // On success the result becomes the data object's ColsList itself, replacing the
               // empty list created at the start.
               if (_CXCCierres.Listar(pParam))
                  __Tabla = _CXCCierres.ColsList;
               else
                  __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCCierres { MsgError = _CXCCierres.MsgError });
            }
            else
               __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCCierres { MsgError = "Conexión inválida" });

            _Transaccion.Conexion.Close();
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "CXCCierres_Listar ");
            __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCCierres { MsgError = Err.Message });
         }

         return __Tabla;
      }

      /// <summary>
      /// Inserts one record in a transaction and returns its Tipo as text; any other returned text
      /// is an error message. For example, saving a record whose Tipo is "A" returns "A", while a
      /// failed Guardar returns the object's MsgError.
      /// </summary>
      public string CXCCierres_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCCierres pCXCCierres)
      {
         try
         {
            string res = "";
            // The transaction opens before the connection check, which is why the
            // invalid-connection branch must also call RollBack before it returns.
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
               _CXCCierres.Cols = pCXCCierres;

               if (!_CXCCierres.Guardar())
               {
                  _Transaccion.RollBack();
                  // The assignment inside the return just hands back the error text; the rollback
                  // above has already discarded the partial insert.
                  return res = _CXCCierres.MsgError;
               }

               res = _CXCCierres.Cols.Tipo.ToString();
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            // Commit comes before Close, so the insert is durable before the connection is
            // released.
            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "CXCCierres_Guardar ");
            return Err.Message;
         }
      }

      /// <summary>
      /// Updates the record in a transaction. An empty string means success; any non-empty string
      /// is an error message from Modificar, the connection check or an exception.
      /// </summary>
      public string CXCCierres_Modificar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCCierres pCXCCierres)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
               _CXCCierres.Cols = pCXCCierres;

               if (!_CXCCierres.Modificar())
               {
                  _Transaccion.RollBack();
                  return res = _CXCCierres.MsgError;
               }
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "CXCCierres_Modificar ");

            return Err.Message;
         }
      }

      /// <summary>
      /// Deletes by the same Empresa, Fecha and Tipo key that CXCCierres_Consulta reads. It follows
      /// the same convention: an empty string on success, error text otherwise.
      /// </summary>
      public string CXCCierres_Eliminar(string pConexion, int pEmpresa, DateTime pFecha, string pTipo)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _CXCCierres = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
               _CXCCierres.Cols.Empresa = pEmpresa;
               _CXCCierres.Cols.Fecha = pFecha;
               _CXCCierres.Cols.Tipo = pTipo;

               if (!_CXCCierres.Eliminar())
               {
                  _Transaccion.RollBack();
                  return res = _CXCCierres.MsgError;
               }
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "CXCCierres_Eliminar ");
            return Err.Message;
         }
      }

      /// <summary>
      /// Returns a date for the given company and type. On any failure it returns the fixed default
      /// built at the start and puts the reason in MsgErrores, so callers must compare against that
      /// default and read MsgErrores rather than expect an error value.
      /// </summary>
      public DateTime CXCCierres_Ultima_Fecha_Cierre(string pConexion, int pEmpresa, string pTipo)
      {
         DateTime value = new DateTime(1900, 1, 1, 0, 0, 0, 0);

         try
         {
            // Valida que el parámetro de conexión no llegue vacío.
            if (!ValidarConexion(pConexion))
               throw (new Exception("Conexión inválida"));

            // Uses a local object instead of the _CXCCierres field, so the field keeps whatever
            // the last Cierre method left in it.
            var poCXCCierre = new LD.CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
            value = poCXCCierre.Ultima_Fecha_Cierre(pEmpresa, pTipo);
         }
         catch (Exception ex)
         {
            MsgErrores = ex.Message;
            // Reassigns the default so the caller sees the same sentinel however far the try block
            // got before failing.
            value = new DateTime(1900, 1, 1, 0, 0, 0, 0);
         }
         finally
         {
            // Siempre cierra y libera el objeto de conexión que ocupa.
            _Transaccion.Conexion.Close();
         }

         return value;
      }

      #endregion

      #region Clientes

      /// <summary>
      /// Looks up one record by ID and Empresa. As with CXCCierres_Consulta, a miss returns a blank
      /// record without MsgError.
      /// </summary>
      public WELVAVEX.AccesoTablas.TRegCXCClientes Clientes_Consulta(string pConexion, int pID, int pEmpresa)
      {
         WELVAVEX.AccesoTablas.TRegCXCClientes res = new WELVAVEX.AccesoTablas.TRegCXCClientes();

         try
         {
            _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);
            if (ValidarConexion(pConexion))
            {
               _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);
               _Clientes.Cols.ID = pID;
               _Clientes.Cols.Empresa = pEmpresa;

               // Only a successful ListKey replaces the blank result with the loaded Cols.
               if (_Clientes.ListKey())
                  res = _Clientes.Cols;
            }
            else
               res = new WELVAVEX.AccesoTablas.TRegCXCClientes() { MsgError = "Conexión inválida" };

            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Clientes_Consulta ");
            return new WELVAVEX.AccesoTablas.TRegCXCClientes { MsgError = Err.Message };
         }
      }

      /// <summary>
      /// Same contract as CXCCierres_Listar: the rows on success, otherwise a single item carrying
      /// MsgError.
      /// </summary>
      public List<WELVAVEX.AccesoTablas.TRegCXCClientes> Clientes_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
      {
         List<WELVAVEX.AccesoTablas.TRegCXCClientes> __Tabla = new List<WELVAVEX.AccesoTablas.TRegCXCClientes>();

         try
         {

            if (ValidarConexion(pConexion))
            {
               _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);

               if (_Clientes.Listar(pParam))
                  __Tabla = _Clientes.ColsList;
               else
                  __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCClientes { MsgError = _Clientes.MsgError });
            }
            else
               __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCClientes { MsgError = "Conexión inválida" });

            _Transaccion.Conexion.Close();
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Clientes_Listar ");
            __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCClientes { MsgError = Err.Message });
         }

         return __Tabla;
      }

      /// <summary>
      /// Inserts in a transaction and returns Cols.ID as text after Guardar. Any ID that Guardar
      /// writes back into Cols is what the caller receives; an ID of 15 comes back as "15", and any
      /// non-numeric text is an error.
      /// </summary>
      public string Clientes_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCClientes pClientes)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);
               _Clientes.Cols = pClientes;

               if (!_Clientes.Guardar())
               {
                  _Transaccion.RollBack();
                  return res = _Clientes.MsgError;
               }

               // ID is read after Guardar rather than from the parameter, so a value set during
               // the save is the one reported.
               res = _Clientes.Cols.ID.ToString();
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Clientes_Guardar ");
            return Err.Message;
         }
      }

      /// <summary>
      /// Updates in a transaction. An empty string means success; anything else is the error text.
      /// </summary>
      public string Clientes_Modificar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCClientes pClientes)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);
               _Clientes.Cols = pClientes;

               if (!_Clientes.Modificar())
               {
                  _Transaccion.RollBack();
                  return res = _Clientes.MsgError;
               }
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Clientes_Modificar ");

            return Err.Message;
         }
      }

      /// <summary>
      /// Deletes by the ID and Empresa pair used by Clientes_Consulta. It returns an empty string
      /// on success.
      /// </summary>
      public string Clientes_Eliminar(string pConexion, int pID, int pEmpresa)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Clientes = new LD.CuentasPorCobrar.TCXCClientes(_Transaccion.Conexion);
               _Clientes.Cols.ID = pID;
               _Clientes.Cols.Empresa = pEmpresa;

               if (!_Clientes.Eliminar())
               {
                  _Transaccion.RollBack();
                  return res = _Clientes.MsgError;
               }
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Clientes_Eliminar ");
            return Err.Message;
         }
      }

      #endregion

      #region Agentes

      /// <summary>
      /// Read-only listing with the same single-error-item convention as the other Listar methods.
      /// </summary>
      public List<WELVAVEX.AccesoTablas.TRegCXCAgentes> Agentes_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
      {
         List<WELVAVEX.AccesoTablas.TRegCXCAgentes> __Tabla = new List<WELVAVEX.AccesoTablas.TRegCXCAgentes>();

         try
         {

            if (ValidarConexion(pConexion))
            {
               _Agentes = new LD.CuentasPorCobrar.TCXCAgentes(_Transaccion.Conexion);

               if (_Agentes.Listar(pParam))
                  __Tabla = _Agentes.ColsList;
               else
                  __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCAgentes { MsgError = _Agentes.MsgError });
            }
            else
               __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCAgentes { MsgError = "Conexión inválida" });

            _Transaccion.Conexion.Close();
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Agentes_Listar");
            __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCAgentes { MsgError = Err.Message });
         }

         return __Tabla;
      }

      #endregion

      #region Facturas

      /// <summary>
      /// Inserts the invoice in a transaction and returns "ID:" followed by Cols.Numero, for
      /// example "ID:1024". The prefix is what lets a caller tell a success from error text.
      /// </summary>
      public string Factura_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCFactura pFactura)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Facturas = new LD.CuentasPorCobrar.TCXCFactura(_Transaccion.Conexion);
               _Facturas.Cols = pFactura;

               if (!_Facturas.Guardar())
               {
                  _Transaccion.RollBack();
                  return res = _Facturas.MsgError;
               }

               res = "ID:" + _Facturas.Cols.Numero;
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Factura_Guardar");
            return Err.Message;
         }
      }

      /// <summary>
      /// Runs the whole invoice flow in one transaction: save the invoice, copy its number and two
      /// fields into the FE record, optionally call the web service, then run ActualizarFacturaFE.
      /// Every failure is thrown into the single catch, so the database work is rolled back as a
      /// unit. RollBack covers only the database; a document already accepted by the service's
      /// Insertar stays there.
      /// </summary>
      public string FacturaFE_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCFacturaFE facturaFE, WELVAVEX.AccesoTablas.TRegCXCFactura cxcFactura,
                                      WELVAVEX.AccesoTablas.TRegCXCParametros cxcParam, WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos cxcImpuesto,
                                      WELVAVEX.AccesoTablas.TRegCXCTipoCabys cxcCabys, WELVAVEX.AccesoTablas.TRegCXCClientes cxcCliente)
      {
         // Declared outside the try so both the success path and the catch can set it before the
         // finally closes the connection.
         string res = "";

         try
         {
            // Abre la transacción
            _Transaccion.BeginTransaction();

            // Verifica que la conexión ingresada sea válida.
            if (!ValidarConexion(pConexion))
            throw (new Exception("Conexión inválida"));

            // Guarda la factura.
            _Facturas = new LD.CuentasPorCobrar.TCXCFactura(_Transaccion.Conexion);
            // Guardar operates on the caller's invoice record; the values read from Cols
            // afterwards reflect what the save produced.
            _Facturas.Cols = cxcFactura;

            // A false Guardar is turned into an exception so the catch below performs the rollback
            // and logging in one place.
            if (!_Facturas.Guardar())
               throw (new Exception(_Facturas.MsgError));

            // Obtiene el número de factura recién insertado para usarlo en la creación y actualización de las tablas
            // CXC_FACTURAS_FE y CXC_FACTURAS.
            facturaFE.Numero = _Facturas.Cols.Numero;
            // Vendedor and Cobrador are taken from the saved record rather than from the caller's
            // FE record, so values present after Guardar win.
            facturaFE.Vendedor = _Facturas.Cols.Vendedor;
            facturaFE.Cobrador = _Facturas.Cols.Cobrador;
            // Setting the number on the caller's record makes it match the saved row when it
            // becomes Cols again before ActualizarFacturaFE.
            cxcFactura.Numero = _Facturas.Cols.Numero;

            // Realiza la llamada al servicio web de facturación electrónica si el parámetro de utiliza FE está habilitado.
            if (cxcParam.Utiliza_FE == true)
            {
               // CXCProcesarFE reports failure by returning false and writing the reason to
               // MsgErrores; rethrowing that text makes it the returned result. When Utiliza_FE is
               // not true, no web call is made and cxcFactura keeps whatever ClaveNumerica and
               // NumConsecutivo the caller supplied.
               if (!CXCProcesarFE(facturaFE, cxcFactura, cxcParam, cxcImpuesto, cxcCabys, cxcCliente))
                  throw (new Exception(MsgErrores));
            }

            // Actualiza los valores en la tabla de CxC_Facturas.
            _Facturas.Cols = cxcFactura;
            // Runs whether or not the web service was used. When it was, this is where the Clave
            // and NumeroConsecutivo copied into cxcFactura are written to the database.
            if (!_Facturas.ActualizarFacturaFE())
               throw (new Exception(_Facturas.MsgError));

            // Termina la transacción.
            _Transaccion.Commit();
            // The result is set only after Commit succeeds, in the same "ID:" form Factura_Guardar
            // uses.
            res = "ID:" + _Facturas.Cols.Numero;

         }
         catch (Exception Err)
         {
            // The message is captured first so the same text is both logged and returned, even if
            // it came from MsgErrores.
            res = Err.Message;
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, res, "FacturaFE_Guardar");
         }

         finally
         {
            // The finally block closes the connection on success and on every failure path alike.
            _Transaccion.Conexion.Close();
         }

         return res;
      }

      /// <summary>
      /// Returns the filtered invoices. Unlike the other Listar methods, a false result from Listar
      /// leaves the list empty with no MsgError item, so an empty list here covers both no rows and
      /// a failed query.
      /// </summary>
      public List<WELVAVEX.AccesoTablas.TRegCXCFactura> Factura_Listar(string pConexion, WELVAVEX.AccesoTablas.ParamFilter pParam)
      {
         List<WELVAVEX.AccesoTablas.TRegCXCFactura> __Tabla = new List<WELVAVEX.AccesoTablas.TRegCXCFactura>();

         try
         {
            if (ValidarConexion(pConexion))
            {
               _Facturas = new LD.CuentasPorCobrar.TCXCFactura(_Transaccion.Conexion);

               if (_Facturas.Listar(pParam)) __Tabla = _Facturas.ColsList;
            }
            else
               __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCFactura { MsgError = "Conexión inválida" });

            _Transaccion.Conexion.Close();
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Factura_Listar ");
            __Tabla.Add(new WELVAVEX.AccesoTablas.TRegCXCFactura { MsgError = Err.Message });
         }

         return __Tabla;
      }

      #endregion

      #region Notas de Crédito

      /// <summary>
      /// Inserts a note through TCXCNotaCredito in a transaction and returns "ID:" plus its Numero,
      /// or the error text.
      /// </summary>
      public string Nota_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCNota pNota)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Nota = new LD.CuentasPorCobrar.TCXCNotaCredito(_Transaccion.Conexion);
               _Nota.Cols = pNota;

               if (!_Nota.Guardar())
               {
                  _Transaccion.RollBack();
                  return res = _Nota.MsgError;
               }

               res = "ID:" + _Nota.Cols.Numero;
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Nota_Guardar");
            return Err.Message;
         }
      }

      #endregion

      #region Recibo

      /// <summary>
      /// Inserts a receipt in a transaction and returns "ID:" plus its Numero, or the error text,
      /// in the same form as Factura_Guardar.
      /// </summary>
      public string Recibo_Guardar(string pConexion, WELVAVEX.AccesoTablas.TRegCXCRecibo pRecibo)
      {
         try
         {
            string res = "";
            _Transaccion.BeginTransaction();

            if (ValidarConexion(pConexion))
            {
               _Recibo = new LD.CuentasPorCobrar.TCXCRecibo(_Transaccion.Conexion);
               _Recibo.Cols = pRecibo;

               if (!_Recibo.Guardar())
               {
                  _Transaccion.RollBack();
                  return res = _Recibo.MsgError;
               }

               res = "ID:" + _Recibo.Cols.Numero;
            }
            else
            {
               _Transaccion.RollBack();
               return res = "Conexión inválida";
            }

            _Transaccion.Commit();
            _Transaccion.Conexion.Close();
            return res;
         }
         catch (Exception Err)
         {
            _Transaccion.RollBack();
            LD.Mensajes.Metodos.Save_Msg(this, Err.Message, "Recibo_Guardar");
            return Err.Message;
         }
      }
      #endregion

      #region Parámetros

      /// <summary>
      /// Returns the parameter record for a company, or a record whose MsgError holds the reason.
      /// This record type is what FacturaFE_Guardar takes as cxcParam, from which Utiliza_FE,
      /// URL_FE and the FE login fields are read. Errors here are not passed to Save_Msg.
      /// </summary>
      public WELVAVEX.AccesoTablas.TRegCXCParametros Parametros_Consultar(string pConexion, int pEmpresa)
      {
         WELVAVEX.AccesoTablas.TRegCXCParametros regParametros = new WELVAVEX.AccesoTablas.TRegCXCParametros();

         try
         {
            // Valida que el parámetro de conexión no llegue vacío.
            if (!ValidarConexion(pConexion))
               throw (new Exception("Conexión inválida"));

            var tCXCParametros = new LD.CuentasPorCobrar.TCXCParametros(_Transaccion.Conexion);
            // Consultar supplies the whole record, replacing the blank one created at the start.
            regParametros = tCXCParametros.Consultar(pEmpresa);
         }
         catch (Exception ex)
         {
            regParametros = new WELVAVEX.AccesoTablas.TRegCXCParametros() { MsgError = ex.Message };
         }
         finally
         {
            // Siempre cierra y libera el objeto de conexión que ocupa.
            _Transaccion.Conexion.Close();
         }

         return regParametros;
      }

      #endregion

      #region TipoImpuestos

      /// <summary>
      /// Looks up a tax type by company and id. Its Porcentaje is what CXCProcesarFE sends on both
      /// the detail line and the tax line.
      /// </summary>
      public WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos Tipo_Impuestos_Consultar(string pConexion, int pEmpresa, int pId)
      {
         WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos regImpuesto = new WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos();

         try
         {
            // Valida que el parámetro de conexión no llegue vacío.
            if (!ValidarConexion(pConexion))
               throw (new Exception("Conexión inválida"));

            var tImpuesto = new LD.CuentasPorCobrar.TCXCTipoImpuestos(_Transaccion.Conexion);
            regImpuesto = tImpuesto.Consultar(pEmpresa, pId);
         }
         catch (Exception ex)
         {
            regImpuesto = new WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos() { MsgError = ex.Message };
         }
         finally
         {
            // Siempre cierra y libera el objeto de conexión que ocupa.
            _Transaccion.Conexion.Close();
         }

         return regImpuesto;
      }

      #endregion

      #region TipoCabys

      /// <summary>
      /// Looks up a Cabys entry by a single id, without a company key, with the same
      /// MsgError-on-failure convention.
      /// </summary>
      public WELVAVEX.AccesoTablas.TRegCXCTipoCabys Tipo_Cabys_Consultar(string pConexion, int pCabys_id)
      {
         WELVAVEX.AccesoTablas.TRegCXCTipoCabys regCabys = new WELVAVEX.AccesoTablas.TRegCXCTipoCabys();

         try
         {
            // Valida que el parámetro de conexión no llegue vacío.
            if (!ValidarConexion(pConexion))
               throw (new Exception("Conexión inválida"));

         var tTipoCabys = new LD.CuentasPorCobrar.TCXCTipoCabys(_Transaccion.Conexion);
            regCabys = tTipoCabys.Consultar(pCabys_id);
         }
         catch (Exception ex)
         {
            regCabys = new WELVAVEX.AccesoTablas.TRegCXCTipoCabys() { MsgError = ex.Message };
         }
         finally
         {
            // Siempre cierra y libera el objeto de conexión que ocupa.
            _Transaccion.Conexion.Close();
         }

         return regCabys;
      }

      #endregion


      /// <summary>
      /// Builds and opens a client for the electronic-invoicing service at the given URI. On any
      /// failure it returns null and leaves the reason in MsgErrores; that includes a null URI,
      /// where Contains throws, or a malformed URI, where the Uri constructor throws.
      /// </summary>
      private WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaClient CreaServicioWebFE(string pFE_Uri)
      {
         WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaClient webSrvFE = null;

         try
         {
            // The same sixty-second span is applied to the open, send, receive and close timeouts
            // below.
            System.TimeSpan oTimeOut = new TimeSpan(0, 0, 60);   // Se define un Timeout de 1 minuto.

            // Crea y configura el objeto del web service.
            var binding = new BasicHttpBinding();
            // The check is a case-sensitive substring test. Transport security is chosen only when
            // the literal text "https" appears somewhere in the string; otherwise no security mode
            // is set.
            binding.Security.Mode = (pFE_Uri.Contains("https")) ? BasicHttpSecurityMode.Transport : BasicHttpSecurityMode.None;
            // MaxBufferSize and MaxReceivedMessageSize are kept equal because a buffered
            // BasicHttpBinding requires them to match; the reader quotas use the same limit.
            binding.MaxBufferSize = 204800000;
            binding.MaxReceivedMessageSize = 204800000;
            binding.ReaderQuotas.MaxDepth = 32;
            binding.ReaderQuotas.MaxStringContentLength = 204800000;
            binding.ReaderQuotas.MaxArrayLength = 204800000;
            binding.ReaderQuotas.MaxBytesPerRead = 204800000;
            binding.ReaderQuotas.MaxNameTableCharCount = 204800000;

            // Configura los atributos de la conexión HTTP.
            binding.OpenTimeout = oTimeOut;
            binding.SendTimeout = oTimeOut;
            binding.ReceiveTimeout = oTimeOut;
            binding.CloseTimeout = oTimeOut;


            // The client starts from its default configuration; its binding and address are then
            // replaced by the ones built here.
            webSrvFE = new WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaClient();
            webSrvFE.Endpoint.Binding = binding;
            // Only the URI changes; the configured endpoint's identity and headers are carried
            // over into the new address.
            webSrvFE.Endpoint.Address = new EndpointAddress(new Uri(pFE_Uri), webSrvFE.Endpoint.Address.Identity, webSrvFE.Endpoint.Address.Headers);
            // Opening here makes connection failures surface inside this try, where they become a
            // null return, rather than at the first service call.
            webSrvFE.Open();

            return webSrvFE;
         }
         catch (Exception ex)
         {
            MsgErrores = "Error al crear servicio web de facturación electrónica: " + ex.Message;
            return null;
         }
      }

      /// <summary>
      /// Sends one invoice to the web service in a fixed order. It creates the client, checks it
      /// with Beat, resolves the issuer from the branch and the receiver from the client's id
      /// number, builds the document, refuses duplicates via ConsultarFactura, then calls Insertar.
      /// On success it writes the returned Clave and consecutive back into facturaFE and cxcFactura
      /// and returns true; otherwise it returns false with the reason in MsgErrores.
      /// </summary>
      private bool CXCProcesarFE(WELVAVEX.AccesoTablas.TRegCXCFacturaFE facturaFE, WELVAVEX.AccesoTablas.TRegCXCFactura cxcFactura, WELVAVEX.AccesoTablas.TRegCXCParametros cxcParam,
                                 WELVAVEX.AccesoTablas.TRegCXCTipoImpuestos cxcImpuesto, WELVAVEX.AccesoTablas.TRegCXCTipoCabys cxcCabys,
                                 WELVAVEX.AccesoTablas.TRegCXCClientes cxcCliente)
      {
         bool retorno = false;

         // Realiza la llamada al Servicio Web de Facturación Electrónica con la factura ya calculada.
         WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaClient webSrvFE = CreaServicioWebFE(cxcParam.URL_FE);

         try
         {
            // Verifica que el objeto del servicio web se cree correctamente.
            if (webSrvFE == null)
               throw (new Exception("No existe una referencia válida para el servicio web de facturación electrónica. " + MsgErrores));

            // Realiza la llamada de prueba al servicio web para verificar si existe comunicación.
            if (!webSrvFE.Beat())
               throw (new Exception(string.Format("No hay comunicación con el servicio web de facturación electrónica: {0}.", webSrvFE.Endpoint.Address.Uri)));

            // Obtiene el Id para enviar a la Factura Electrónica obtenido a partir del número de la sucursal para la cual se realiza el movimiento.
            long lnIdEmisor = webSrvFE.Validar_Emisor(cxcFactura.Sucursal.ToString());
            if (lnIdEmisor <= 0)
               throw (new Exception(string.Format("No se pudo obtener el emisor de factura electrónica para la sucursal {0}.", cxcFactura.Sucursal)));

            // Obtiene el Id del receptor de la factura electrónica basado en la cédula del cliente.
            long lnIdReceptor = webSrvFE.Validar_Receptor_Id(cxcParam.Usuario_Login_FE, cxcParam.Usuario_Password_FE, facturaFE.Ced_Cliente, true);
            // The receiver id comes from the client's id number using the login fields from the
            // parameter record; as with the issuer, zero or below aborts.
            if (lnIdReceptor <= 0)
               throw (new Exception("No se pudo obtener el receptor para la factura electrónica. Cédula de cliente: " + facturaFE.Ced_Cliente + "."));

            // Se define el objeto Factura que se usará para el envío al servicio web.
            string lcIdOrigen = webSrvFE.Devuelve_Origen();
            // Llave is both the document number sent to the service and the lookup key for the
            // duplicate check, so it is the identity the service sees.
            string lcNumDocumento = facturaFE.Llave;

            // Cabecero.
            WELVAVEX.FacturacionElectronica.WCF_FE.Factura objFactura = new WELVAVEX.FacturacionElectronica.WCF_FE.Factura()
            {
               IdEmisor = lnIdEmisor.ToString(),
               IdOrigen = string.IsNullOrEmpty(lcIdOrigen) ? string.Empty : lcIdOrigen,
               TipoDoc = WELVAVEX.FacturacionElectronica.WCF_FE.TipoDocumento.FA,
               Sucursal = cxcFactura.Sucursal.ToString(),
               Caja = 1,
               NumDocumento = lcNumDocumento,
               SubDocTipoConsec = "FA",
               Subtotal = cxcFactura.Subtotal,
               MontoTotal = cxcFactura.Monto,
               MontoDescuento = cxcFactura.Descuento,
               MontoImpuesto = cxcFactura.ImpVentas,
               FechaImpresion = cxcFactura.Fecha,
               Moneda = WELVAVEX.FacturacionElectronica.WCF_FE.Moneda.CRC,
               TipoCambio = 1,
               IdReceptor = lnIdReceptor,
               CondicionVenta = WELVAVEX.FacturacionElectronica.WCF_FE.CondicionVenta.CREDITO,
               PlazoCredito = cxcCliente.Plazo.ToString(),
               TipoDocReferencia = "",
               ClaveReferencia = "",
               RazonReferencia = "",
               Modulo = 2,
               Origen = "LDCOM-TRANSPORTE",
               SituacionComprobante = WELVAVEX.FacturacionElectronica.WCF_FE.SituacionComprobante.Normal,
               Nocia = string.Empty
            };

            // Líneas del detalle.
            List<WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalle> oDetalle = new List<WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalle>();
            // The whole invoice is sent as one detail line with quantity 1, whose price is the
            // invoice subtotal and whose article code is the FE record's Tipo_Cabys.
            oDetalle.Add(new WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalle()
            {
               IdDetalle = 1,
               Cantidad = 1,
               CodArticulo = facturaFE.Tipo_Cabys.ToString(),
               NombreArticulo = "SERVICIO TRANSPORTE",
               Precio = cxcFactura.Subtotal,
               MontoDescuento = cxcFactura.Descuento,
               MontoImpuesto = cxcFactura.ImpVentas,
               PorcImpuesto = cxcImpuesto.Porcentaje,
               PrecioGravado = 0,
               PrecioSinGravar = 0,
               Subtotal = 0,
               Detalle_Es_Servicio = true,
               CodProdServ = "",
            });

            // Impuestos.
            List<WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalleImpuestos> oDetalle_Impuestos = new List<WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalleImpuestos>();
            oDetalle_Impuestos.Add(new WELVAVEX.FacturacionElectronica.WCF_FE.FacturaDetalleImpuestos()
            {
               IdDetalle = 1,
               IdDetalleImpuesto = 1,
               CodigoImpuesto = facturaFE.Tipo_Impuesto.ToString(),
               PorcImpuesto = cxcImpuesto.Porcentaje,
               MontoImpuesto = cxcFactura.ImpVentas,
               TipoExonera = "",
               NumeroDocumento = "",
               PorcentajeExonera = 0,
               NombreInstitucion = "",
               FechaEmision = new DateTime(1900, 1, 1, 0, 0, 0, 0),
               MontoExoneracion = 0
            });

            // Medios de pago.
            List<string> oPagos = new List<string>();
            // A single fixed payment-method code is sent for every invoice.
            oPagos.Add("99");

            // Se ingresan los datos del detalle, impuestos y medios de pago.
            objFactura.Detalle = oDetalle.ToArray();
            objFactura.Detalle_Impuestos = oDetalle_Impuestos.ToArray();
            objFactura.MediosPago = oPagos.ToArray();

            // Consulta si la factura ya fue procesada en el servicio web.
            WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaResultado oWebResult = webSrvFE.ConsultarFactura(lcNumDocumento);

            // A null answer means the check itself failed. A non-null answer with a blank
            // NumeroConsecutivo means the Llave is unused and the insert goes ahead; any other
            // consecutive means the document already exists. A null NumeroConsecutivo makes Trim
            // throw, which the catch turns into a false return.
            if (oWebResult != null)
            {
               // Verifica que no exista otra factura en el servicio web con el mismo identificador para evitar duplicados.
               if (oWebResult.NumeroConsecutivo.Trim().Equals(string.Empty))
               {
                  // Realiza el envío inicial.
                  oWebResult = webSrvFE.Insertar(objFactura);

                  if (oWebResult != null)
                  {
                     // Success requires a non-empty Clave; NumeroConsecutivo is copied as
                     // received, without its own check.
                     if (!string.IsNullOrEmpty(oWebResult.Clave))
                     {
                        // These writes are what FacturaFE_Guardar later persists through
                        // ActualizarFacturaFE; this is the only place retorno becomes true.
                        facturaFE.Clave_Numerica = oWebResult.Clave;
                        cxcFactura.ClaveNumerica = oWebResult.Clave;
                        cxcFactura.NumConsecutivo = oWebResult.NumeroConsecutivo;
                        retorno = true;
                     }
                     else
                        throw (new Exception("La factura electrónica no pudo ser procesada por el servicio web. Clave númerica inválida."));
                  }
                  else
                     throw (new Exception("La factura electrónica no pudo ser procesada por el servicio web. Resultado inválido."));
               }
               else
                  throw (new Exception("La factura electrónica ya existe para el identificador único proporcionado."));
            }
            else
               throw (new Exception("No fue posible verificar si la factura electrónica fue procesada previamente."));
         }
         catch (Exception ex)
         {
            // Every failure above lands here, so MsgErrores always describes why false was
            // returned.
            MsgErrores = ex.Message;
            retorno = false;
         }

         finally
         {
            // Siempre cierra y libera el objeto de servicio web que ocupa.
            try
            {
               // Closing runs on success and failure. An error while closing only overwrites
               // MsgErrores and leaves retorno as it was, so a true result can arrive with a close
               // message in MsgErrores.
               if (webSrvFE != null)
                  webSrvFE.Close();

               // Clears the local reference so it is not used after closing.
               webSrvFE = null;
            }
            catch (Exception ex)
            {
               MsgErrores = "No fue posible cerrar la conexión con el servicio web de facturación electrónica. " + ex.Message;
            }
         }

         return retorno;
      }

   }
}
