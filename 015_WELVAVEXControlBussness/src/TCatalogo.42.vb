' Wraps catalog data operations for callers outside the data layer. Each public function follows
' the same pattern. It checks the connection string with ValidarConexion, builds a catalog object
' on the shared _Transaccion.Conexion, fills that object's Col record with key fields or a whole
' caller record, and runs one operation. The outcome comes back in one of four shapes: an empty
' string on success or error text; a DataSet, or one built by GenereDSError on failure; a record;
' or a list, with Nothing on failure. Every function closes the shared connection in its Finally
' block, so each call stands alone and catalog objects are only built after ValidarConexion
' returns True. Three methods chain steps: GetDatos_Asociar joins three tables, SetDatos_Asociar
' links an article and then its child code, and TransferenciaBancaria_Update removes an order when
' a transfer ends in state "RE".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.ParamFilter
Imports Welvavex.Parametros

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Copies the agency setup of one provider from pAgencia_Origen_Id to pAgencia_Destino_Id. The
    ''' copying itself is done by TProveedorAgencia. This method only sets the company and provider
    ''' on its Col record and passes the two agency ids.
    ''' </summary>
    Public Function Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
        ByVal pProv_Id As Integer,
        ByVal pAgencia_Origen_Id As Integer,
        ByVal pAgencia_Destino_Id As Integer) As String

        ' An empty string means success. Any other value is error text, from the catalog object,
        ' from the connection check or from an exception.
        Dim vResultado = ""

        Try

            ' When the connection string fails validation, no catalog object is created and the
            ' fixed text "Conexion invalid!" is returned.
            If ValidarConexion(pConexion) Then

                Dim oProvAgencias As New WELVAVEX.Catalogos.TProveedorAgencia(_Transaccion.Conexion)
                oProvAgencias.Col.Emp_Id = pEmp_Id
                oProvAgencias.Col.Prov_Id = pProv_Id
                ' The success branch is empty on purpose, so vResultado stays "" and the caller
                ' reads that as success.
                If oProvAgencias.Actualizar_Catalogo_Agencia_Proveedor(pAgencia_Origen_Id, pAgencia_Destino_Id) Then

                Else
                    ' MSG_Error holds the catalog object's own description of why the copy
                    ' returned False.
                    vResultado = oProvAgencias.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' An exception is not rethrown. Its message becomes the return value, so callers must
            ' treat any non-empty string as failure.
            vResultado = ex.Message
        Finally
            ' Finally runs on every path: success, failed validation, a caught exception, and the
            ' early Return in GetDatos_Asociar. The shared connection is therefore closed after
            ' each call.
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Returns the discount definitions of one article for a company, provider and agency as a
    ''' DataSet. On any failure it returns an error DataSet from GenereDSError, so callers always
    ''' receive a DataSet rather than Nothing.
    ''' </summary>
    Public Function Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, pProv_Id As Integer, ByVal pAgencia_Id As Integer, ByVal pArticulo_Id As String) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oProvDefDescuentos As New Catalogos.TProvDefDescuento(_Transaccion.Conexion)
                ' The lookup reports success through its Boolean result, and the rows are then
                ' read from its Data property.
                If oProvDefDescuentos.Lista_Articulo_x_Agencia_Proveedor(pEmp_Id, pProv_Id, pAgencia_Id, pArticulo_Id) Then
                    vResultado = oProvDefDescuentos.Data
                Else
                    ' GenereDSError wraps the message in a DataSet so the return type stays the
                    ' same on failure.
                    vResultado = GenereDSError(oProvDefDescuentos.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Builds one DataSet for the article association screen from the keys in pParam (Empresa,
    ''' Articulo, Proveedor, Agencia). Tables are added in this order: "Articulo" with one
    ''' NombreArticulo row, then "Descuentos", then "Bonificacion". If any step fails, the whole
    ''' result is replaced by an error DataSet, so tables already added are discarded.
    ''' </summary>
    Public Function GetDatos_Asociar(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim vResultado As New DataSet
        Try
            ' dt is reused to point first at the discounts table and then at the bonus table.
            Dim dt As DataTable = Nothing

            If ValidarConexion(pConexion) Then

                Dim oArticulos As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                ' The name table is built locally because Deme_Nombre_Articulo returns a single
                ' value, not a DataSet.
                Dim dtArticulo As New DataTable("Articulo")
                dtArticulo.Columns.Add("NombreArticulo")
                Dim drArticulo As DataRow = dtArticulo.NewRow()
                ' Example: Empresa 1 and Articulo "X" give a table with one row whose
                ' NombreArticulo column holds the name returned for that key.
                drArticulo("NombreArticulo") = oArticulos.Deme_Nombre_Articulo(pParam.Empresa, pParam.Articulo)
                ' Success of the name lookup is judged by an empty MSG_Error, not by a return
                ' flag, because the call returns the name itself.
                If oArticulos.MSG_Error = "" Then
                    dtArticulo.Rows.Add(drArticulo)
                    ' A copy is added. A DataTable can belong to only one DataSet, and the copy
                    ' keeps the result independent of the local table.
                    vResultado.Tables.Add(dtArticulo.Copy)
                Else
                    vResultado = GenereDSError(oArticulos.MSG_Error)
                    ' Returning here inside Try still runs Finally, so the connection is closed
                    ' before the error DataSet is returned.
                    Return vResultado
                End If

                ' The discount lookup uses the same call as
                ' Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor, driven by
                ' pParam fields instead of separate arguments.
                Dim oDescuentos As New WELVAVEX.Catalogos.TProvDefDescuento(_Transaccion.Conexion)

                If oDescuentos.Lista_Articulo_x_Agencia_Proveedor(pParam.Empresa, pParam.Proveedor, pParam.Agencia, pParam.Articulo) Then
                    ' The table is renamed before copying so the copy carries the name
                    ' "Descuentos". Callers can then find it by name rather than by position.
                    oDescuentos.Data.Tables(0).TableName = "Descuentos"
                    dt = oDescuentos.Data.Tables(0)
                    ' Copying is required here. The original table already belongs to
                    ' oDescuentos.Data, and ADO.NET rejects adding a table that is already in
                    ' another DataSet.
                    vResultado.Tables.Add(dt.Copy)

                    Dim oBonificacion As New WELVAVEX.Catalogos.TArticuloBonificacion(_Transaccion.Conexion)

                    ' The bonus list is only queried after the discounts succeed, so a failed
                    ' discount lookup never reaches this step.
                    If oBonificacion.List(pParam) Then
                        oBonificacion.Data.Tables(0).TableName = "Bonificacion"
                        dt = oBonificacion.Data.Tables(0)
                        vResultado.Tables.Add(dt.Copy)
                    Else
                        ' This replaces vResultado entirely, so the Articulo and Descuentos tables
                        ' added earlier are dropped.
                        vResultado = GenereDSError(oBonificacion.MSG_Error)
                    End If
                Else
                    ' As with the bonus failure, the Articulo table already added is discarded in
                    ' favour of the error DataSet.
                    vResultado = GenereDSError(oDescuentos.MSG_Error)
                End If

            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Links an article to a provider. If the article has a child code, it then runs a second link
    ''' for that child. pModificarAgencias is forwarded unchanged to both EjecutarAsocia_Articulo
    ''' calls. Returns "" on success or the first error text encountered.
    ''' </summary>
    Public Function SetDatos_Asociar(
        ByVal pConexion As String,
        ByVal pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia,
        ByVal pModificarAgencias As Boolean) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then


                ' The header values from pDatos are copied field by field into this object's Col
                ' record. Some fields are fixed rather than taken from the caller.
                Dim oArticuloXProv As New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
                'Pasar datos encabezado
                oArticuloXProv.Col.Articulo_Id = pDatos.Articulo_Id
                oArticuloXProv.Col.Emp_Id = pDatos.Emp_Id
                oArticuloXProv.Col.Prov_Id = pDatos.Prov_Id
                oArticuloXProv.Col.Parte = pDatos.Parte
                oArticuloXProv.Col.Impuesto_Especifico = pDatos.Impuesto_Especifico
                oArticuloXProv.Col.Monto_Bonificacion = pDatos.Monto_Bonificacion
                oArticuloXProv.Col.Monto_Estiba = pDatos.Monto_Estiba
                oArticuloXProv.Col.Precio_Maximo = pDatos.Precio_Maximo
                ' Both discounts are forced to zero and Principal to False, whatever pDatos holds.
                oArticuloXProv.Col.Desc_Comercial = 0.0
                oArticuloXProv.Col.Desc_Financiero = 0.0
                oArticuloXProv.Col.Principal = False
                oArticuloXProv.Col.Disponible = pDatos.Disponible
                oArticuloXProv.Col.Factor_Empaque = pDatos.Factor_Empaque
                oArticuloXProv.Col.costo = pDatos.Costo
                ' The detail rows in pDatos.Detalle travel with the header, so
                ' EjecutarAsocia_Articulo can store them in the same operation.
                oArticuloXProv.Data = pDatos.Detalle

                ' The child step only runs after the parent link succeeds. If the parent fails,
                ' its error is returned and no child is processed.
                If Not oArticuloXProv.EjecutarAsocia_Articulo(pModificarAgencias) Then
                    'Error en la agregar al detalle
                    vResultado = oArticuloXProv.MSG_Error
                Else
                    ' A separate TArticulo is loaded by company and article id only to read
                    ' Codigo_Hijo.
                    Dim oArticulo As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                    oArticulo.Col.Emp_Id = pDatos.Emp_Id
                    oArticulo.Col.Articulo_Id = pDatos.Articulo_Id

                    ' If ListKey returns False, the child step is skipped and the method still
                    ' returns "", because the parent link already succeeded.
                    If oArticulo.ListKey Then
                        ' An empty Codigo_Hijo means the article has no child, so only the parent
                        ' link is made.
                        If oArticulo.Col.Codigo_Hijo <> "" Then
                            'Asocia el hijo 
                            oArticuloXProv.Col.Articulo_Id = oArticulo.Col.Codigo_Hijo
                            oArticuloXProv.Col.Emp_Id = pDatos.Emp_Id
                            oArticuloXProv.Col.Prov_Id = pDatos.Prov_Id
                            ' The same oArticuloXProv object is reused for the child. Every header
                            ' field is overwritten, keeping only company, provider and Disponible
                            ' from the caller. Example: parent "A1" with Codigo_Hijo "A1H" is
                            ' linked with the caller's Factor_Empaque and Costo, then "A1H" is
                            ' linked with Factor_Empaque 1.0, costo 0.0 and amounts 0.
                            oArticuloXProv.Col.Parte = ""
                            oArticuloXProv.Col.Impuesto_Especifico = 0
                            oArticuloXProv.Col.Monto_Bonificacion = 0
                            oArticuloXProv.Col.Monto_Estiba = 0
                            oArticuloXProv.Col.Precio_Maximo = 0
                            oArticuloXProv.Col.Desc_Comercial = 0.0
                            oArticuloXProv.Col.Desc_Financiero = 0.0
                            oArticuloXProv.Col.Principal = False
                            oArticuloXProv.Col.Disponible = pDatos.Disponible
                            oArticuloXProv.Col.Factor_Empaque = 1.0
                            oArticuloXProv.Col.costo = 0.0
                            ' The detail rows are cleared so the child link carries no detail
                            ' rows.
                            oArticuloXProv.Data.Clear()

                            ' A failure here sets the return text, even though the parent link has
                            ' already been executed.
                            If Not oArticuloXProv.EjecutarAsocia_Articulo(pModificarAgencias) Then
                                'Error en la agregar al detalle
                                vResultado = oArticuloXProv.MSG_Error
                            End If
                        End If
                    End If
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Searches providers of one company by pValor through Lista_x_Id_Nombre. Unlike the other
    ''' DataSet methods, it has no Else branch for a failed connection check, so that case returns
    ''' Nothing rather than an error DataSet.
    ''' </summary>
    Public Function Proveedor_Lista_x_Id_Nombre(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pValor As String) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim oProveedor As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                ' The company goes on the Col record, while the search text is passed as an
                ' argument.
                oProveedor.Col.Emp_Id = pEmp_Id

                If oProveedor.Lista_x_Id_Nombre(pValor) Then
                    vResultado = oProveedor.Data
                Else
                    vResultado = GenereDSError(oProveedor.MSG_Error)
                End If

            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Inserts a provider agency FTP record taken whole from pDatos. Returns "" on success or error
    ''' text.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_Insert(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegProveedorAgenciaFtp) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaFTP As New WELVAVEX.Catalogos.TProveedorAgenciaFtp(_Transaccion.Conexion)
                ' The caller's record becomes the object's Col, so every key and value field comes
                ' from pDatos.
                oProveedorAgenciaFTP.Col = pDatos

                If Not oProveedorAgenciaFTP.Insert() Then
                    vResultado = oProveedorAgenciaFTP.MSG_Error
                Else
                    ' This explicit reset leaves vResultado "" on success, which is the same value
                    ' it was declared with.
                    vResultado = ""
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates the provider agency FTP record described by pDatos through Modify. Returns "" on
    ''' success or error text.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_Update(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegProveedorAgenciaFtp) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaFTP As New WELVAVEX.Catalogos.TProveedorAgenciaFtp(_Transaccion.Conexion)
                ' The whole record is assigned, so its key fields pick the row that Modify
                ' changes.
                oProveedorAgenciaFTP.Col = pDatos

                If Not oProveedorAgenciaFTP.Modify() Then
                    vResultado = oProveedorAgenciaFTP.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Removes provider agency FTP data by company, provider and agency. Returns "" on success or
    ''' error text.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_Delete(ByVal pConexion As String,
                                               ByVal pEmp_Id As Integer,
                                               ByVal pProv_Id As Integer,
                                               ByVal pAgencia_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaFTP As New WELVAVEX.Catalogos.TProveedorAgenciaFtp(_Transaccion.Conexion)

                ' Only Emp_Id, Prov_Id and Agencia_Id are set before Remove. FTP_Id is not
                ' assigned here, unlike in Sucursal_Proveedor_Ftp_ListKey.
                oProveedorAgenciaFTP.Col.Emp_Id = pEmp_Id
                oProveedorAgenciaFTP.Col.Prov_Id = pProv_Id
                oProveedorAgenciaFTP.Col.Agencia_Id = pAgencia_Id

                If Not oProveedorAgenciaFTP.Remove() Then
                    vResultado = oProveedorAgenciaFTP.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Loads one provider agency FTP record by its four key values and returns the filled Col
    ''' record. It returns Nothing when the key is not found, the connection check fails or an
    ''' exception occurs, and these three cases cannot be told apart.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_ListKey(ByVal pConexion As String,
                                         ByVal pEmp_Id As Integer,
                                         ByVal pProv_Id As Integer,
                                         ByVal pAgencia_Id As Integer,
                                         ByVal pFtp_Id As Integer
                                         ) As WELVAVEX.AccesoTablas.TRegProveedorAgenciaFtp
        Dim vResultado As WELVAVEX.AccesoTablas.TRegProveedorAgenciaFtp = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaFTP As New WELVAVEX.Catalogos.TProveedorAgenciaFtp(_Transaccion.Conexion)
                oProveedorAgenciaFTP.Col.Emp_Id = pEmp_Id
                oProveedorAgenciaFTP.Col.Prov_Id = pProv_Id
                oProveedorAgenciaFTP.Col.Agencia_Id = pAgencia_Id
                ' FTP_Id completes the key. Without it, ListKey would look up a different record
                ' than the caller asked for.
                oProveedorAgenciaFTP.Col.FTP_Id = pFtp_Id

                ' ListKey fills Col from the stored row when it returns True, so the same object
                ' is handed back as the result.
                If oProveedorAgenciaFTP.ListKey Then
                    vResultado = oProveedorAgenciaFTP.Col
                End If
            End If
        Catch ex As Exception
            ' Exceptions are swallowed, and the caller sees the same Nothing as for a record that
            ' is not found.
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists provider agency FTP records matching the filter in pParam. It returns the object's
    ''' Data, or an error DataSet on failure or on a failed connection check.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_List(ByVal pConexion As String,
                                         ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                                         ) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oProveedorAgenciaFTP As New WELVAVEX.Catalogos.TProveedorAgenciaFtp(_Transaccion.Conexion)
                ' Which filter fields are used is decided inside TProveedorAgenciaFtp.List. This
                ' method only passes pParam along.
                If oProveedorAgenciaFTP.List(pParam) Then
                    vResultado = oProveedorAgenciaFTP.Data
                Else
                    vResultado = GenereDSError(oProveedorAgenciaFTP.MSG_Error)
                End If
            Else
                vResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            vResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Inserts one article, provider and agency record taken whole from pDatos. Returns "" on
    ''' success or error text.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_Insert(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oArticuloXProvAgen As New WELVAVEX.Catalogos.TArticuloXProveedorAgencia(_Transaccion.Conexion)
                ' The caller's record becomes Col, so its keys and values are what Insert stores.
                oArticuloXProvAgen.Col = pDatos

                If Not oArticuloXProvAgen.Insert() Then
                    vResultado = oArticuloXProvAgen.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates an article, provider and agency record together with its discounts in a single
    ''' Modify call. Returns "" on success or error text.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_Update(ByVal pConexion As String,
                                      ByVal pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia,
                                      ByVal pDsDescuentos As DataSet) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oArticuloXProvAgen As New WELVAVEX.Catalogos.TArticuloXProveedorAgencia(_Transaccion.Conexion)
                oArticuloXProvAgen.Col = pDatos
                ' The discount DataSet is passed through Data alongside the header record, so
                ' Modify receives both.
                oArticuloXProvAgen.Data = pDsDescuentos

                If Not oArticuloXProvAgen.Modify() Then
                    vResultado = oArticuloXProvAgen.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes the article, provider and agency record identified by company, article, provider and
    ''' agency. Returns "" on success or error text.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_Delete(ByVal pConexion As String,
                                               ByVal pEmp_Id As Integer,
                                               ByVal pArticulo_Id As String,
                                               ByVal pProv_Id As Integer,
                                               ByVal pAgencia_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oArticuloXProvAgen As New WELVAVEX.Catalogos.TArticuloXProveedorAgencia(_Transaccion.Conexion)
                ' The four key values are set on Col individually before Remove, since no full
                ' record is supplied.
                oArticuloXProvAgen.Col.Emp_Id = pEmp_Id
                oArticuloXProvAgen.Col.Articulo_Id = pArticulo_Id
                oArticuloXProvAgen.Col.Prov_Id = pProv_Id
                oArticuloXProvAgen.Col.Agencia_Id = pAgencia_Id

                If Not oArticuloXProvAgen.Remove() Then
                    vResultado = oArticuloXProvAgen.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Loads one article, provider and agency record by its four keys and returns the filled Col
    ''' record. It returns Nothing when the record is not found, the connection check fails or an
    ''' exception is caught.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_ListKey(ByVal pConexion As String,
                                         ByVal pEmp_Id As Integer,
                                         ByVal pArticulo_Id As String,
                                         ByVal pProv_Id As Integer,
                                         ByVal pAgencia_Id As Integer
                                         ) As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia
        Dim vResultado As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim oArticuloXProvAgen As New WELVAVEX.Catalogos.TArticuloXProveedorAgencia(_Transaccion.Conexion)
                oArticuloXProvAgen.Col.Emp_Id = pEmp_Id
                oArticuloXProvAgen.Col.Articulo_Id = pArticulo_Id
                oArticuloXProvAgen.Col.Prov_Id = pProv_Id
                oArticuloXProvAgen.Col.Agencia_Id = pAgencia_Id

                ' When ListKey returns True, Col holds the stored values and is returned directly.
                If oArticuloXProvAgen.ListKey Then
                    vResultado = oArticuloXProvAgen.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns whatever list TArticuloXProveedorAgencia.Lista builds for pParam. It returns Nothing
    ''' when the connection check fails or an exception is caught.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_Lista(ByVal pConexion As String,
                                         ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                                         ) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia)
        Dim vResultado As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oArticuloXProvAgen As New WELVAVEX.Catalogos.TArticuloXProveedorAgencia(_Transaccion.Conexion)
                ' No error text is read here; an empty or failed lookup is reported only through
                ' what Lista returns.
                vResultado = oArticuloXProvAgen.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates a bank transfer. When the stored transfer state is "RE", it also deletes the whole
    ''' express order the transfer belongs to. Returns "" on success or error text from either step.
    ''' </summary>
    Public Function TransferenciaBancaria_Update(ByVal pConexion As String,
                                      ByVal pDatos As WELVAVEX.AccesoTablas.TRegTransferenciaBancaria) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oTranferenciaBancaria As New WELVAVEX.Catalogos.TTransferenciaBancaria(_Transaccion.Conexion)
                ' The whole caller record becomes Col, including Transferencia_Estado and the
                ' order keys read after Modify.
                oTranferenciaBancaria.Col = pDatos

                If Not oTranferenciaBancaria.Modify() Then
                    vResultado = oTranferenciaBancaria.MSG_Error
                Else
                    ' Only the state "RE" triggers the order deletion. Any other state ends the
                    ' method after the update.
                    If oTranferenciaBancaria.Col.Transferencia_Estado = "RE" Then

                        ' The order object shares the same connection, so both steps run on one
                        ' connection before Finally closes it.
                        Dim oOrdenPar As New WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)

                        oOrdenPar.Col.Emp_Id = oTranferenciaBancaria.Col.Emp_Id
                        oOrdenPar.Col.CC_Id = oTranferenciaBancaria.Col.CC_Id
                        oOrdenPar.Col.Orden_Id = oTranferenciaBancaria.Col.Orden_Id
                        ' The user who rejected the transfer is recorded as the user who deleted
                        ' the order.
                        oOrdenPar.Col.Usuario_Borrado = oTranferenciaBancaria.Col.Usuario_Id_Rechaza

                        ' If the deletion fails, its error text is returned even though Modify has
                        ' already returned True for the transfer.
                        If Not oOrdenPar.Eliminar_Orden_Completo() Then
                            vResultado = oOrdenPar.MSG_Error
                        End If
                    End If
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
    ''' <summary>
    ''' Returns the transfer list that TTransferenciaBancaria.Lista builds for pParam. It returns
    ''' Nothing on a failed connection check or an exception.
    ''' </summary>
    Public Function TransferenciaBancaria_Lista(ByVal pConexion As String,
                                         ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                                         ) As List(Of WELVAVEX.AccesoTablas.TRegTransferenciaBancaria)
        Dim vResultado As List(Of WELVAVEX.AccesoTablas.TRegTransferenciaBancaria) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTranferencia As New WELVAVEX.Catalogos.TTransferenciaBancaria(_Transaccion.Conexion)
                ' Filtering happens inside Lista. This wrapper adds only the connection check and
                ' the closing of the connection.
                vResultado = oTranferencia.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Fetches the voucher record of a transfer selected by pParam. It returns Nothing when the
    ''' connection check fails or an exception is caught.
    ''' </summary>
    Public Function TransferenciaBancaria_ObtenerComprobante(ByVal pConexion As String,
                                        ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                                        ) As WELVAVEX.AccesoTablas.TRegTransferenciaBancaria
        Dim vResultado As WELVAVEX.AccesoTablas.TRegTransferenciaBancaria = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTranferencia As New WELVAVEX.Catalogos.TTransferenciaBancaria(_Transaccion.Conexion)
                ' The record is returned exactly as ObtenerComprobante produces it, including
                ' Nothing if that call gives none.
                vResultado = oTranferencia.ObtenerComprobante(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns the transfers of an express order as a single string, as produced by
    ''' Lista_Por_Orden_Express.
    ''' </summary>
    Public Function TransferenciaBancaria_Lista_Por_Orden_Express(ByVal pConexion As String,
                                         ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                                         ) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTranferencia As New WELVAVEX.Catalogos.TTransferenciaBancaria(_Transaccion.Conexion)
                ' If the connection check fails, the result stays "" because there is no Else
                ' branch.
                vResultado = oTranferencia.Lista_Por_Orden_Express(pParam)
            End If
        Catch ex As Exception
            ' On an exception, the message text is returned in place of the list string through
            ' the same return value.
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Inserts a GLN record taken whole from pDatos. Returns "" on success or error text.
    ''' </summary>
    Public Function GLN_Insert(ByVal pConexion As String,
                                           ByVal pDatos As WELVAVEX.AccesoTablas.TRegGLN) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oGLN As New WELVAVEX.Catalogos.TGLN(_Transaccion.Conexion)

                oGLN.Col = pDatos
                ' Insert is called without parentheses, which in Visual Basic is the same call as
                ' Insert().
                If Not oGLN.Insert Then
                    vResultado = oGLN.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates the GLN record described by pDatos through Modify. Returns "" on success or error
    ''' text.
    ''' </summary>
    Public Function GLN_Update(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegGLN) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oGLN As New WELVAVEX.Catalogos.TGLN(_Transaccion.Conexion)

                oGLN.Col = pDatos
                ' The key fields inside pDatos select the row that Modify changes.
                If Not oGLN.Modify Then
                    vResultado = oGLN.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function


    ''' <summary>
    ''' Deletes a GLN by company and GLN id, where the GLN id is a string. Returns "" on success or
    ''' error text.
    ''' </summary>
    Public Function GLN_Delete(ByVal pConexion As String,
                                               ByVal pEmp_Id As Integer,
                                               ByVal pGLN_Id As String) As String
        Dim vResultado As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oGLN As New WELVAVEX.Catalogos.TGLN(_Transaccion.Conexion)

                ' Both key parts are set on Col before Remove, so Remove acts on that company's
                ' GLN only.
                oGLN.Col.Emp_Id = pEmp_Id
                oGLN.Col.GLN_Id = pGLN_Id

                If Not oGLN.Remove() Then
                    vResultado = oGLN.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Loads one GLN by company and id and returns the filled Col record. It returns Nothing when
    ''' the GLN is not found, the connection check fails or an exception is caught.
    ''' </summary>
    Public Function GLN_ListKey(ByVal pConexion As String,
                                           ByVal pEmp_Id As Integer,
                                           ByVal pGLN_Id As String
                                           ) As WELVAVEX.AccesoTablas.TRegGLN
        Dim vResultado As WELVAVEX.AccesoTablas.TRegGLN = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oGLN As New WELVAVEX.Catalogos.TGLN(_Transaccion.Conexion)

                oGLN.Col.Emp_Id = pEmp_Id
                oGLN.Col.GLN_Id = pGLN_Id

                ' ListKey fills Col from storage on success, and that record is returned.
                If oGLN.ListKey Then
                    vResultado = oGLN.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado

    End Function

    ''' <summary>
    ''' Returns the GLN list that TGLN.Lista builds for pParam. It returns Nothing on a failed
    ''' connection check or an exception.
    ''' </summary>
    Public Function GLN_Lista(ByVal pConexion As String,
                              ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter
                             ) As List(Of WELVAVEX.AccesoTablas.TRegGLN)
        Dim vResultado As List(Of WELVAVEX.AccesoTablas.TRegGLN) = Nothing
        Try

            If ValidarConexion(pConexion) Then

                Dim oGLN As New WELVAVEX.Catalogos.TGLN(_Transaccion.Conexion)

                ' The list is passed through unchanged. An empty match and a failure are not told
                ' apart here.
                vResultado = oGLN.Lista(pParam)

            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Inserts a provider, agency and branch record taken whole from pDatos. Returns "" on success
    ''' or error text.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_Insert(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegProveedorAgenciaXSucursal) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaSucursal As New WELVAVEX.Catalogos.TProveedorAgenciaXSucursal(_Transaccion.Conexion)
                ' Assigning the caller's record to Col supplies both the key and the values that
                ' Insert stores.
                oProveedorAgenciaSucursal.Col = pDatos

                If Not oProveedorAgenciaSucursal.Insert() Then
                    vResultado = oProveedorAgenciaSucursal.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Updates the provider, agency and branch record described by pDatos through Modify. Returns
    ''' "" on success or error text.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_Update(ByVal pConexion As String,
                                          ByVal pDatos As WELVAVEX.AccesoTablas.TRegProveedorAgenciaXSucursal) As String
        Dim vResultado As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim oProveedorAgenciaSucursal As New WELVAVEX.Catalogos.TProveedorAgenciaXSucursal(_Transaccion.Conexion)
                oProveedorAgenciaSucursal.Col = pDatos

                ' When Modify returns False, its MSG_Error becomes the return text; on success
                ' vResultado stays "".
                If Not oProveedorAgenciaSucursal.Modify() Then
                    vResultado = oProveedorAgenciaSucursal.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
End Class
