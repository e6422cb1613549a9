/*
 * Reads and writes the general payroll parameters in PL_ParametrosGenerales, and uses the storage
 * settings from that row to save or fetch employee files as Base64 text. Both public file methods
 * first call ListKey, which loads one row into Cols: the row matching Cols.ID, or the first row
 * returned when ID is 0. Habilita_GuardadoNube then sends the work either to Azure Blob Storage,
 * using the stored connection string, or to a local folder under UbicacionFotos.
 * ObtenerRutaArchivo builds the relative path from the file kind, company, employee and key, and
 * the local branch checks that the combined path stays inside the root folder. Each public method
 * other than the constructor catches its own exceptions, stores the text in MsgError and returns
 * false, an empty string or -1.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Comunicaciones;
namespace WELVAVEX.Planillas
{
	/// <summary>
	/// Modelo que contiene los Metodos principales para 
	/// la tabla PL_ParametrosGenerales
	/// </summary>
	public class TParametrosGenerales : TManagerTable
	{
		/// <summary>
		/// Columnas de la tabla
		/// </summary>
		public TRegParametrosGenerales Cols { get;set; }
		/// <summary>
		/// Lista de columnas que retorna la tabla
		/// </summary>
		public List<TRegParametrosGenerales> ColsList { get;set; }



        #region builder
        /// <summary>
        /// Starts with an empty record and an empty list, so Cols is never null before the first
        /// read and the file methods can test its flags at once.
        /// </summary>
        public TParametrosGenerales(Acceso_Generico pConexion) : base(pConexion)
		{
			Cols = new TRegParametrosGenerales();
			ColsList = new List<TRegParametrosGenerales>();
			// Clears MsgError so that a fresh instance reports no error until some call fails.
			base.MsgError = "";
		}
        #endregion

        /// <summary>
		/// Metodo que permite cargar un archivo en el servidor
		/// </summary>
		/// <param name="pEmpresa">Nùmero de emrpesa</param>
		/// <param name="pEmpleado">Número de colaborador</param>
		/// <param name="pNombreArchivo">Nombre del archivo, se requiere el path de almacenamiento</param>
		/// <param name="pArchivo">Base64String</param>
        /// <returns>Return</returns>
        public (bool,string) CargarArchivo( TipoCargaArchivo pTipo, int pEmpresa, int pEmpleado, string pNombreArchivo, string pArchivo, int pLlave = 0)
        {

            // The defaults are the failure result: if anything throws before the storage call, the
            // caller gets false and whatever path was built so far.
            bool respuesta = false;
            string ruta = "";
            try
            {
                // Refreshes Cols from the database, because the storage mode, connection string
                // and root folder come from that row. The returned bool is not checked, so if the
                // read fails the next steps use whatever Cols already held.
                ListKey();
                //Leemos el texto en Base 64 y lo guardamos en un archivo en el almacenamiento
                var bits = new MemoryStream(Convert.FromBase64String(pArchivo));

                //Se arma el path para almacenar el archivo
                ruta = ObtenerRutaArchivo(pTipo, pEmpresa, pEmpleado, pNombreArchivo, pLlave);

                if (Cols.Habilita_GuardadoNube)  //Almacenar en la nube
                {    
                    respuesta = CargarArchivoAzure(Cols.Cadena_Conexion_AzureBlobStorage, ruta, bits);
                }
                else                                //Almacenar localmente
                {
                    // The local branch needs the root folder, and it refuses to overwrite a file
                    // that is already there.
                    respuesta = CargarArchivoLocal(Cols.UbicacionFotos, ruta, bits);
                }
            }
            catch(Exception ex)
            {
                MsgError = ex.Message;
            }
            return (respuesta,ruta);
        }

		/// <summary>
		/// Metodo que permite descargar un archivo del servidor
		/// </summary>
		/// <param name="pEmpresa">Nùmero de emrpesa</param>
		/// <param name="pEmpleado">Número de colaborador</param>
		/// <param name="pNombreArchivo">Nombre del archivo, se requiere el path de almacenamiento</param>
		/// <returns>Return</returns>
		public string DesCargarArchivo( TipoCargaArchivo pTipo, int pEmpresa, int pEmpleado, string pNombreArchivo, int pLlave = 0)
		{
			string textoBase64 = "";

			try
			{
				ListKey();
				string ruta;

				// With no employee and no key, pNombreArchivo is taken as an already built
				// relative path, such as one returned earlier by CargarArchivo. In this case pTipo
				// is ignored.
				if(pEmpleado == 0 && pLlave == 0)
				{
					ruta = pNombreArchivo;
				}
				else
				{
					// Here the path is rebuilt the same way as on upload, so the same arguments
					// find the same file.
					ruta = ObtenerRutaArchivo(pTipo, pEmpresa, pEmpleado, pNombreArchivo, pLlave);
				}				

				if (Cols.Habilita_GuardadoNube)  //Almacenar en la nube
				{    
					// Both branches return an empty string on failure, so the caller has to check
					// MsgError to tell a failure apart from a result.
					textoBase64 = DesCargarArchivoAzure(Cols.Cadena_Conexion_AzureBlobStorage, ruta);
				}
				else                                //Almacenar localmente
				{
					textoBase64 = DesCargarArchivoLocal(Cols.UbicacionFotos, ruta);
				}
			}
			catch(Exception ex)
			{
				MsgError = ex.Message;
			}
			return textoBase64;
		}

        /// <summary>
        /// Identifica la ruta en donde se almacena la imagen a importar
        /// </summary>
        /// <param name="pTipo">Contiene el tipo de archivo a importar</param>
        /// <param name="pEmpresa">Parámetro de tipo entero que indica la empresa</param>
        /// <param name="pEmpleado">Parámetro de tipo entero que indica el empleado</param>
        /// <param name="pNombreArchivo">Parámetro de tipo cadena que indica el archivo</param>
        /// <param name="pLlave"></param>
        /// <returns>Return</returns>
        private string ObtenerRutaArchivo(TipoCargaArchivo pTipo, int pEmpresa, int pEmpleado, string pNombreArchivo, int pLlave = 0)
        {
            // The paths always use backslashes. The company number comes first, then a fixed
            // folder per file kind, so the kinds never share a folder.
            switch (pTipo)
            {
                case TipoCargaArchivo.Autogestion:
                    return Convert.ToString(pEmpresa) + "\\" + "Archivos Autogestion" + "\\" + Convert.ToString(pEmpleado) + "\\" + pNombreArchivo;

                case TipoCargaArchivo.AccionesPersonal:
                    // pLlave adds one more level: with company 3, employee 45, key 7 and "a.pdf"
                    // the path is "3\Documentos Accion de Personal\45\7\a.pdf". The Autogestion
                    // and DocumentosXEmpleado cases leave pLlave out.
                    return Convert.ToString(pEmpresa) + "\\" + "Documentos Accion de Personal" + "\\" + Convert.ToString(pEmpleado) + "\\" + Convert.ToString(pLlave) + "\\" + pNombreArchivo;

                case TipoCargaArchivo.EmbargoYPensiones:
                    return Convert.ToString(pEmpresa) + "\\" + "Documentos Embargos y Pensiones" + "\\" + Convert.ToString(pEmpleado) + "\\" + Convert.ToString(pLlave) + "\\" + pNombreArchivo;

                case TipoCargaArchivo.DocumentosXEmpleado:
                    return Convert.ToString(pEmpresa) + "\\" + "Documentos por empleado" + "\\" + Convert.ToString(pEmpleado) + "\\" + pNombreArchivo;
                case TipoCargaArchivo.Boletin:
                    // Bulletins are stored per company only, so pEmpleado and pLlave play no part
                    // in the path.
                    return Convert.ToString(pEmpresa) + "\\" + "Boletin Autogestion" + "\\" + pNombreArchivo;
                // The self-service image of the company: its stored path is used as is.
                case TipoCargaArchivo.ImagenParam:
                    return pNombreArchivo;
                default:
                    // Any other kind gives an empty path. The storage methods then work with the
                    // root folder or container path alone.
                    return "";
            }
        }
		/// <summary>
		/// Permite cargar archivos al Azure Blob Storage
		/// </summary>
		/// <param name="pRuta">Ruta en la que se almacenará el archivo</param>
		/// <param name="pArchivo">Archivo</param>
		/// <returns>Return</returns>
		private bool CargarArchivoAzure(string pConexion, string pRuta, MemoryStream pArchivo)
        {
            bool respuesta = false;
            try
            {
                // Only an empty string is rejected here. Any other text is passed straight to
                // TAzureBlobStorage.
                if (pConexion != "")
                {
                    //Instanciamos la clase para Azure
                    TAzureBlobStorage blobStorage = new TAzureBlobStorage(pConexion);

                    //Creamos el Archivo en la nube
                    string mensaje = blobStorage.CargaArchivoBlobStorage(pRuta, pArchivo);
                    // Success is signalled by the exact text "Correcto". Any other returned text
                    // is taken as the error message and kept in MsgError.
                    if (mensaje == "Correcto")
                            respuesta = true;
                    else MsgError = mensaje;
                }
                else
                {
                    MsgError = "No se han configurado correctamente los parámetros para el guardado de archivos en Azure Blob Storage.";
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            return respuesta;
        }

		/// <summary>
		/// Permite obtener archivo al Azure Blob Storage
		/// </summary>
		/// <param name="pRuta">Ruta en la que se almacenará el archivo</param>
		/// <returns>Return</returns>
		private string DesCargarArchivoAzure(string pConexion, string pRuta)
        {
			// The result of ObtieneArchivoBlobStorage is returned as it comes, in the same Base64
			// form that the local branch produces.
			string flujo = "";
             try
            {
                // This is the same configuration check as in CargarArchivoAzure, with the same
                // message, so both directions fail in the same way.
                if (pConexion != "")
                {
                    //Instanciamos la clase para Azure
                    TAzureBlobStorage blobStorage = new TAzureBlobStorage(pConexion);

                    //Obtenemos el Archivo en la nube
                    flujo = blobStorage.ObtieneArchivoBlobStorage(pRuta);
                }
                else
                {
                    MsgError = "No se han configurado correctamente los parámetros para el guardado de archivos en Azure Blob Storage.";
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }

			return flujo;
        }

		/// <summary>
		/// Metodo que permite cargar un archivo en el servidor
		/// </summary>
		/// <param name="pRuta"></param>
		/// <param name="pArchivo"></param>
		/// <returns>Return</returns>
		private bool CargarArchivoLocal(string pCarpetaRaiz, string pRuta, MemoryStream pArchivo)
        {
            bool respuesta = false;
            try
            {
                // A null root throws on Trim and is caught below, so it ends in the same false
                // result with the exception text instead of the configuration message.
                if (pCarpetaRaiz.Trim() != "")
                {
                    //Armamos la cadena de la ruta
                    var ruta = pCarpetaRaiz + @"\" + pRuta;

                    // This check runs before any disk access. A name containing ".." that leaves
                    // the root is rejected without creating folders or writing anything.
                    if (!RutaDentroDeCarpeta(pCarpetaRaiz, ruta))
                    {
                        MsgError = "La ruta del archivo indicado no es válida.";
                    }
                    //Si el archivo no existe, lo creamos
                    else if (!System.IO.File.Exists(ruta))
                    {
                        // Missing parent folders (company, section, employee, key) are created on
                        // the first upload for each of them.
                        string directorioDelArchivo = System.IO.Path.GetDirectoryName(ruta);
                        if (!Directory.Exists(directorioDelArchivo))
                        {
                            System.IO.Directory.CreateDirectory(directorioDelArchivo);
                        }

                        //Escribimos el archivo
                        using (System.IO.FileStream file = new System.IO.FileStream(ruta, System.IO.FileMode.Create))
                        {
                            // WriteTo copies the whole buffer no matter where the stream's
                            // position is, so the bytes decoded from Base64 are written in full.
                            pArchivo.WriteTo(file);
                        }
                        respuesta = true;
                    }
                    else
                    {
                        // An existing file is never replaced. Sending the same name twice gives
                        // false with this message, and the first file stays as it was.
                        MsgError = "El archivo indicado ya fue enviado anteriormente.";
                    }
                }
                else
                {
                    MsgError = "No ha indicado la ubicación de la carpeta para administrar los archivos del colaborador.";
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            
            return respuesta;
		}

		/// <summary>
		/// Metodo descargar  para un archivo del serviodr
		/// </summary>
		/// <param name="pRuta"></param>
		/// <returns>Return</returns>
		private string DesCargarArchivoLocal(string pCarpetaRaiz, string pRuta)
		{
			string textoBase64 = "";
			try
			{
				// The rules match CargarArchivoLocal: the root must not be empty, and the path
				// must stay inside it.
				if (pCarpetaRaiz.Trim() != "")
				{
					//Armamos la cadena de la ruta
					var ruta = pCarpetaRaiz + @"\" + pRuta;

					if (!RutaDentroDeCarpeta(pCarpetaRaiz, ruta))
					{
						MsgError = "La ruta del archivo indicado no es válida.";
					}
					//Si el archivo  existe, Leemos
					else if (System.IO.File.Exists(ruta))
					{	
						// The whole file is read into memory and encoded, so large files are held
						// twice, once as bytes and once as Base64 text.
						byte[] bytes = File.ReadAllBytes(ruta);	
						textoBase64 = Convert.ToBase64String(bytes);						
					}
					else
					{
						// A missing file gives an empty string and this message, not an exception.
						MsgError = "El archivo indicado no existe.";
					}
				}
				else
				{
					MsgError = "No ha indicado la ubicación de la carpeta para administrar los archivos del colaborador.";
				}
			}
			catch (Exception ex)
			{
				MsgError = ex.Message;
			}
			
			return textoBase64;
		}

		/// <summary>
		/// Indica si la ruta completa del archivo se encuentra dentro de la carpeta raíz
		/// </summary>
		/// <param name="pCarpetaRaiz">Carpeta raíz de almacenamiento</param>
		/// <param name="pRuta">Ruta completa del archivo</param>
		/// <returns>Return</returns>
		private static bool RutaDentroDeCarpeta(string pCarpetaRaiz, string pRuta)
		{
			// The separator is added after trailing slashes are trimmed, so "D:\Fotos" and
			// "D:\Fotos\" both become "D:\Fotos\". This also keeps "D:\Fotos2\x" from matching the
			// root.
			string raiz = Path.GetFullPath(pCarpetaRaiz.Trim().TrimEnd('\\', '/') + Path.DirectorySeparatorChar);
			// GetFullPath resolves ".." segments. For example, "D:\Fotos\3\..\..\x" becomes
			// "D:\x", which does not start with "D:\Fotos\" and so fails the check.
			string completa = Path.GetFullPath(pRuta);
			// The comparison ignores case, which matches how Windows treats folder names.
			return completa.StartsWith(raiz, StringComparison.OrdinalIgnoreCase);
		}
        #region CRUD

		/// <summary>
		/// Modificar
		/// </summary>
		/// <returns>bool</returns>
		public bool Modificar()
		{
			try
			{
				bool respuesta = true;
				// The update runs on the connection of the current transaction shared through the
				// base class.
				var update = new TUpdate(_Transaccion.Conexion);
				update.Table = "PL_ParametrosGenerales";
				update.SetValue("MontoEsposa", new TValue(Cols.MontoEsposa));
				update.SetValue("MontoHijo", new TValue(Cols.MontoHijo));
				update.SetValue("SalInembargable", new TValue(Cols.SalInembargable));
				update.SetValue("PorcPensionado", new TValue(Cols.PorcPensionado));
				update.SetValue("UbicacionFotos", new TValue(Cols.UbicacionFotos));
				update.SetValue("ImpresionesAccionPersonal", new TValue(Cols.ImpresionesAccionPersonal));
				update.SetValue("PorcExoneracionCargSoc", new TValue(Cols.PorcExoneracionCargSoc));
				update.SetValue("Controla_Cantidad_PlazaOficinas", new TValue(Cols.Controla_Cantidad_PlazaOficinas));
				update.SetValue("Muestra_DiasVacaciones", new TValue(Cols.Muestra_DiasVacaciones));
				update.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				// The update time comes from TGetDate, not from Cols.Usuario_Fecha_Actualiza, so
				// any value set in Cols for that column is not used.
				update.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
				update.SetValue("Tipo_Cambio", new TValue(Cols.Tipo_Cambio));
				update.SetValue("Muestra_Antiguedad", new TValue(Cols.Muestra_Antiguedad));
				update.SetValue("Permite_Indicar_Beneficiario", new TValue(Cols.Permite_Indicar_Beneficiario));
				update.SetValue("Permite_Vacacion_Fraccionada", new TValue(Cols.Permite_Vacacion_Fraccionada));
				update.SetValue("Habilita_GuardadoNube", new TValue(Cols.Habilita_GuardadoNube));
                update.SetValue("Cadena_Conexion_AzureBlobStorage", new TValue(Cols.Cadena_Conexion_AzureBlobStorage));
                update.SetValue("Nombre_Contenedor_AzureBlobStorage", new TValue(Cols.Nombre_Contenedor_AzureBlobStorage));
                update.SetValue("URL_ServicioArchivos", new TValue(Cols.URL_ServicioArchivos));
                // ID is used only in the filter and is never written. Cols.ID has to hold the key
                // of an existing row, usually set by ListKey or Listar.
                update.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
				if(!update.Execute())
				{
					// On failure, the message is passed to Metodos.Save_Msg and also kept in
					// MsgError for the caller.
					Metodos.Save_Msg(this, update.MSG_Error, "Modificar");
					base.MsgError = update.MSG_Error;
					respuesta = false;
				}
				return respuesta;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
				base.MsgError = ex.Message;
				return false;
			}
		}
		
		/// <summary>
		/// Eliminar
		/// </summary>
		/// <returns>bool</returns>
		public bool Eliminar()
		{
			try
			{
				bool respuesta = true;
				var delete = new TDelete(_Transaccion.Conexion);
				delete.Table = "PL_ParametrosGenerales";
				// With Cols.ID at 0 the filter matches no row, unless a row actually has ID 0.
				delete.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
				if(!delete.Execute())
				{
					Metodos.Save_Msg(this, delete.MSG_Error, "Eliminar");
					base.MsgError = delete.MSG_Error;
					respuesta = false;
				}
				return respuesta;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Eliminar");
				base.MsgError = ex.Message;
				return false;
			}
		}
		
		/// <summary>
		/// ListKey
		/// </summary>
		/// <returns>bool</returns>
		public bool ListKey()
		{
			try
			{
				// ListKey and Listar select the same twenty columns. Record_Col reads each of them
				// by name, so a column added here must also be added there.
				TQuery query = new TQuery(_Transaccion.Conexion); 
				query.Selected(new TField("A","ID"));
				query.Selected(new TField("A","MontoEsposa"));
				query.Selected(new TField("A","MontoHijo"));
				query.Selected(new TField("A","SalInembargable"));
				query.Selected(new TField("A","PorcPensionado"));
				query.Selected(new TField("A","UbicacionFotos"));
				query.Selected(new TField("A","ImpresionesAccionPersonal"));
				query.Selected(new TField("A","PorcExoneracionCargSoc"));
				query.Selected(new TField("A","Controla_Cantidad_PlazaOficinas"));
				query.Selected(new TField("A","Muestra_DiasVacaciones"));
				query.Selected(new TField("A","Usuario_Modifica"));
				query.Selected(new TField("A","Usuario_Fecha_Actualiza"));
				query.Selected(new TField("A","Tipo_Cambio"));
				query.Selected(new TField("A","Muestra_Antiguedad"));
				query.Selected(new TField("A","Permite_Indicar_Beneficiario"));
				query.Selected(new TField("A","Permite_Vacacion_Fraccionada"));
				query.Selected(new TField("A","Habilita_GuardadoNube"));
                query.Selected(new TField("A","Cadena_Conexion_AzureBlobStorage"));
                query.Selected(new TField("A","Nombre_Contenedor_AzureBlobStorage"));
                query.Selected(new TField("A","URL_ServicioArchivos"));
                query.From(new TFrom("PL_ParametrosGenerales","A",true));
				// Without an ID filter every row is returned, and Record_Load keeps only the first
				// row that the query returns.
				if (Cols.ID > 0)
				{
					query.Where(new TField("A","ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
				}
				
				if(query.Open())
				{
					if(query.RowCount >0)
					{
						this._Eof = false;
						// Clear, from the base class, runs before the new table is added.
						// Record_Load then always reads Tables[0], the result of this query.
						Clear();
						_Data.Tables.Add(query.Data);
						// A database null in an int, decimal, bool or DateTime column makes
						// Field<T> throw InvalidCastException. The catch below turns that into
						// false.
						Record_Load();
						return true;
					}
					else
					{
						// The text saved to the log is fixed, while MsgError takes the query's own
						// error text.
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						base.MsgError = query.MSG_Error;
						return false;
					}
					
				}
				else
				{
					Metodos.Save_Msg(this, query.MSG_Error, "ListKey");
					base.MsgError = query.MSG_Error;
					return false;
				}
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "ListKey");
				base.MsgError = ex.Message;
				return false;
			}
		}

        
		/// <summary>
		/// Guardar
		/// </summary>
		/// <returns>bool</returns>
		public bool Guardar()
		{
			try
			{
				bool respuesta = true;
				// ID is not inserted, and Cols.ID is ignored here. Use Next_Identity or a new
				// ListKey call to learn the new key.
				var insert = new TInsert(_Transaccion.Conexion);
				insert.Table = "PL_ParametrosGenerales";
				insert.Into("MontoEsposa", new TValue(Cols.MontoEsposa));
				insert.Into("MontoHijo", new TValue(Cols.MontoHijo));
				insert.Into("SalInembargable", new TValue(Cols.SalInembargable));
				insert.Into("PorcPensionado", new TValue(Cols.PorcPensionado));
				insert.Into("UbicacionFotos", new TValue(Cols.UbicacionFotos));
				insert.Into("ImpresionesAccionPersonal", new TValue(Cols.ImpresionesAccionPersonal));
				insert.Into("PorcExoneracionCargSoc", new TValue(Cols.PorcExoneracionCargSoc));
				insert.Into("Controla_Cantidad_PlazaOficinas", new TValue(Cols.Controla_Cantidad_PlazaOficinas));
				insert.Into("Muestra_DiasVacaciones", new TValue(Cols.Muestra_DiasVacaciones));
				insert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				// As in Modificar, the update time comes from TGetDate and not from Cols.
				insert.Into("Usuario_Fecha_Actualiza", new TGetDate());
				insert.Into("Tipo_Cambio", new TValue(Cols.Tipo_Cambio));
				insert.Into("Muestra_Antiguedad", new TValue(Cols.Muestra_Antiguedad));
				insert.Into("Permite_Indicar_Beneficiario", new TValue(Cols.Permite_Indicar_Beneficiario));
				insert.Into("Permite_Vacacion_Fraccionada", new TValue(Cols.Permite_Vacacion_Fraccionada));
				insert.Into("Habilita_GuardadoNube", new TValue(Cols.Habilita_GuardadoNube));
                insert.Into("Cadena_Conexion_AzureBlobStorage", new TValue(Cols.Cadena_Conexion_AzureBlobStorage));
                insert.Into("Nombre_Contenedor_AzureBlobStorage", new TValue(Cols.Nombre_Contenedor_AzureBlobStorage));
                insert.Into("URL_ServicioArchivos", new TValue(Cols.URL_ServicioArchivos));
                if (!insert.Execute())
				{
					Metodos.Save_Msg(this, insert.MSG_Error, "Guardar");
					base.MsgError = insert.MSG_Error;
					respuesta = false;
				}
				return respuesta;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Guardar");
				base.MsgError = ex.Message;
				return false;
			}
		}
		/// <summary>
		/// Listar
		/// </summary>
		/// <param name="pParam"></param>
		/// <returns>bool</returns>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				TQuery query = new TQuery(_Transaccion.Conexion); 
				query.Selected(new TField("A","ID"));
				query.Selected(new TField("A","MontoEsposa"));
				query.Selected(new TField("A","MontoHijo"));
				query.Selected(new TField("A","SalInembargable"));
				query.Selected(new TField("A","PorcPensionado"));
				query.Selected(new TField("A","UbicacionFotos"));
				query.Selected(new TField("A","ImpresionesAccionPersonal"));
				query.Selected(new TField("A","PorcExoneracionCargSoc"));
				query.Selected(new TField("A","Controla_Cantidad_PlazaOficinas"));
				query.Selected(new TField("A","Muestra_DiasVacaciones"));
				query.Selected(new TField("A","Usuario_Modifica"));
				query.Selected(new TField("A","Usuario_Fecha_Actualiza"));
				query.Selected(new TField("A","Tipo_Cambio"));
				query.Selected(new TField("A","Muestra_Antiguedad"));
				query.Selected(new TField("A","Permite_Indicar_Beneficiario"));
				query.Selected(new TField("A","Permite_Vacacion_Fraccionada"));
				query.Selected(new TField("A","Habilita_GuardadoNube"));
                query.Selected(new TField("A","Cadena_Conexion_AzureBlobStorage"));
                query.Selected(new TField("A","Nombre_Contenedor_AzureBlobStorage"));
                query.Selected(new TField("A","URL_ServicioArchivos"));
                query.From(new TFrom("PL_ParametrosGenerales","A",true));
				// Listar filters on pParam.Id, not on Cols.ID. A value of 0 or less lists every
				// row.
				if (pParam.Id > 0)
				{
					query.Where(new TField("A","ID"), OperadoresFiltros.Igual, new TValue(pParam.Id));
				}
				
				if(query.Open())
				{
					if(query.RowCount >0)
					{
						this._Eof = false;
						Clear();
						_Data.Tables.Add(query.Data);
						// ColsList is emptied first, so it holds only the rows of this call.
						Record_Load_List();
						return true;
					}
					else
					{
						// An empty result is not logged through Save_Msg; only MsgError is set.
						base.MsgError = "No hay datos por mostrar";
						return false;
					}
					
				}
				else
				{
					Metodos.Save_Msg(this, query.MSG_Error, "Listar");
					base.MsgError = query.MSG_Error;
					return false;
				}
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Listar");
				base.MsgError = ex.Message;
				return false;
			}
		}			
			
		#endregion
		
	
		#region Metodos Get
				
		/// <summary>
		/// Record_Load_List
		/// </summary>
		private void Record_Load_List()
		{
			// Because Record_Col assigns Cols on every row, after this loop Cols holds the last
			// listed row.
			ColsList.Clear();
			foreach (DataRow Item in _Data.Tables[0].Rows)
			{
				// The record made here is replaced at once by the one that Record_Col returns.
				TRegParametrosGenerales t = new TRegParametrosGenerales();
				t = Record_Col(Item);
				ColsList.Add(t);
			}
		}
		/// <summary>
		/// Record_Load
		/// </summary>
		private void Record_Load()
		{
			Cols = new TRegParametrosGenerales();
			// Only the first row is used, so this needs at least one row. ListKey checks RowCount
			// before it gets here.
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

		/// <summary>
        /// Record_Col
        /// </summary>
        /// <param name="pItem"></param>
        /// <returns></returns>
        private TRegParametrosGenerales Record_Col(DataRow pItem)
		{
			// Record_Col writes into the shared Cols field and returns that same object. Each call
			// starts a new instance, so the records already added to ColsList are not overwritten.
			Cols = new TRegParametrosGenerales();
			Cols.ID                              =  pItem.Field<int>("ID");         
			Cols.MontoEsposa                     =  pItem.Field<decimal>("MontoEsposa");         
			Cols.MontoHijo                       =  pItem.Field<decimal>("MontoHijo");         
			Cols.SalInembargable                 =  pItem.Field<decimal>("SalInembargable");         
			Cols.PorcPensionado                  =  pItem.Field<decimal>("PorcPensionado");         
			// For string columns, a database null becomes a null string. Later, CargarArchivoLocal
			// calls Trim on UbicacionFotos, which then throws, and that exception is caught there.
			Cols.UbicacionFotos                  =  pItem.Field<string>("UbicacionFotos");         
			Cols.ImpresionesAccionPersonal       =  pItem.Field<int>("ImpresionesAccionPersonal");         
			Cols.PorcExoneracionCargSoc          =  pItem.Field<decimal>("PorcExoneracionCargSoc");         
			Cols.Controla_Cantidad_PlazaOficinas =  pItem.Field<bool>("Controla_Cantidad_PlazaOficinas");         
			Cols.Muestra_DiasVacaciones          =  pItem.Field<bool>("Muestra_DiasVacaciones");         
			Cols.Usuario_Modifica                =  pItem.Field<string>("Usuario_Modifica");         
			Cols.Usuario_Fecha_Actualiza         =  pItem.Field<DateTime>("Usuario_Fecha_Actualiza");         
			Cols.Tipo_Cambio                     =  pItem.Field<decimal>("Tipo_Cambio");         
			Cols.Muestra_Antiguedad              =  pItem.Field<bool>("Muestra_Antiguedad");         
			Cols.Permite_Indicar_Beneficiario    =  pItem.Field<bool>("Permite_Indicar_Beneficiario");         
			Cols.Permite_Vacacion_Fraccionada    =  pItem.Field<bool>("Permite_Vacacion_Fraccionada");         
			Cols.Habilita_GuardadoNube           =  pItem.Field<bool>("Habilita_GuardadoNube");
            Cols.Cadena_Conexion_AzureBlobStorage = pItem.Field<string>("Cadena_Conexion_AzureBlobStorage");
            Cols.Nombre_Contenedor_AzureBlobStorage = pItem.Field<string>("Nombre_Contenedor_AzureBlobStorage");
            Cols.URL_ServicioArchivos = pItem.Field<string>("URL_ServicioArchivos");           
            return Cols;
		}
	
		#endregion
		
		/// <summary>
		/// Next_Identity
		/// </summary>
		/// <returns>int</returns>
		public int Next_Identity()
		{
			try
			{
				int result = -1;
				var sp = new TStoreProcedure(_Transaccion.Conexion);
				// ResultData asks the procedure for a result table. The code then reads the first
				// column of its first row.
				sp.ResultData = true;
				sp.SpName = "PL_Consecutivo";
				if (sp.Execute())
				{
					sp.Data.TableName = "Consecutivo";
					// A DataSet rejects a second table with the same name, so the previous
					// "Consecutivo" table is removed before the new one is added. This keeps
					// repeated calls working.
					if (_Data.Tables.Contains("Consecutivo"))
						_Data.Tables.Remove("Consecutivo");
					_Data.Tables.Add(sp.Data);
					// If the procedure returns no rows, Rows[0] throws, and the catch returns -1.
					result = sp.Data.Rows[0].Field<int>(0);
				}
				else
				{
					MsgError = sp.MSG_Error;
					// -1 marks failure in every path, so callers should treat any negative result
					// as having no value.
					result = -1;
				}
				return result;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Next_Identity");
				MsgError = ex.Message;
				return -1;
			}
		}
	}
}
