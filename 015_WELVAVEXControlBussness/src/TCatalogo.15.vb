' Exposes catalogue operations as thin wrappers over table-access classes, covering three areas:
' per-supplier ordering of article types, article images, and suggested and substitute articles.
' Every public method follows the same path. ValidarConexion checks the connection string, a table
' object is built on the shared _Transaccion.Conexion, usually its Col record is filled with keys
' or the caller's record, one or two table methods run, and the Finally block closes that
' connection. Exceptions are caught instead of thrown: string methods return an error text, record
' lookups return Nothing, UltimoOrden returns 0 and DataSet methods return the result of
' GenereDSError, so callers must inspect every result.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports System.Web.HttpContext
Imports WELVAVEX.Seguridad

Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Parametros
Imports System.Net.Mail
Imports System.Data.OleDb
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar.TCXReportes
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Compras
Imports WELVAVEX.Reportes
Imports System.IO
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Precio
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.SAP
Imports WELVAVEX.PlanLealtad
Imports WELVAVEX.CentroDistribucion

Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "API2"

    ''' <summary>
    ''' Passes the whole DataSet to Modify_Unitario and returns its Boolean result through an
    ''' implicit conversion to String. Success reads "True", while a failed update or an invalid
    ''' connection reads "False". An exception returns its message instead, so a caller that
    ''' compares with "True" treats both "False" and a message as failure.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrdenActualizar_Unitario(pConexion As String, pEmp_Id As Integer,
                                             pDs As DataSet) As String
        Dim _Resp As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim DbTabla = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                _Resp = DbTabla.Modify_Unitario(pEmp_Id, pDs)
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            ' Runs on every exit, including when ValidarConexion rejected the string, so the
            ' shared connection is closed before the method returns. Each method in this class
            ' validates again before using it.
            _Transaccion.Conexion.Close()
        End Try

        Return _Resp
    End Function

    ''' <summary>
    ''' Returns an empty string on success. On failure it returns the table object's MSG_Error, the
    ''' fixed "Conexion invalid!" text or the exception message. Most other String-returning methods
    ''' here share this contract.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Insert_Unitario(ByVal pConexion As String, pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String
        PrecioTipoArticuloXProveedorOrden_Insert_Unitario = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                ' Insert_unitario takes the row to write from Col, so Col has to be assigned
                ' before the call.
                _DbTable.Col = pDatos
                If Not (_DbTable.Insert_unitario()) Then
                    PrecioTipoArticuloXProveedorOrden_Insert_Unitario = _DbTable.MSG_Error
                End If
            Else
                PrecioTipoArticuloXProveedorOrden_Insert_Unitario = "Conexion invalid!"
            End If
        Catch ex As Exception
            PrecioTipoArticuloXProveedorOrden_Insert_Unitario = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same empty-string-on-success contract as the insert above, with Modify applied to the
    ''' caller's record placed in Col.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Update(ByVal pConexion As String, pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String
        PrecioTipoArticuloXProveedorOrden_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Modify()) Then
                    PrecioTipoArticuloXProveedorOrden_Update = _DbTable.MSG_Error
                End If
            Else
                PrecioTipoArticuloXProveedorOrden_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            PrecioTipoArticuloXProveedorOrden_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the company and the article type are placed in Col before Remove; which rows that
    ''' covers is decided by TPrecioTipoArticuloXProveedorOrden.Remove. The invalid-connection text
    ''' here is "Conexión inválida", so callers should test for an empty result rather than match a
    ''' particular message.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Delete(pConexion As String, pEmp_Id As Integer,
                                                        pTipo_Articulo_Id As String) As String
        Dim _Resp As String = ""

        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim Table = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)

                Table.Col.Emp_Id = pEmp_Id
                Table.Col.Tipo_Articulo_Id = pTipo_Articulo_Id

                If Not Table.Remove Then
                    _Resp = Table.MSG_Error
                End If
            Else
                _Resp = "Conexión inválida"
            End If
        Catch ex As Exception
            _Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Resp
    End Function

    ''' <summary>
    ''' Looks up one ordering entry by company, article type and supplier. Nothing is returned when
    ''' the key is not found, when the connection is invalid and when an exception occurs. Callers
    ''' therefore cannot tell these cases apart, and the exception message is discarded.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_ListKey(pConexion As String, pEmp_Id As Integer,
                                                 pTipo_Articulo_Id As String, pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegPrecioTipoArticuloXProveedorOrden


        Dim _Resp As WELVAVEX.AccesoTablas.TRegPrecioTipoArticuloXProveedorOrden = Nothing
        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim Table = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                Table.Col.Emp_Id = pEmp_Id
                Table.Col.Tipo_Articulo_Id = pTipo_Articulo_Id
                Table.Col.Prov_Id = pProv_Id

                ' Col is handed back only when ListKey reports success; otherwise _Resp keeps its
                ' initial Nothing.
                If Table.ListKey Then
                    _Resp = Table.Col
                End If
            End If
        Catch ex As Exception
            _Resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Resp
    End Function

    ''' <summary>
    ''' Each failure path, whether a failed List, an invalid connection or an exception, returns
    ''' GenereDSError's DataSet built from the message. Data and errors therefore share one return
    ''' type, and callers must inspect the DataSet's content to know which one they received.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Resp As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim Table = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)

                If Table.List(pParam) Then
                    _Resp = Table.Data
                Else
                    _Resp = GenereDSError(Table.MSG_Error)
                End If
            Else
                _Resp = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            _Resp = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Resp
    End Function

    ''' <summary>
    ''' Returns whatever UltimoOrden reports for the company and article type; the article type
    ''' arrives as Integer here, while the other methods of this group take it as String. An invalid
    ''' connection or an exception also yields 0, so a 0 result cannot be told apart from a real
    ''' zero.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_UltimoOrden(pConexion As String, pEmp_id As Integer,
                                                      pTipo_Articulo_Id As Integer) As Integer
        Dim _Resp As Integer = 0
        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim Table = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
                _Resp = 0
                _Resp = Table.UltimoOrden(pEmp_id, pTipo_Articulo_Id)
            End If
        Catch ex As Exception
            _Resp = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Resp
    End Function

    ''' <summary>
    ''' Moves one supplier's entry up a level in the ordering for an article type. Four fields are
    ''' copied from the caller's record into the fresh Col: supplier, company, article type and
    ''' current order. Other fields of pPrecioTipoArt do not reach the table object.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_SubirNivel(pConexion As String, pPrecioTipoArt As TRegPrecioTipoArticuloXProveedorOrden) As String
        Dim _Resp As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) = True Then

                Dim _dbTabla = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)

                _dbTabla.Col.Prov_Id = pPrecioTipoArt.Prov_Id
                _dbTabla.Col.Emp_Id = pPrecioTipoArt.Emp_Id
                _dbTabla.Col.Tipo_Articulo_Id = pPrecioTipoArt.Tipo_Articulo_Id
                _dbTabla.Col.Articulo_Proveedor_Orden = pPrecioTipoArt.Articulo_Proveedor_Orden

                If Not (_dbTabla.Subir_Nivel) Then
                    _Resp = _dbTabla.MSG_Error
                End If

            Else
                _Resp = "Conexión inválida!"
            End If
        Catch ex As Exception
            _Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

    ''' <summary>
    ''' Counterpart of PrecioTipoArticuloXProveedorOrden_SubirNivel that calls Bajar_Nivel. It
    ''' copies the same four fields and returns an empty string on success.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_BajarNivel(pConexion As String, pPrecioTipoArt As TRegPrecioTipoArticuloXProveedorOrden) As String
        Dim _Resp As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) = True Then

                Dim _dbTabla = New TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)

                _dbTabla.Col.Prov_Id = pPrecioTipoArt.Prov_Id
                _dbTabla.Col.Emp_Id = pPrecioTipoArt.Emp_Id
                _dbTabla.Col.Tipo_Articulo_Id = pPrecioTipoArt.Tipo_Articulo_Id
                _dbTabla.Col.Articulo_Proveedor_Orden = pPrecioTipoArt.Articulo_Proveedor_Orden

                If Not (_dbTabla.Bajar_Nivel) Then
                    _Resp = _dbTabla.MSG_Error
                End If

            Else
                _Resp = "Conexión inválida!"
            End If
        Catch ex As Exception
            _Resp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

    ''' <summary>
    ''' Unlike the other inserts, success does not return an empty string. Callers must treat a
    ''' "Path:" prefix as success and any other non-empty text as an error message.
    ''' </summary>
    Public Function Articulo_Imagenes_Insert(ByVal pConexion As String, pDatos As TRegArticuloImagen) As String
        Articulo_Imagenes_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Insert()) Then
                    Articulo_Imagenes_Insert = _DbTable.MSG_Error
                Else
                    ' Col.Path is read after Insert has run, so the text reflects Col's state at
                    ' that point. Example: a record whose Path is img01.jpg yields
                    ' "Path:img01.jpg".
                    Articulo_Imagenes_Insert = "Path:" & _DbTable.Col.Path
                End If
            Else
                Articulo_Imagenes_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Imagenes_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies Modify to the caller's image record and returns an empty string on success.
    ''' </summary>
    Public Function Articulo_Imagenes_Update(ByVal pConexion As String, pDatos As TRegArticuloImagen) As String
        Articulo_Imagenes_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Modify()) Then
                    Articulo_Imagenes_Update = _DbTable.MSG_Error
                End If
            Else
                Articulo_Imagenes_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Imagenes_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The key placed in Col is company, article and path, with no Imagen_Id set.
    ''' Articulo_Imagenes_ListKey, by contrast, keys the same table by Imagen_Id.
    ''' </summary>
    Public Function Articulo_Imagenes_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pImagen_Path As String) As String
        Articulo_Imagenes_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim DbTabla = New TArticuloImagen(_Transaccion.Conexion)
                DbTabla.Col.Emp_Id = pEmp_Id
                DbTabla.Col.Articulo_Id = pArticulo_Id
                DbTabla.Col.Path = pImagen_Path
                If Not (DbTabla.Remove()) Then
                    Articulo_Imagenes_Delete = DbTabla.MSG_Error
                End If
            Else
                Articulo_Imagenes_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Imagenes_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the image record for company, article and Imagen_Id. It returns Nothing when the
    ''' record is missing, the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Articulo_Imagenes_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pImagen_Id As Long) As TRegArticuloImagen
        Articulo_Imagenes_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                _DbTable.Col.Emp_Id = pEmp_Id
                _DbTable.Col.Articulo_Id = pArticulo_Id
                _DbTable.Col.Imagen_Id = pImagen_Id
                If (_DbTable.ListKey) Then
                    Articulo_Imagenes_ListKey = _DbTable.Col
                End If
            End If
        Catch ex As Exception
            Articulo_Imagenes_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Every handled path replaces the initial Nothing, assigning either the table's Data or a
    ''' GenereDSError result, as in the other DataSet list methods.
    ''' </summary>
    Public Function Articulo_Imagenes_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Articulo_Imagenes_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                If _DbTable.List(pParam) Then
                    Articulo_Imagenes_List = _DbTable.Data
                Else
                    Articulo_Imagenes_List = GenereDSError(_DbTable.MSG_Error)
                End If
            Else
                Articulo_Imagenes_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Articulo_Imagenes_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The image name is handed to Actualizar_Imagen_Principal through Col.Path, the same field
    ''' Articulo_Imagenes_Delete uses to identify an image. Company and article complete the key.
    ''' </summary>
    Public Function Actualizar_Imagen_Principal(ByVal pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pNombreImagen As String) As String
        Actualizar_Imagen_Principal = ""

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                _DbTable.Col.Emp_Id = pEmp_Id
                _DbTable.Col.Articulo_Id = pArticulo_Id
                _DbTable.Col.Path = pNombreImagen

                If Not (_DbTable.Actualizar_Imagen_Principal()) Then
                    Actualizar_Imagen_Principal = _DbTable.MSG_Error
                End If
            Else
                Actualizar_Imagen_Principal = "Conexion invalid!"
            End If
        Catch ex As Exception
            Actualizar_Imagen_Principal = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Queries article data through the image table object. Company and article go in Col, while
    ''' the branch is passed as an argument to Consultar_Articulo. The result comes back through
    ''' Data, or through a GenereDSError DataSet on any failure.
    ''' </summary>
    Public Function Consultar_Articulo(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet
        Consultar_Articulo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloImagen(_Transaccion.Conexion)
                _DbTable.Col.Emp_Id = pEmp_Id
                _DbTable.Col.Articulo_Id = pArticulo_Id
                If _DbTable.Consultar_Articulo(pSuc_Id) Then
                    Consultar_Articulo = _DbTable.Data
                Else
                    Consultar_Articulo = GenereDSError(_DbTable.MSG_Error)
                End If
            Else
                Consultar_Articulo = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Consultar_Articulo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list from Obtener_Lista_Imagenes, built from the company and article in Col.
    ''' With an invalid connection no Return runs, so the function name's initial Nothing is what
    ''' the caller gets; an exception also gives Nothing.
    ''' </summary>
    Public Function Consultar_ArticuloImagenes(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As List(Of TRegArticuloImagen)
        Consultar_ArticuloImagenes = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla = New TArticuloImagen(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Articulo_Id = pArticulo_Id
                ' The Return sits inside Try, so the Finally block still closes the connection
                ' before the list reaches the caller.
                Return Tabla.Obtener_Lista_Imagenes()
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' ActualizarSugerencia takes company, article and message as arguments, so Col is not filled
    ''' here. The result is an empty string on success.
    ''' </summary>
    Public Function Articulo_Sugerido_Actualizar_Sugerencia(pConexion As String, pEmp_Id As Integer,
                                        pArticulo_Id As String, pMensaje As String) As String
        Articulo_Sugerido_Actualizar_Sugerencia = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSugerido(_Transaccion.Conexion)
                If Not (_DbTable.ActualizarSugerencia(pEmp_Id, pArticulo_Id, pMensaje)) Then
                    Articulo_Sugerido_Actualizar_Sugerencia = _DbTable.MSG_Error
                End If
            Else
                Articulo_Sugerido_Actualizar_Sugerencia = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sugerido_Actualizar_Sugerencia = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs two steps in order, and ActualizarSugerencia runs only if Insert succeeds. Its company,
    ''' article and message come from pParam, not from pDatos. If Insert fails, the second step is
    ''' skipped. If the second step fails, its MSG_Error is returned after Insert has already
    ''' reported success, so an error text here can follow a successful insert.
    ''' </summary>
    Public Function Articulo_Sugerido_Insert(pConexion As String,
                                        pDatos As TRegArticuloSugerido, pParam As ParamFilter) As String
        Articulo_Sugerido_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSugerido(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Insert()) Then
                    Articulo_Sugerido_Insert = _DbTable.MSG_Error
                Else
                    If Not (_DbTable.ActualizarSugerencia(pParam.Empresa, pParam.Articulo, pParam.Mensaje)) Then
                        Articulo_Sugerido_Insert = _DbTable.MSG_Error
                    End If
                End If
            Else
                Articulo_Sugerido_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sugerido_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one suggestion by company, article and substitute. Nothing covers the not-found,
    ''' invalid-connection and exception cases alike.
    ''' </summary>
    Public Function Articulo_Sugerido_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pSustituto_Id As String) As TRegArticuloSugerido
        Articulo_Sugerido_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSugerido(_Transaccion.Conexion)
                _DbTable.Col.Emp_Id = pEmp_Id
                _DbTable.Col.Articulo_Id = pArticulo_Id
                _DbTable.Col.Sustituto_Id = pSustituto_Id
                If (_DbTable.ListKey) Then
                    Articulo_Sugerido_ListKey = _DbTable.Col
                End If
            End If
        Catch ex As Exception
            Articulo_Sugerido_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies Modify to the caller's suggestion record and returns an empty string on success.
    ''' </summary>
    Public Function Articulo_Sugerido_Update(ByVal pConexion As String, pDatos As TRegArticuloSugerido) As String
        Articulo_Sugerido_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSugerido(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Modify()) Then
                    Articulo_Sugerido_Update = _DbTable.MSG_Error
                End If
            Else
                Articulo_Sugerido_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sugerido_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one suggestion keyed by company, article and substitute, the same three values
    ''' Articulo_Sugerido_ListKey uses. In the suggestion methods Sustituto_Id is a String.
    ''' </summary>
    Public Function Articulo_Sugerido_Delete(ByVal pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pSustituto_Id As String) As String
        Articulo_Sugerido_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim DbTabla = New TArticuloSugerido(_Transaccion.Conexion)
                DbTabla.Col.Emp_Id = pEmp_Id
                DbTabla.Col.Articulo_Id = pArticulo_Id
                DbTabla.Col.Sustituto_Id = pSustituto_Id
                If Not (DbTabla.Remove()) Then
                    Articulo_Sugerido_Delete = DbTabla.MSG_Error
                End If
            Else
                Articulo_Sugerido_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sugerido_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the table's Data, or a GenereDSError DataSet carrying the failed List's message, the
    ''' invalid-connection text or the exception message.
    ''' </summary>
    Public Function Articulo_Sugerido_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Articulo_Sugerido_List = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSugerido(_Transaccion.Conexion)
                If _DbTable.List(pParam) Then
                    Articulo_Sugerido_List = _DbTable.Data
                Else
                    Articulo_Sugerido_List = GenereDSError(_DbTable.MSG_Error)
                End If
            Else
                Articulo_Sugerido_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Articulo_Sugerido_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the record in Col together with the detail record through Insertar_Sustitutos.
    ''' Success returns "ID:" followed by Col.Sustituto_Id, read after the call. Callers parse that
    ''' prefix to learn the identifier; for example, an id of 12 yields "ID:12".
    ''' </summary>
    Public Function Articulo_Sustituto_Insert(ByVal pConexion As String, pDatos As TRegArticuloSustituto, pDetalle As TRegArticuloSustitutoDetalle) As String
        Articulo_Sustituto_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSustituto(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Insertar_Sustitutos(pDetalle)) Then
                    Articulo_Sustituto_Insert = _DbTable.MSG_Error
                Else
                    Articulo_Sustituto_Insert = "ID:" & _DbTable.Col.Sustituto_Id
                End If
            Else
                Articulo_Sustituto_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sustituto_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the record in Col goes to Modify; no detail record is passed, unlike
    ''' Articulo_Sustituto_Insert.
    ''' </summary>
    Public Function Articulo_Sustituto_Update(ByVal pConexion As String, pDatos As TRegArticuloSustituto) As String
        Articulo_Sustituto_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable As New TArticuloSustituto(_Transaccion.Conexion)
                _DbTable.Col = pDatos
                If Not (_DbTable.Modify()) Then
                    Articulo_Sustituto_Update = _DbTable.MSG_Error
                End If
            Else
                Articulo_Sustituto_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sustituto_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by company and Sustituto_Id, which is an Integer here, while the suggestion methods
    ''' take Sustituto_Id as a String.
    ''' </summary>
    Public Function Articulo_Sustituto_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSustituto_Id As Integer) As String
        Articulo_Sustituto_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim DbTabla = New TArticuloSustituto(_Transaccion.Conexion)
                DbTabla.Col.Emp_Id = pEmp_Id
                DbTabla.Col.Sustituto_Id = pSustituto_Id
                If Not (DbTabla.Remove()) Then
                    Articulo_Sustituto_Delete = DbTabla.MSG_Error
                End If
            Else
                Articulo_Sustituto_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Articulo_Sustituto_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list straight from Lista inside Try, and the Finally block closes the connection
    ''' before the caller receives it. An invalid connection or an exception leaves _Resp as
    ''' Nothing.
    ''' </summary>
    Public Function Articulo_Sustituto_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloSustituto)
        Dim _Resp As List(Of TRegArticuloSustituto) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable = New TArticuloSustituto(_Transaccion.Conexion)
                Return _DbTable.Lista(pParam)
            End If
        Catch ex As Exception
            _Resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

    ''' <summary>
    ''' Looks up a substitute record by company and Sustituto_Id. It returns Nothing when the record
    ''' is not found, the connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Articulo_Sustituto_ListKey(pConexion As String, pEmp_Id As Integer,
                                          pSustituto_Id As Integer) As TRegArticuloSustituto

        Dim _Resp As TRegArticuloSustituto = Nothing
        Try
            If Me.ValidarConexion(pConexion) = True Then
                Dim Table = New TArticuloSustituto(_Transaccion.Conexion)
                Table.Col.Emp_Id = pEmp_Id
                Table.Col.Sustituto_Id = pSustituto_Id
                If Table.ListKey Then
                    _Resp = Table.Col
                End If
            End If
        Catch ex As Exception
            _Resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

    ''' <summary>
    ''' Lists substitute groups through the detail table object, handing the whole article record to
    ''' Lista_Grupos. Nothing is returned for an invalid connection or an exception.
    ''' </summary>
    Public Function Articulo_Sustituto__Grupos_Lista(pConexion As String, pDatos As TRegArticulo) As List(Of TRegArticuloSustitutoDetalle)
        Dim _Resp As List(Of TRegArticuloSustitutoDetalle) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable = New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                Return _DbTable.Lista_Grupos(pDatos)
            End If
        Catch ex As Exception
            _Resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

    ''' <summary>
    ''' Lists detail rows filtered by both pParam and the article record. The Return inside Try
    ''' still passes through Finally. Nothing means an invalid connection or an exception.
    ''' </summary>
    Public Function Articulo_Sustituto__Detalle_Lista(pConexion As String, pParam As ParamFilter, pArticulo As TRegArticulo) As List(Of TRegArticuloSustitutoDetalle)
        Dim _Resp As List(Of TRegArticuloSustitutoDetalle) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim _DbTable = New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                Return _DbTable.Lista(pParam, pArticulo)
            End If
        Catch ex As Exception
            _Resp = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Resp
    End Function

#End Region

End Class
