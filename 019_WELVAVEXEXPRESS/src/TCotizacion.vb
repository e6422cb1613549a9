' Loads, saves, deletes and e-mails a quote that is held as a header table named Encabezado and a
' line table named Detalle inside the inherited _Data set, keyed by Emp_Id, CC_id and
' Cotizacion_Id in _Cols. ListKey reads the header by those keys, copies it into _Cols and then
' loads its lines. EnviarCotizacion turns that loaded pair, plus catalog lookups keyed from its
' ParamFilter, into an HTML body built from EsquemaEmail template rows and sends it. Insert and
' Modify take the caller's Encabezado and Detalle tables and write them inside one transaction,
' header first, because the line writes read the keys that the header step puts into _Cols. Most
' methods catch their own errors, log them through Save_Msg and leave the text in _MsgError, so
' callers get a Boolean or a string instead of an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Quote business object. The quote keys live in Col, and _Data holds the header as "Encabezado"
''' and the lines as "Detalle".
''' </summary>
Public Class TCotizacion
    Inherits TManagerTable

#Region "Variables Globales"
    ''' <summary>
    ''' Emp_Id, CC_Id and Cotizacion_Id in _Cols are the WHERE keys for every read, delete and
    ''' update of the quote.
    ''' </summary>
    Private _Cols As TRegCotizacion = New TRegCotizacion
    Dim _ParamEmpresa As TRegParamEmpresa

#End Region

    ''' <summary>
    ''' The connection goes to TManagerTable, and every query and write below runs on the inherited
    ''' _Transaccion.Conexion. The catalog, parameter and template objects created later are built
    ''' on that same connection.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Col hands out the same TRegCotizacion instance the methods read. Setting Emp_Id, CC_Id and
    ''' Cotizacion_Id through it before ListKey or Remove chooses the quote. Assigning a new object
    ''' replaces the keys for every later call, and ListKey, List and the save helpers then
    ''' overwrite parts of it again.
    ''' </summary>
    Public Property Col As TRegCotizacion
        Get
            Return _Cols
        End Get
        Set(value As TRegCotizacion)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the header and then its lines as one unit. A failure in either step is logged, kept
    ''' in _MsgError and rolled back, and the caller gets False instead of an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        ' Insert expects _Data to hold an Encabezado table with at least one row and a Detalle
        ' table. Any Cotizacion_Id in that header row is ignored, because Insertar_Encabezado
        ' generates a new number.
        Try

            ' The transaction opens before any write, so the header and its lines are committed or
            ' rolled back together.
            _Transaccion.BeginTransaction()

            ' une Valores a _Cols 
            If Not Insertar_Encabezado() Then
                ' The helpers report failure by returning False with _MsgError set. Throwing here
                ' sends both steps to the single rollback in the Catch.
                Throw New Exception(_MsgError)
            End If

            ' This must run after Insertar_Encabezado, because every detail row takes Emp_Id,
            ' CC_Id and the new Cotizacion_Id from _Cols, which the header insert fills.
            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            ' Commit is reached only when both helpers returned True. After it, _Cols holds the
            ' three keys of the new quote, so the caller can read Col.Cotizacion_Id to learn the
            ' generated number.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' After a failure, _Cols may still hold the Cotizacion_Id generated by
            ' Insertar_Encabezado even though the rollback removed that header. Col therefore does
            ' not describe a saved quote when Insert returns False.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The rollback also undoes the header insert when the detail step fails.
            _Transaccion.RollBack()
            ' The caller gets False with the cause in _MsgError, and this method leaves no partial
            ' quote committed.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Updates the header and then replaces all lines. Modificar_Encabezado copies the keys from
    ''' the Encabezado row into _Cols, and Borrar_Detalle and Insertar_Detalle depend on them, so
    ''' the header step must go first.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Unlike Insert, Modify needs the Encabezado row to carry the existing quote's
            ' Cotizacion_Id. The header update, the line delete and the line reinsert all run
            ' inside this one transaction.
            _Transaccion.BeginTransaction()
            If Not Modificar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            'Actualizar Detalle
            If Not Modificar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            ' A commit here means the header was updated and all stored lines were deleted and
            ' written again from the Detalle table.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolling back restores both the old header values and the old lines, because the
            ' delete inside Modificar_Detalle ran on the same transaction's connection.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the lines and then the header, matching all three keys taken from _Cols, so Col must
    ''' hold the quote's keys before the call.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        ' Remove reads the three keys straight from _Cols and never looks at _Data, so it can run
        ' without a prior ListKey once Col holds the keys. Unlike Insert and Modify, it calls
        ' neither BeginTransaction nor Commit itself.
        Dim _SQL As WELVAVEX.AccesoDatos.TDelete
        Try


            'Borra detalle de Cotizacion
            If Borrar_Detalle() Then
                _SQL = New TDelete(_Transaccion.Conexion)
                _SQL.Table = "Exp_Cotizacion_Encabezado"
                ' These are the same three key filters Borrar_Detalle uses, so the header and its
                ' lines are matched on identical values.
                _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _SQL.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                _SQL.Where(New TField("Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))

                ' Success is taken from Execute alone. The method does not check how many rows
                ' either delete touched.
                If _SQL.Execute() Then
                    Return True
                Else
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "Remove")
                    ' This RollBack is reached only when the header delete fails after the lines
                    ' were deleted. The Catch path below issues none.
                    _Transaccion.RollBack()
                    _MsgError = _SQL.MSG_Error
                    Return False
                End If
            Else
                ' Borrar_Detalle has already logged and stored the cause. Throwing its _MsgError
                ' makes the Catch log it a second time, under ex.Source.
                Throw New Exception(_MsgError)
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one quote for editing or mailing. The header is read by its three keys into a table
    ''' named Encabezado, its fields are copied into _Cols, and its lines are then read into a table
    ''' named Detalle.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim _SQL As TQuery
        Try
            ' Thirteen header columns are selected. Agencia_Id is among them because
            ' LlenarDetalleCotizacion filters prices by it, and List leaves it out.
            _SQL = New TQuery(_Transaccion.Conexion)
            ' Llena Query
            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "CC_id"))
            _SQL.Selected(New TField("A", "Cotizacion_Id"))
            _SQL.Selected(New TField("A", "Suc_Id"))
            _SQL.Selected(New TField("A", "Cotizacion_Precio_total"))
            _SQL.Selected(New TField("A", "Cotizacion_Cliente"))
            _SQL.Selected(New TField("A", "Cotizacion_Contacto"))
            _SQL.Selected(New TField("A", "Cotizacion_Direccion"))
            _SQL.Selected(New TField("A", "Cotizacion_Email"))
            _SQL.Selected(New TField("A", "Cotizacion_Usuario"))
            _SQL.Selected(New TField("A", "Cotizacion_Telefono"))
            _SQL.Selected(New TField("A", "Cotizacion_Fec_ingreso"))
            _SQL.Selected(New TField("A", "Agencia_Id"))
            _SQL.From(New TFrom("Exp_Cotizacion_Encabezado", "A"))
            ' All three filters come from _Cols, so Col must hold Emp_Id, CC_Id and Cotizacion_Id
            ' before the call.
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _SQL.Where(New TField("A", "Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))
            'Open
            If _SQL.Open Then
                ' Zero rows and a failed open both return False. Callers tell them apart by _Eof,
                ' which this method sets only on the empty path, and by _MsgError.
                If _SQL.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the Add, so no table named Encabezado or Detalle from an
                    ' earlier load is left in _Data. Adding a second table with the same name to a
                    ' DataSet throws.
                    Clear()
                    ' The header is stored under the name "Encabezado". EnviarCotizacion,
                    ' LlenarDetalleCotizacion and the insert and modify helpers look it up by that
                    ' name.
                    _SQL.Data.TableName = "Encabezado"
                    _Data.Tables.Add(_SQL.Data)
                    ' Record_Load reads _Data.Tables(0). After Clear() the header is the first
                    ' table added, so it sits at index 0.
                    Record_Load()

                    ' This must follow the Add above, because the detail query reads its agency
                    ' and client filters from Encabezado row 0.
                    LlenarDetalleCotizacion()

                    Return True
                Else
                    ' _Cols is reset when nothing matches, so the keys of an earlier quote are not
                    ' left in place.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed open leaves _Data and _Cols as they were, so an earlier quote may still
                ' be loaded. Only _MsgError and the log show the failure.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "ListKey")
                _MsgError = _SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' List runs the same three-key filter as ListKey over twelve header columns. It loads only the
    ''' raw header result and reads no lines.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim _SQL As WELVAVEX.AccesoDatos.TQuery
        Try
            _SQL = New TQuery(_Transaccion.Conexion)


            _SQL.Selected(New TField("A", "Emp_Id"))
            _SQL.Selected(New TField("A", "CC_id"))
            _SQL.Selected(New TField("A", "Cotizacion_Id"))
            _SQL.Selected(New TField("A", "Suc_Id"))
            _SQL.Selected(New TField("A", "Cotizacion_Precio_total"))
            _SQL.Selected(New TField("A", "Cotizacion_Usuario"))
            _SQL.Selected(New TField("A", "Cotizacion_Cliente"))
            _SQL.Selected(New TField("A", "Cotizacion_Contacto"))
            _SQL.Selected(New TField("A", "Cotizacion_Direccion"))
            _SQL.Selected(New TField("A", "Cotizacion_Email"))
            _SQL.Selected(New TField("A", "Cotizacion_Telefono"))
            _SQL.Selected(New TField("A", "Cotizacion_Fec_ingreso"))
            _SQL.From(New TFrom("Exp_Cotizacion_Encabezado", "A"))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _SQL.Where(New TField("A", "Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))


            ' Open Recordset
            If _SQL.Open Then
                ' A successful query with no rows still returns True, so callers tell "empty" from
                ' "failed" by _Eof.
                _Eof = IIf(_SQL.RowCount > 0, False, True)
                Clear()
                ' The table is added without the renaming ListKey does. Read List's result through
                ' _Data.Tables(0); the lookups by the name Encabezado elsewhere in this class
                ' expect ListKey's load.
                _Data.Tables.Add(_SQL.Data)
                ' _MsgError is cleared on this path. An empty result therefore leaves no message,
                ' unlike the "No hay datos" text ListKey sets.
                _MsgError = ""
                ' _Cols is reset after the rows are loaded, so Col does not describe any row of
                ' this result.
                _Cols.Initialize()

                Return True

            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "List")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    'InformacionProveedor
    Private _SucursalActual As String
    ''' <summary>
    ''' These hold per-send values for the mail. EnviarCotizacion fills them from the branch,
    ''' supplier, agency and company catalogs and from pParam, and the HTML builders read them as
    ''' tag replacements.
    ''' </summary>
    Private _ProveedorActual As String
    Private _AgenciaActual As String
    Private _DocumentoActual As Integer
    Private _SucDireccion As String
    Private _SucTelefono As String
    Private _SucEmail As String
    Private _ProvAgenciaEmail As String
    Private _EmpresaNombre As String

    'Totales
    Private _CBTotal As Double
    ''' <summary>
    ''' These mail totals are copied straight from header columns by EnviarCotizacion. They are not
    ''' recomputed from the lines.
    ''' </summary>
    Private _DescTotal As Double
    Private _ImpuestoTotal As Double
    Private _CNTotal As Double

    'Tablas
    Private _DtDetalle As DataTable

    'Configuraciones HTML
    Private _TituloHtml As String

    ''' <summary>
    ''' These header and company values are read by the builders. _Cotizacion_Usuario comes from the
    ''' header row and the three _Empresa fields from the company catalog, while _PO, _Contacto and
    ''' _Dir_Envio are reset to empty strings by EnviarCotizacion.
    ''' </summary>
    Private _Cotizacion_Usuario As String
    Private _Empresa_Direccion As String
    Private _Empresa_Email As String
    Private _Empresa_Slogan As String
    Private _PO As String
    Private _Contacto As String
    Private _Dir_Envio As String
    ''' <summary>
    ''' Running totals added up by Calcular_Totales_Cotizacion and reset at the start of
    ''' Llenar_Detalle_Cotizacion.
    ''' </summary>
    Private _Cotizacion_Precio_total As Double
    ''' <summary>
    ''' These share names with header columns, but they hold quantity-weighted sums built by
    ''' Calcular_Totales_Cotizacion, not the header's own values.
    ''' </summary>
    Private _Cotizacion_Telefono As Double
    Private _Impuesto As Double
    Private _Costo_Neto As Double
    Private _Cotizacion_Direccion As Double
    Private _Monto_Bonificacion As Double

    ''' <summary>
    ''' Builds the quote e-mail from the Encabezado and Detalle tables that ListKey loaded and sends
    ''' it to the agency chosen by pParam.Agencia. When _Data is set but Encabezado has no rows, it
    ''' returns True without sending anything.
    ''' </summary>
    Public Function EnviarCotizacion(ByVal pParam As ParamFilter, ByVal pRegInsDespacho As TRegInstruccionDespacho) As Boolean
        ' The mail is built from the Encabezado and Detalle tables that ListKey loaded. pParam
        ' supplies the company, branch, supplier and agency keys and the number shown in the mail,
        ' independently of the loaded header's own fields.
        Try

            ' All e-mail state is reset first, so values from an earlier send cannot leak into
            ' this one.
            _SucursalActual = ""
            _ProveedorActual = ""
            _AgenciaActual = ""
            _DocumentoActual = 0
            _SucDireccion = ""
            _SucTelefono = ""
            _SucEmail = ""
            _ProvAgenciaEmail = ""
            _EmpresaNombre = ""
            _CBTotal = 0
            _DescTotal = 0
            _ImpuestoTotal = 0
            _CNTotal = 0
            ' A fresh mail table on each call keeps the lines of an earlier send from being listed
            ' again.
            _DtDetalle = ConstruirTablaDetalle()
            ' The subject and the [TITULO] replacement both use this fixed title, which is set
            ' again on every call.
            _TituloHtml = "Cotizacion de Compra Local"
            _PO = ""
            _Contacto = ""
            _Dir_Envio = ""

            ' If _Data is set but holds no tables, Tables(0) throws instead of returning Nothing.
            ' The Catch turns that into False, with the exception text in _MsgError.
            If Not IsNothing(_Data) Then
                If Not IsNothing(_Data.Tables(0)) Then
                    ' Tables("Encabezado") gives Nothing when no table has that name, as after
                    ' List. The exception that follows also ends in False.
                    If _Data.Tables("Encabezado").Rows.Count > 0 Then
                        Dim LnEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

                        Dim EmpresaActual As WELVAVEX.Catalogos.TEmpresa
                        ' Four catalog objects are built on this quote's connection. Each is keyed
                        ' from pParam rather than from the header row, so the agency named in
                        ' pParam decides both the names shown and the recipient.
                        EmpresaActual = New WELVAVEX.Catalogos.TEmpresa(_Transaccion.Conexion)
                        ' The branch, supplier and agency lookups take pParam.Sucursal,
                        ' pParam.Proveedor and pParam.Agencia; that agency's Email becomes the
                        ' recipient.
                        EmpresaActual.col.Emp_Id = pParam.Empresa
                        ' The Boolean returned by each catalog ListKey is not read. The fields
                        ' copied below take whatever each col holds afterward.
                        EmpresaActual.ListKey()
                        _Empresa_Direccion = EmpresaActual.col.Direccion
                        _Empresa_Email = EmpresaActual.col.Email
                        _Empresa_Slogan = EmpresaActual.col.Mision

                        Dim SucursalActual As WELVAVEX.Catalogos.TSucursal
                        SucursalActual = New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)
                        SucursalActual.col.Emp_Id = pParam.Empresa
                        SucursalActual.col.Suc_Id = pParam.Sucursal
                        SucursalActual.ListKey()

                        Dim ProveedorActual As WELVAVEX.Catalogos.TProveedor
                        ProveedorActual = New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                        ProveedorActual.col.Emp_Id = pParam.Empresa
                        ProveedorActual.col.Prov_Id = pParam.Proveedor
                        ProveedorActual.ListKey()


                        Dim ProveedorAgenciaActual As WELVAVEX.Catalogos.TProveedorAgencia
                        ProveedorAgenciaActual = New WELVAVEX.Catalogos.TProveedorAgencia(_Transaccion.Conexion)
                        ProveedorAgenciaActual.col.Emp_Id = pParam.Empresa
                        ProveedorAgenciaActual.col.Prov_Id = pParam.Proveedor
                        ProveedorAgenciaActual.col.Agencia_Id = pParam.Agencia
                        ProveedorAgenciaActual.ListKey()

                        _SucursalActual = SucursalActual.col.Nombre
                        _ProveedorActual = ProveedorActual.col.Nombre
                        ' The number shown as the quote number in the mail is pParam.Id, not the
                        ' Cotizacion_Id of the loaded header.
                        _DocumentoActual = pParam.Id
                        _EmpresaNombre = EmpresaActual.col.Nombre
                        _SucDireccion = SucursalActual.col.Direccion
                        _SucEmail = SucursalActual.col.Email
                        _SucTelefono = SucursalActual.col.Telefono
                        _AgenciaActual = ProveedorAgenciaActual.col.Nombre
                        ' _SucEmail is used as the sender and _ProvAgenciaEmail as the recipient
                        ' in EnviarEmail.
                        _ProvAgenciaEmail = ProveedorAgenciaActual.Col.Email
                        ' The user and the four totals come from header row 0 of the loaded quote.
                        ' The names and addresses above came from the catalogs.
                        _Cotizacion_Usuario = LnEncabezado("Cotizacion_Usuario")
                        _CBTotal = LnEncabezado("Cotizacion_Precio_total")
                        ' The discount total shown in the mail is read from the header's
                        ' Cotizacion_Telefono column.
                        _DescTotal = LnEncabezado("Cotizacion_Telefono")
                        ' A DBNull in either of these header columns cannot convert to Double. The
                        ' Catch then turns it into a False return.
                        _ImpuestoTotal = LnEncabezado("Cotizacion_Impuesto")
                        _CNTotal = LnEncabezado("Cotizacion_Costo_Neto")

                        'Detalle Prefactura-Cotizacion
                        For Each lnDetalle As DataRow In _Data.Tables("Detalle").Rows
                            ' NewRow gives a row with the nine Object columns from
                            ' ConstruirTablaDetalle. Values are copied as stored, and all
                            ' formatting is left to the builders.
                            Dim lnDetalleCotizacion As DataRow = _DtDetalle.NewRow
                            lnDetalleCotizacion("Articulo") = lnDetalle("Articulo_Id")
                            lnDetalleCotizacion("Articulo_Nombre") = lnDetalle("Articulo_Nombre")
                            lnDetalleCotizacion("Cantidad") = lnDetalle("Detalle_Cantidad")
                            lnDetalleCotizacion("Bonificacion") = lnDetalle("Detalle_Bonifica")
                            lnDetalleCotizacion("CostoBruto") = lnDetalle("Detalle_Cotizacion_Precio_total")
                            lnDetalleCotizacion("Cotizacion_Telefono") = lnDetalle("Detalle_Cotizacion_Telefono")
                            lnDetalleCotizacion("Impuesto") = lnDetalle("Detalle_Impuesto")
                            lnDetalleCotizacion("CostoNeto") = lnDetalle("Detalle_Costo_Neto")
                            lnDetalleCotizacion("Pedido_Esp") = lnDetalle("Detalle_Pedido_Esp")
                            _DtDetalle.Rows.Add(lnDetalleCotizacion)
                        Next

                        ' Only a generic text is logged here. The cause is left in _MsgError by
                        ' Construir_EMail or by the builders it calls.
                        If Not Construir_EMail() Then
                            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, "Enviar Email", "EnviarCotizacion")
                            Return False
                        End If
                    End If
                End If
                Return True
            End If
            ' The code falls through to here only when _Data is Nothing, because every other path
            ' has already returned or thrown.
            _MsgError = "No hay valores"
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds quote lines from prefactura lines. Article data comes from Articulo, stock from
    ''' Articulo_x_Bodega at pPedidoWeb's branch, and price from the Articulo_x_Proveedor_Agencia
    ''' row for the given client (the supplier, Prov_Id), agency and article.
    ''' </summary>
    Private Function Llenar_Detalle_Cotizacion(ByRef pDetalle As DataTable, pCotizacion_Telefonos As DataTable, _
                                               pImpuestos As DataTable, pPedidoWeb As WELVAVEX.Catalogos.TArchivo, _
                                               pPrefactura_Id As Integer, pCotizacion_Cliente As Integer, _
                                               pAgenciaCotizacion_Cliente As Integer) As Boolean
        ' pDetalle must already have all the columns written below. Rows are appended in
        ' prefactura order, and the six running totals are rebuilt from zero on each successful
        ' open of the prefactura query.
        Try
            Dim _SQL As TQuery
            Dim SQLAux As TQuery
            ' SQLAux reads all prefactura lines once. _SQL is rebuilt and reopened for every line
            ' to fetch that article's price row.
            _SQL = New TQuery(_Transaccion.Conexion)
            SQLAux = New TQuery(_Transaccion.Conexion)



            SQLAux.Selected(New TField("A", "Articulo_Id"))
            SQLAux.Selected(New TField("B", "Articulo_Codigo_Principal"))
            SQLAux.Selected(New TField("B", "Articulo_Nombre"))
            SQLAux.Selected(New TField("A", "Detalle_Cantidad"))
            SQLAux.Selected(New TField("B", "Articulo_Factor_Unidades"))
            SQLAux.Selected(New TField("B", "Articulo_Factor_Unitario"))
            SQLAux.Selected(New TField("A", "Detalle_Costo_Unitario"))
            SQLAux.Selected(New TField("A", "Detalle_Cotizacion_Telefono_Porc"))
            SQLAux.Selected(New TField("A", "Detalle_Cotizacion_Telefono_Monto"))
            SQLAux.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            SQLAux.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            SQLAux.Selected(New TField("C", "AxB_Existencia"))

            ' Three tables are listed in FROM and joined through the WHERE below. A prefactura
            ' line is returned only when its article exists in Articulo and has an
            ' Articulo_x_Bodega row at the order's branch.
            SQLAux.From(New TFrom("PV_Prefactura_Detalle", "A"))
            SQLAux.From(New TFrom("Articulo", "B"))
            SQLAux.From(New TFrom("Articulo_x_Bodega", "C"))
            SQLAux.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pPedidoWeb.Col.Emp_Id))
            SQLAux.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            SQLAux.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))

            SQLAux.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQLAux.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            SQLAux.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQLAux.Where(New TField("C", "CC_id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            ' Stock is read for pPedidoWeb's branch, not for the Suc_Id held in _Cols.
            SQLAux.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pPedidoWeb.Col.Suc_Id))
            SQLAux.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim Linea As Integer = 1
            If SQLAux.Open Then
                Dim LnDetalleCotizacion As DataRow = Nothing
                _Cotizacion_Precio_total = 0
                _Cotizacion_Telefono = 0
                _Impuesto = 0
                _Cotizacion_Direccion = 0
                _Costo_Neto = 0
                _Monto_Bonificacion = 0
                For Each lnPrefactura As DataRow In SQLAux.Data.Rows


                    ' Emp_Id for the price lookup and the new line comes from the pPedidoWeb
                    ' record, while CC_id comes from _Cols.
                    Dim Col = pPedidoWeb.Col


                    ' Computes (AxPA_Costo - AxPA_Impuesto_Especifico) / 100 in SQL. A cost of 250
                    ' with a specific tax of 50 gives 2.
                    Dim fAxP_Costo_sin_IESPyS_sin_IVA = New TExpOperation(New TExpOperation(New TField("AxPA_Costo"), OperacionExp.Resta, New TField("AxPA_Impuesto_Especifico")), OperacionExp.Div, New TValue(100))

                    '_Costo
                    Dim fAxP_Monto_Estiba = New TExpOperation(New TField("AxPA_Monto_Estiba"), OperacionExp.Suma, fAxP_Costo_sin_IESPyS_sin_IVA, "Detalle_Cotizacion_Direccion")

                    ' Three values are selected: the raw cost, the bonus amount and the computed
                    ' Detalle_Cotizacion_Direccion. With AxPA_Monto_Estiba 5, cost 250 and
                    ' specific tax 50, that column is 5 + 2 = 7.
                    _SQL.Selected(New TField("AxPA_Costo"))
                    _SQL.Selected(New TField("AxPA_Bonificacion_Monto"))
                    _SQL.Selected(fAxP_Monto_Estiba)

                    ' The price row is looked up by company, by supplier (Prov_Id, compared with
                    ' pCotizacion_Cliente), by agency and by the current prefactura line's
                    ' article.
                    _SQL.From(New TFrom("Articulo_x_Proveedor_Agencia", True))
                    _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
                    _SQL.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pCotizacion_Cliente))
                    _SQL.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgenciaCotizacion_Cliente))
                    _SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(lnPrefactura("Articulo_Id")))

                    If _SQL.Open Then
                        ' No new line is built when the article has no price row for this client
                        ' and agency.
                        If _SQL.RowCount > 0 Then
                            LnDetalleCotizacion = pDetalle.NewRow

                            LnDetalleCotizacion("Emp_Id") = Col.Emp_Id
                            LnDetalleCotizacion("CC_id") = _Cols.CC_Id
                            ' Cotizacion_Id is set to 0 here. Insertar_Detalle takes the quote
                            ' number from _Cols and never reads this column.
                            LnDetalleCotizacion("Cotizacion_Id") = 0
                            LnDetalleCotizacion("Detalle_Id") = Linea
                            LnDetalleCotizacion("Articulo_Id") = lnPrefactura("Articulo_Id")
                            LnDetalleCotizacion("Articulo_Codigo_Principal") = lnPrefactura("Articulo_Codigo_Principal")
                            LnDetalleCotizacion("Articulo_Nombre") = lnPrefactura("Articulo_Nombre")
                            ' Transit is set to 1, and the cancelled, received, suggested, bonus
                            ' and prompt-payment fields below start at 0 for every line built
                            ' here.
                            LnDetalleCotizacion("Detalle_Transito") = 1
                            ' Detalle_Fecha holds the local date and time of the build.
                            LnDetalleCotizacion("Detalle_Fecha") = Now()
                            ' Bulto and Cantidad both take the prefactura quantity. The packing
                            ' factor starts as Articulo_Factor_Unidades, and
                            ' Calcular_Totales_Cotizacion later replaces it with quantity divided
                            ' by Detalle_Factor_Unitario.
                            LnDetalleCotizacion("Detalle_Bulto") = lnPrefactura("Detalle_Cantidad")
                            LnDetalleCotizacion("Detalle_Factor_Empaque") = lnPrefactura("Articulo_Factor_Unidades")
                            LnDetalleCotizacion("Detalle_Empaques") = 0
                            LnDetalleCotizacion("Detalle_Cantidad") = lnPrefactura("Detalle_Cantidad")
                            LnDetalleCotizacion("Detalle_Cancelado") = 0
                            LnDetalleCotizacion("Detalle_Recibido") = 0
                            LnDetalleCotizacion("Detalle_Sugerido") = 0
                            LnDetalleCotizacion("Detalle_Bonifica") = 0
                            LnDetalleCotizacion("Detalle_Factor_Unitario") = lnPrefactura("Articulo_Factor_Unitario")
                            ' The line price is the supplier-agency cost, not the prefactura's
                            ' Detalle_Costo_Unitario. The unit cost feeds only the provisional
                            ' Detalle_Costo_Neto below.
                            LnDetalleCotizacion("Detalle_Cotizacion_Precio_total") = _SQL.Data.Rows(0).Item("AxPA_Costo")
                            LnDetalleCotizacion("Detalle_Porc_Cotizacion_Telefono") = lnPrefactura("Detalle_Cotizacion_Telefono_Porc")
                            LnDetalleCotizacion("Detalle_Cotizacion_Telefono") = lnPrefactura("Detalle_Cotizacion_Telefono_Monto")
                            LnDetalleCotizacion("Detalle_Porc_ProntoPago") = 0
                            LnDetalleCotizacion("Detalle_ProntoPago") = 0
                            ' Costo_Neto, Cotizacion_Telefono, Impuesto and the subtotals set here
                            ' are computed again by Calcular_Totales_Cotizacion. Only the columns
                            ' it does not touch keep the values written in this block.
                            LnDetalleCotizacion("Detalle_Costo_Neto") = lnPrefactura("Detalle_Costo_Unitario") - lnPrefactura("Detalle_Cotizacion_Telefono_Monto")
                            LnDetalleCotizacion("Detalle_Porc_Impuesto") = lnPrefactura("Detalle_Impuesto_Porc")
                            LnDetalleCotizacion("Detalle_Impuesto") = lnPrefactura("Detalle_Impuesto_Monto")


                            LnDetalleCotizacion("Detalle_Cotizacion_Direccion") = _SQL.Data.Rows(0).Item("Detalle_Cotizacion_Direccion")
                            LnDetalleCotizacion("Detalle_Bonificacion_Monto") = _SQL.Data.Rows(0).Item("AxPA_Bonificacion_Monto")
                            ' For example, a price of 10 times a quantity of 3 gives a gross
                            ' subtotal of 30.
                            LnDetalleCotizacion("Detalle_SubTotal_Bruto") = LnDetalleCotizacion("Detalle_Cotizacion_Precio_total") * LnDetalleCotizacion("Detalle_Cantidad")
                            LnDetalleCotizacion("Detalle_SubTotal_Neto") = LnDetalleCotizacion("Detalle_Costo_Neto") * LnDetalleCotizacion("Detalle_Cantidad")
                            ' This provisional total adds the per-unit tax times quantity to the
                            ' net subtotal. Calcular_Totales_Cotizacion later sets Total to
                            ' Costo_Neto times quantity, and its Costo_Neto already includes the
                            ' tax.
                            LnDetalleCotizacion("Detalle_Total") = LnDetalleCotizacion("Detalle_SubTotal_Neto") + (LnDetalleCotizacion("Detalle_Impuesto") * LnDetalleCotizacion("Detalle_Cantidad"))
                            LnDetalleCotizacion("Detalle_Cotizacion_Cliente") = "AP"
                            LnDetalleCotizacion("Detalle_Pedido_Esp") = 0 '-- Si es un pedido especial= 1 , significa que el articulo se trae especialmente a traves de una sucursal que lo tenga
                            ' Stock comes from the Articulo_x_Bodega row that SQLAux joined for
                            ' this article and branch.
                            LnDetalleCotizacion("Detalle_Existencia") = lnPrefactura("AxB_Existencia")

                        End If
                    End If
                    ' One TQuery is reused for every article. Clearing it keeps the next article's
                    ' select, from and where clauses from stacking on this one.
                    _SQL.Clear()
                    ' Setting Col to Nothing clears only the local reference. pPedidoWeb.Col
                    ' itself is unchanged, and Col is assigned again at the top of the next pass.
                    Col = Nothing
                    ' The row is added before the totals are computed. Calcular_Totales_Cotizacion
                    ' then edits it in place inside pDetalle.
                    pDetalle.Rows.Add(LnDetalleCotizacion)

                    'Llenar detalle para HTML de Prefatura-Cotizacion
                    Calcular_Totales_Cotizacion(LnDetalleCotizacion)

                    ' Linea counts prefactura rows, so Detalle_Id follows their order starting at
                    ' 1.
                    Linea += 1
                Next

                Return True
            Else
                ' A failed prefactura query sets _MsgError but, unlike the Catch, does not log
                ' through Save_Msg.
                _MsgError = SQLAux.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the derived columns of one quote line and adds it to the running totals that
    ''' Llenar_Detalle_Cotizacion resets. Example: price 100, Porc_Cotizacion_Telefono 10,
    ''' Porc_Impuesto 15, Cotizacion_Direccion 7, quantity 4, Factor_Unitario 2 gives Telefono 10,
    ''' Impuesto (100 - 10) * 15 / 100 = 13.5, Costo_Neto 100 - 10 + 13.5 + 7 = 110.5,
    ''' SubTotal_Bruto 400, SubTotal_Neto 442, Total 442 and Factor_Empaque 2.
    ''' </summary>
    Private Sub Calcular_Totales_Cotizacion(ByVal pLinea As DataRow)
        ' The discount is a percentage of the line price, and tax is a percentage of price minus
        ' discount. Price 50 with 20 percent discount and 10 percent tax gives a discount of 10
        ' and a tax of 4.
        Dim LnCotizacion_Telefono As Double = (pLinea("Detalle_Cotizacion_Precio_total") * pLinea("Detalle_Porc_Cotizacion_Telefono")) / 100
        Dim LnImpuesto As Double = ((pLinea("Detalle_Cotizacion_Precio_total") - LnCotizacion_Telefono) * pLinea("Detalle_Porc_Impuesto")) / 100

        ' The packing factor is quantity divided by the unit factor, so quantity 12 with factor 4
        ' gives 3. It overwrites the Articulo_Factor_Unidades value set when the row was built.
        pLinea("Detalle_Factor_Empaque") = CDbl(pLinea("Detalle_Cantidad") / pLinea("Detalle_Factor_Unitario"))
        pLinea("Detalle_Cotizacion_Telefono") = LnCotizacion_Telefono
        pLinea("Detalle_Impuesto") = LnImpuesto
        ' This must stay after the two assignments above, because it reads the Telefono and
        ' Impuesto values they just stored in the row.
        pLinea("Detalle_Costo_Neto") = pLinea("Detalle_Cotizacion_Precio_total") - pLinea("Detalle_Cotizacion_Telefono") + pLinea("Detalle_Impuesto") + pLinea("Detalle_Cotizacion_Direccion")
        ' SubTotal_Bruto uses the price before discount, tax and Direccion. SubTotal_Neto and
        ' Total both use Costo_Neto, so those two come out equal.
        pLinea("Detalle_SubTotal_Bruto") = pLinea("Detalle_Cotizacion_Precio_total") * pLinea("Detalle_Cantidad")
        pLinea("Detalle_SubTotal_Neto") = pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")
        pLinea("Detalle_Total") = pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")

        ' Every running total is weighted by quantity. With the numbers above, the totals grow by
        ' 400, 40, 54, 28 and 442, and bonus grows by Bonificacion_Monto * 4.
        _Cotizacion_Precio_total += pLinea("Detalle_Cotizacion_Precio_total") * pLinea("Detalle_Cantidad")
        _Cotizacion_Telefono += LnCotizacion_Telefono * pLinea("Detalle_Cantidad")
        _Impuesto += LnImpuesto * pLinea("Detalle_Cantidad")
        _Cotizacion_Direccion += pLinea("Detalle_Cotizacion_Direccion") * pLinea("Detalle_Cantidad")
        _Costo_Neto += pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")
        ' Detalle_Bonificacion_Monto enters no line value computed here. It affects only
        ' _Monto_Bonificacion.
        _Monto_Bonificacion += pLinea("Detalle_Bonificacion_Monto") * pLinea("Detalle_Cantidad")
    End Sub

    'Emails
    Private Function ConstruirTablaDetalle() As DataTable
        ' Builds the nine-column mail table. The copy loop in EnviarCotizacion and the builders'
        ' detail sections both rely on these column names, so renaming one here means renaming it
        ' in both places.
        Dim Tabla As New DataTable("Detalle")
        For Each Columna As String In New String() {"Articulo", "Articulo_Nombre", "Cantidad", "Bonificacion", "CostoBruto", "Cotizacion_Telefono", "Impuesto", "CostoNeto", "Pedido_Esp"}
            ' The columns are typed Object, so each cell keeps the type of the loaded value. The
            ' builders convert it with CDbl or string coercion when they insert it.
            Tabla.Columns.Add(Columna, GetType(Object))
        Next
        Return Tabla
    End Function
    ''' <summary>
    ''' The body is the section 1 to 3 template followed by the special-order sections. A builder
    ''' that fails returns an empty string, so the concatenation still goes ahead.
    ''' </summary>
    Private Function Construir_EMail() As Boolean
        Try
            'Cargar el HTML de cada seccion y viene de la tabla EsquemaEmail 
            Dim EmailLlenoCot As String = ConstruirHTML3(_DtDetalle)
            EmailLlenoCot = EmailLlenoCot & ConstruirHTML_PedEsp(_DtDetalle)
            ' EnviarEmail's result is not read here, so this method returns True whenever no
            ' exception is thrown. A refused send shows only in _MsgError.
            EnviarEmail(EmailLlenoCot)

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renders the special-order part of the mail. The template rows above section 3 are repeated
    ''' once per distinct client, and section 5 is expanded into one line per article of that
    ''' client.
    ''' </summary>
    Private Function ConstruirHTML_PedEsp(pTabla As DataTable) As String
        Try
            Dim linea As String = ""
            Dim emailWork As String = ""

            Dim LnEtiquetas As String = ""

            Dim ClientesTemp As DataTable
            Dim Columnas(1) As String
            Dim SQL As TQuery = New TQuery(_Transaccion.Conexion)


            SQL.Selected(New TField("A", "Email_Seccion", "Seccion"))
            SQL.Selected(New TField("A", "Email_Html", "Html"))
            SQL.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            SQL.From(New TFrom("EsquemaEmail", "A"))
            ' Templates are chosen by the PEDIDO_COTIZACION type, the same type ConstruirHTML3
            ' reads.
            SQL.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(WELVAVEX.Comunicacion.TTipo_Email.PEDIDO_COTIZACION))
            ' Only sections above 3 are used here. ConstruirHTML3 reads every section but renders
            ' only 1, 2 and 3, so each builder covers its own range.
            SQL.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Mayor, New TValue(3))
            SQL.OrdenBy("A", "Email_Seccion")
            SQL.OrdenBy("A", "Email_Posicion")


            If SQL.Open Then
                If SQL.RowCount > 0 Then

                    Dim LnEmail As DataRow

                    Dim View As DataView
                    Dim Tabla As DataTable = Nothing
                    View = New DataView(Tabla)

                    'Con esto solo traigo un listado de clientes unicos
                    Columnas(0) = "Cliente_Id"
                    Columnas(1) = "Cliente_Nombre"
                    ' ToTable with distinct set to True gives one row per client, and sections 4
                    ' to 6 are repeated once for each client.
                    ClientesTemp = View.ToTable(True, Columnas)
                    For Each lnCliente As DataRow In ClientesTemp.Rows
                        ' For each client, the whole template list is walked again in section and
                        ' position order, so the client blocks follow one after another.
                        For Each lnEmail In SQL.Data.Rows
                            'Aquí da comienzo el ciclo de cada sección 
                            emailWork = lnEmail("Html")
                            Dim _Seccion As Integer = lnEmail("Seccion")
                            Select Case _Seccion
                                Case 4
                                    LnEtiquetas = lnEmail("Etiquetas")
                                    ' A section 4 row holds a single tag and is not split on "|".
                                    Select Case LnEtiquetas.ToUpper
                                        Case "[TITULO]"
                                            emailWork = emailWork.Replace(LnEtiquetas, "Pedido Especial")
                                        Case "[SUBTITULO]"
                                            ' The subtitle joins the client's id and name, so
                                            ' client 7 named Norte gives "Cliente: 7 - Norte".
                                            emailWork = emailWork.Replace(LnEtiquetas, "Cliente: " & lnCliente("Cliente_Id") & " - " & lnCliente("Cliente_Nombre"))
                                    End Select
                                    ' Only Chr(13) separates the rendered rows. In HTML that is
                                    ' whitespace, so the layout comes from the template markup
                                    ' itself.
                                    linea = linea & emailWork & Chr(13)
                                Case 5
                                    Dim LnDetallePedEsp As DataRow
                                    Dim line As String = ""

                                    ' The filter quotes the id as text, so client 7 gives
                                    ' Cliente_Id = '7'. Each pass replaces the previous client's
                                    ' filter on the shared view.
                                    View.RowFilter = "Cliente_Id = '" & lnCliente("Cliente_Id") & "'"
                                    ' ToTable copies the rows that pass the filter. Each copy
                                    ' fills one section 5 line with its article and quantity.
                                    Dim Tabla1 As DataTable = View.ToTable
                                    For Each LnDetallePedEsp In Tabla1.Rows
                                        line = emailWork
                                        line = line.Replace("[ARTICULO]", LnDetallePedEsp("Articulo"))
                                        line = line.Replace("[CANTIDAD]", LnDetallePedEsp("Cantidad"))
                                        linea = linea & line & Chr(13)
                                    Next
                                ' Section 6 is copied as stored, once per client, with no tag
                                ' replacement. Sections above 6 match no Case and add nothing.
                                Case 6
                                    linea = linea & emailWork & Chr(13)
                            End Select

                        Next
                    Next

                End If
                ' linea is empty when the template query found no rows, which is the same value
                ' returned on failure.
                Return linea

            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "EnviarEmail")
                _MsgError = SQL.MSG_Error
                Return ""
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sends the body as HTML from the branch address to the agency address, with _TituloHtml as
    ''' the subject. A send failure leaves the message in _MsgError.
    ''' </summary>
    Private Function EnviarEmail(ByVal pBody As String) As Boolean
        ' General parameters are loaded on every send and passed whole to the TEmail constructor.
        Dim ParamGeneral As Welvavex.Parametros.TParametrosGeneral = New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        ParamGeneral.Load()
        Dim Em = New WELVAVEX.Comunicacion.TEmail(ParamGeneral.Param)


        Dim Col = Em.Col
        Col.From = _SucEmail
        Col._To = _ProvAgenciaEmail
        ' With the Html format, the Chr(13)-joined template rows are sent as markup.
        Col.Format = EmailFormat.Html
        Col.Body = pBody
        Col.Subject = _TituloHtml

        If Not Em.Send() Then
            _MsgError = Em.MsgError
            Return False
        End If
    End Function
    ''' <summary>
    ''' Renders the quote template in section and position order. Section 1 holds header tags,
    ''' section 2 is repeated once per mail line and numbered from 1, and section 3 is copied
    ''' unchanged.
    ''' </summary>
    Private Function ConstruirHTML3(ByVal pTabla As DataTable) As String
        ' This is the builder Construir_EMail uses for the main body. pTabla is expected to be the
        ' nine-column mail table from ConstruirTablaDetalle.
        Try

            Dim linea As String = ""
            Dim emailWork As String = ""
            Dim LnEtiquetas As String = ""

            Dim SQL As TQuery = New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Email_Seccion", "Seccion"))
            SQL.Selected(New TField("A", "Email_Posicion", "Posicion"))
            SQL.Selected(New TField("A", "Email_Html", "Html"))
            SQL.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            SQL.From(New TFrom("EsquemaEmail", "A"))
            ' All sections of this type are read, including those above 3. Those match no Case
            ' below and add nothing.
            SQL.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(WELVAVEX.Comunicacion.TTipo_Email.PEDIDO_COTIZACION))
            SQL.OrdenBy("A", "Email_Seccion")
            SQL.OrdenBy("A", "Email_Posicion")

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    For Each lnEmail As DataRow In SQL.Data.Rows

                        ' emailWork starts again from the stored Html of each template row, so
                        ' replacements never carry over from one template row to the next.
                        emailWork = lnEmail("Html")

                        Dim _Seccion As Integer = lnEmail("Seccion")
                        Dim _Posicion As Integer = lnEmail("Posicion")

                        Select Case _Seccion

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Encabezado
                                ' A header row with an empty tag list is left as stored but is
                                ' still appended.
                                If lnEmail("Etiquetas") <> "" Then
                                    ' Ciclo Etiquetas
                                    'Grupo de etiquetas
                                    Dim ArrEtiquetas As String()
                                    Dim Etiquetas As String
                                    ' A tag list with no "|" splits into one element, so a single
                                    ' tag goes through the same loop.
                                    ArrEtiquetas = lnEmail("Etiquetas").ToString.Split("|")
                                    For Each Etiquetas In ArrEtiquetas
                                        LnEtiquetas = Etiquetas
                                        ' Tags are matched without regard to case, but Replace
                                        ' uses the tag exactly as stored. The tag in Etiquetas
                                        ' must therefore be spelled as it appears in the Html.
                                        Select Case LnEtiquetas.ToUpper
                                            Case "[TITULO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                            Case "[EMPRESA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _EmpresaNombre)

                                            Case "[NUMERO_COTIZACION]"
                                                ' The quote number here is the Integer taken from
                                                ' pParam.Id, converted to text by Replace's String
                                                ' parameter.
                                                emailWork = emailWork.Replace(LnEtiquetas, _DocumentoActual)
                                            Case "[TELEFONO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucTelefono)
                                            Case "[PROVEEDOR]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _ProveedorActual)

                                            Case "[LBL_COTIZACION]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Número de Cotizacion Local")
                                            Case "[LBL_PO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "P.O.")
                                            Case "[PO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _PO)
                                            Case "[LBL_TELEFONO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Teléfono")
                                            Case "[LBL_FECHA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Fecha")
                                            Case "[LBL_PROV]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Proveedor")
                                            Case "[LBL_AGENCIA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Agencia")
                                            Case "[AGENCIA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _AgenciaActual)
                                            Case "[EMAIL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Empresa_Email)
                                            Case "[LBL_DIRECCION]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Dirección")
                                            Case "[FECHA]"
                                                ' DateSerial gives today at midnight, and VB's
                                                ' string conversion of a midnight Date keeps only
                                                ' the date part.
                                                emailWork = emailWork.Replace(LnEtiquetas, DateSerial(Now.Year, Now.Month, Now.Day))
                                            Case "[LBL_CANTIDAD]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Cantidad")
                                            Case "[LBL_CODIGO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Código")
                                            Case "[LBL_NOMBRE]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Nombre")
                                            Case "[COTIZACION_USUARIOES]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Cotizacion_Usuario)
                                            Case "[CONTACTO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Contacto)
                                            Case "[LBL_DIR_ENVIO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Dirección Envío")
                                            Case "[DIR_ENVIO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Dir_Envio)

                                        End Select
                                    Next
                                End If
                                linea = linea & emailWork & Chr(13)
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Detalle
                                Dim LnDetalle As DataRow
                                ' If pTabla has no rows, this section adds nothing, not even an
                                ' empty row.
                                Dim line As String = emailWork
                                Dim _Numero As Integer = 1
                                For Each LnDetalle In pTabla.Rows
                                    ' Each detail row starts again from the template, so
                                    ' replacements from the previous row do not carry over.
                                    line = emailWork
                                    ' _Numero is declared inside the Case, so numbering restarts
                                    ' at 1 for every section 2 template row.
                                    line = line.Replace("[NUM]", _Numero)
                                    ' Quantities are shown with two decimals and group separators,
                                    ' so 1234.5 becomes "1,234.50" under the current culture.
                                    line = line.Replace("[CANTIDAD]", Format(CDbl(LnDetalle("Cantidad")), "###,##0.00"))
                                    line = line.Replace("[CODIGO]", LnDetalle("Articulo"))
                                    line = line.Replace("[NOMBRE]", LnDetalle("Articulo_Nombre"))
                                    _Numero += 1
                                    linea = linea & line & Chr(13)
                                Next
                            ' This builder fills no tags in the footer, unlike ConstruirHTML, so
                            ' footer rows go out exactly as stored.
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Pie
                                linea = linea & emailWork & Chr(13)

                        End Select
                    Next
                End If
                Return linea
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "EnviarEmail")
                _MsgError = SQL.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads templates of type 4 and skips section 4. In section 2, Email_Posicion chooses the
    ''' content: 1 writes two fixed instruction lines, 2 writes column labels, and 3 writes one row
    ''' per mail line.
    ''' </summary>
    Private Function ConstruirHTML2(ByVal pTabla As DataTable) As String
        ' This builder names template type 4 by a literal number rather than through TTipo_Email,
        ' and excludes only section 4. Any section above 4 matches no Case and adds nothing.
        Try

            Dim linea As String = ""
            Dim emailWork As String = ""
            Dim LnEtiquetas As String = ""

            Dim SQL As TQuery = New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Email_Seccion", "Seccion"))
            SQL.Selected(New TField("A", "Email_Posicion", "Posicion"))
            SQL.Selected(New TField("A", "Email_Html", "Html"))
            SQL.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            SQL.From(New TFrom("EsquemaEmail", "A"))
            SQL.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(4))
            SQL.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Diferente, New TValue(4))
            SQL.OrdenBy("A", "Email_Seccion")
            SQL.OrdenBy("A", "Email_Posicion")

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    For Each lnEmail As DataRow In SQL.Data.Rows

                        emailWork = lnEmail("Html")

                        Dim _Seccion As Integer = lnEmail("Seccion")
                        Dim _Posicion As Integer = lnEmail("Posicion")

                        Select Case _Seccion

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Encabezado
                                If lnEmail("Etiquetas") <> "" Then
                                    ' Ciclo Etiquetas
                                    'Grupo de etiquetas
                                    Dim ArrEtiquetas As String()
                                    Dim Etiquetas As String
                                    ArrEtiquetas = lnEmail("Etiquetas").ToString.Split("|")
                                    For Each Etiquetas In ArrEtiquetas
                                        LnEtiquetas = Etiquetas
                                        Select Case LnEtiquetas.ToUpper
                                            Case "[TITULO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                            Case "[EMPRESA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _EmpresaNombre)
                                            Case "[LBL_Cotizacion]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Número de Cotizacion Local")
                                            Case "[SLOGAN]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Empresa_Slogan)
                                            Case "[EMAIL]"
                                                ' [EMAIL] here is the agency address. ConstruirHTML3
                                                ' puts the company address and ConstruirHTML the
                                                ' branch address in the same tag.
                                                emailWork = emailWork.Replace(LnEtiquetas, _ProvAgenciaEmail)
                                            Case "[Cotizacion]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _DocumentoActual)

                                            Case "[LBL_PROVEEDOR]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Proveedor")
                                            Case "[PROVEEDOR]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _ProveedorActual)
                                            Case "[LBL_FECHA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Fecha")
                                            Case "[FECHA]"
                                                ' Unlike "[FECHA]" in ConstruirHTML3, this inserts
                                                ' the current date together with the time.
                                                emailWork = emailWork.Replace(LnEtiquetas, Now)

                                            Case "[LBL_Cotizacion_Telefono]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Cotizacion_Telefono")
                                            Case "[Cotizacion_Telefono]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _DescTotal)


                                            Case "[LBL_DIRECCION]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Dirección")
                                            Case "[DIRECCION]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucDireccion)

                                            Case "[LBL_ENVIO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Envio")

                                            Case "[ENVIO]"
                                                ' The shipping and instruction tags get fixed texts
                                                ' rather than values from the quote.
                                                emailWork = emailWork.Replace(LnEtiquetas, "Algún envio")
                                            Case "[INSTRUCCIONES]"
                                                emailWork = emailWork.Replace(LnEtiquetas, "Instrucciones para envío y entrega")
                                        End Select
                                    Next

                                End If

                                linea = linea & emailWork & Chr(13)
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Detalle
                                Dim line As String = emailWork
                                Select Case _Posicion
                                    Case WELVAVEX.Comunicacion.TPosicionEmail.Inst_Inicio
                                        line = line.Replace("[NUM_INS]", "1")
                                        line = line.Replace("[INSTRUCCION]", "INSTRUCCION NUMERO 1")
                                        linea = linea & line & Chr(13)

                                        ' line is reset to the template before the second
                                        ' instruction, so both instruction lines start from the
                                        ' unreplaced Html.
                                        line = emailWork
                                        line = line.Replace("[NUM_INS]", "2")
                                        line = line.Replace("[INSTRUCCION]", "INSTRUCCION NUMERO 2")
                                        linea = linea & line & Chr(13)
                                    Case WELVAVEX.Comunicacion.TPosicionEmail.Inicio
                                        line = line.Replace("[LBL_CANTIDAD]", "Cantidad")
                                        line = line.Replace("[LBL_CODIGO]", "Codigo")
                                        line = line.Replace("[LBL_NOMBRE]", "Nombre")
                                        linea = linea & line & Chr(13)
                                    ' This uses the same row loop as ConstruirHTML3's detail
                                    ' section, numbering mail lines from 1.
                                    Case WELVAVEX.Comunicacion.TPosicionEmail.Detalle
                                        Dim LnDetalle As DataRow
                                        Dim _Numero As Integer = 1
                                        For Each LnDetalle In pTabla.Rows
                                            line = emailWork
                                            line = line.Replace("[NUM]", _Numero)
                                            line = line.Replace("[CANTIDAD]", Format(CDbl(LnDetalle("Cantidad")), "###,##0.00"))
                                            line = line.Replace("[CODIGO]", LnDetalle("Articulo"))
                                            line = line.Replace("[NOMBRE]", LnDetalle("Articulo_Nombre"))
                                            _Numero += 1
                                            linea = linea & line & Chr(13)
                                        Next
                                End Select
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Pie
                                linea = linea & emailWork & Chr(13)

                        End Select
                    Next
                End If
                Return linea
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "EnviarEmail")
                _MsgError = SQL.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Renders section 1 header tags, section 2 one cost row per mail line, and section 3 totals.
    ''' Section 4 is left out.
    ''' </summary>
    Private Function ConstruirHTML(ByVal pTabla As DataTable) As String
        ' Renders the cost view of the mail. Header tags take branch data, section 2 gives one
        ' priced row per mail line, and the footer shows the totals EnviarCotizacion copied from
        ' the header.
        Try

            Dim linea As String = ""
            Dim emailWork As String = ""
            Dim LnEtiquetas As String = ""

            Dim SQL As TQuery = New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Email_Seccion", "Seccion"))
            SQL.Selected(New TField("A", "Email_Html", "Html"))
            SQL.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            SQL.From(New TFrom("EsquemaEmail", "A"))
            SQL.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(WELVAVEX.Comunicacion.TTipo_Email.PEDIDO_COTIZACION))
            SQL.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Diferente, New TValue(4))
            SQL.OrdenBy("A", "Email_Seccion")
            SQL.OrdenBy("A", "Email_Posicion")

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    For Each lnEmail As DataRow In SQL.Data.Rows
                        'Aquí da comienzo el ciclo de cada sección 
                        emailWork = lnEmail("Html")

                        Dim _Seccion As Integer = lnEmail("Seccion")

                        Select Case _Seccion

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Encabezado
                                If lnEmail("Etiquetas") <> "" Then
                                    ' Ciclo Etiquetas
                                    'Grupo de etiquetas
                                    If lnEmail("Etiquetas").ToString.IndexOf("|") > 0 Then
                                        Dim ArrEtiquetas As String()
                                        Dim Etiquetas As String

                                        ArrEtiquetas = lnEmail("Etiquetas").ToString.Split("|")
                                        For Each Etiquetas In ArrEtiquetas
                                            LnEtiquetas = Etiquetas
                                            Select Case LnEtiquetas.ToUpper
                                                Case "[TITULO]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                                Case "[EMPRESA]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _EmpresaNombre)
                                                Case "[SUCURSAL]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _SucursalActual)
                                                ' [SUBTITULO] gets the same fixed title as [TITULO].
                                                Case "[SUBTITULO]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                                Case "[NUMERO]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _DocumentoActual)
                                                Case "[DIRECCION]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _SucDireccion)
                                                Case "[TELEFONO]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _SucTelefono)
                                                Case "[EMAIL]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _SucEmail)
                                                Case "[FECHA]"
                                                    ' [FECHA] is today's date in the current culture's
                                                    ' short format, with no time.
                                                    emailWork = emailWork.Replace(LnEtiquetas, Now.ToShortDateString)
                                                Case "[PROVEEDOR]"
                                                    emailWork = emailWork.Replace(LnEtiquetas, _ProveedorActual)
                                            End Select


                                        Next
                                    Else
                                        LnEtiquetas = lnEmail("Etiquetas")
                                        'Una sola etiqueta
                                        Select Case LnEtiquetas.ToUpper
                                            Case "[TITULO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                            Case "[EMPRESA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _EmpresaNombre)
                                            Case "[SUCURSAL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucursalActual)
                                            Case "[SUBTITULO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _TituloHtml)
                                            Case "[NUMERO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _DocumentoActual)
                                            Case "[DIRECCION]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucDireccion)
                                            Case "[TELEFONO]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucTelefono)
                                            Case "[EMAIL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _SucEmail)
                                            Case "[FECHA]"
                                                emailWork = emailWork.Replace(LnEtiquetas, Now.ToShortDateString)
                                            Case "[PROVEEDOR]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _ProveedorActual)
                                        End Select
                                    End If
                                End If

                                linea = linea & emailWork & Chr(13)
                            ' The detail tags here are mixed case and are matched by Replace
                            ' exactly. A template must spell [Articulo] or [CostoBruto] with the
                            ' same capitals.
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Detalle
                                Dim LnDetalle As DataRow
                                Dim line As String = ""
                                For Each LnDetalle In pTabla.Rows
                                    line = emailWork
                                    line = line.Replace("[Articulo]", LnDetalle("Articulo"))
                                    line = line.Replace("[Cantidad]", LnDetalle("Cantidad"))
                                    line = line.Replace("[Bonificacion]", LnDetalle("Bonificacion"))
                                    line = line.Replace("[Especial]", LnDetalle("Pedido_Esp"))
                                    ' Costs are formatted to two decimals, while article,
                                    ' quantity, bonus and special flag are inserted as they are
                                    ' stored.
                                    line = line.Replace("[CostoBruto]", Format(CDbl(LnDetalle("CostoBruto")), "###,##0.00"))
                                    line = line.Replace("[Cotizacion_Telefono]", Format(CDbl(LnDetalle("Cotizacion_Telefono")), "###,##0.00"))
                                    line = line.Replace("[Impuesto]", Format(CDbl(LnDetalle("Impuesto")), "###,##0.00"))
                                    line = line.Replace("[CostoNeto]", Format(CDbl(LnDetalle("CostoNeto")), "###,##0.00"))
                                    linea = linea & line & Chr(13)
                                Next
                            Case WELVAVEX.Comunicacion.TSeccion_Email.Pie
                                ' The footer uses the same bar test as the header, and the split
                                ' branch formats the totals to two decimals.
                                If lnEmail("Etiquetas").ToString.IndexOf("|") > 0 Then
                                    Dim ArrEtiquetas As String()
                                    Dim Etiquetas As String
                                    ArrEtiquetas = lnEmail("Etiquetas").ToString.Split("|")
                                    For Each Etiquetas In ArrEtiquetas
                                        LnEtiquetas = Etiquetas
                                        Select Case LnEtiquetas.ToUpper
                                            Case "[Cotizacion_Usuario]"
                                                emailWork = emailWork.Replace(LnEtiquetas, _Cotizacion_Usuario)
                                            Case "[SUBTOTAL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, Format(_CBTotal, "###,##0.00"))
                                            Case "[DESCTOTAL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, Format(_DescTotal, "###,##0.00"))
                                            Case "[IMPUESTOTOTAL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, Format(_ImpuestoTotal, "###,##0.00"))
                                            Case "[TOTAL]"
                                                emailWork = emailWork.Replace(LnEtiquetas, Format(_CNTotal, "###,##0.00"))
                                        End Select
                                    Next
                                Else
                                    LnEtiquetas = lnEmail("Etiquetas")
                                    'Una sola etiqueta
                                    Select Case LnEtiquetas
                                        Case "[Cotizacion_Usuario]"
                                            emailWork = emailWork.Replace(LnEtiquetas, _Cotizacion_Usuario)
                                        Case "[SUBTOTAL]"
                                            emailWork = emailWork.Replace(LnEtiquetas, _CBTotal)
                                        Case "[DESCTOTAL]"
                                            emailWork = emailWork.Replace(LnEtiquetas, _DescTotal)
                                        Case "[IMPUESTOTOTAL]"
                                            emailWork = emailWork.Replace(LnEtiquetas, _ImpuestoTotal)
                                        Case "[TOTAL]"
                                            emailWork = emailWork.Replace(LnEtiquetas, _CNTotal)
                                    End Select
                                End If

                                linea = linea & emailWork & Chr(13)

                        End Select
                    Next
                End If
                Return linea
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "EnviarEmail")
                _MsgError = SQL.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    'Traer ultimas lineas de Detalle para tener el HTML
    Private Function LlenarDetalleCotizacion() As Boolean
        Try
            ' Loads the lines of the quote keyed in _Cols, together with article data and
            ' supplier-agency data, and adds them to _Data as Detalle for EnviarCotizacion.
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "CC_id"))
            SQL.Selected(New TField("A", "Cotizacion_Id"))
            SQL.Selected(New TField("A", "Detalle_Id"))
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.Selected(New TField("B", "Articulo_Codigo_Principal"))
            SQL.Selected(New TField("B", "Articulo_Nombre"))
            SQL.Selected(New TField("A", "Detalle_Transito"))
            SQL.Selected(New TField("A", "Detalle_Fecha"))
            SQL.Selected(New TField("A", "Detalle_Bulto"))
            SQL.Selected(New TField("A", "Detalle_Factor_Empaque"))
            SQL.Selected(New TField("A", "Detalle_Cantidad"))
            SQL.Selected(New TField("A", "Detalle_Cancelado"))
            SQL.Selected(New TField("A", "Detalle_Recibido"))
            SQL.Selected(New TField("A", "Detalle_Sugerido"))
            SQL.Selected(New TField("A", "Detalle_Bonifica"))
            SQL.Selected(New TField("A", "Detalle_Factor_Unitario"))
            SQL.Selected(New TField("A", "Detalle_Cotizacion_Precio_total"))
            SQL.Selected(New TField("A", "Detalle_Porc_Cotizacion_Telefono"))
            SQL.Selected(New TField("A", "Detalle_Cotizacion_Telefono"))
            SQL.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
            SQL.Selected(New TField("A", "Detalle_ProntoPago"))
            SQL.Selected(New TField("A", "Detalle_Costo_Neto"))
            SQL.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            SQL.Selected(New TField("A", "Detalle_Impuesto"))
            SQL.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            SQL.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            SQL.Selected(New TField("A", "Detalle_Cotizacion_Direccion"))
            SQL.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            SQL.Selected(New TField("A", "Detalle_Total"))

            SQL.Selected(New TField("A", "Detalle_Cotizacion_Cliente"))
            SQL.Selected(New TField("A", "Detalle_Pedido_Esp"))
            SQL.Selected(New TField("A", "Detalle_Existencia"))

            ' AxPA_Impuesto_Especifico and AxPA_Monto_Estiba come from the
            ' Articulo_X_Proveedor_Agencia row joined below, and Articulo_Decimales comes from
            ' Articulo_Info.
            SQL.Selected(New TField("C", "AxPA_Impuesto_Especifico"))
            SQL.Selected(New TField("C", "AxPA_Monto_Estiba"))

            SQL.Selected(New TField("B", "Articulo_Decimales"))
            SQL.Selected(New TField("A", "Temporada_Cantidad"))

            ' The three tables are joined through the WHERE. A line is returned only when its
            ' article has an Articulo_Info row and a price row for the header's agency and
            ' Cotizacion_Cliente; other lines do not appear in Detalle.
            SQL.From(New TFrom("Exp_Cotizacion_Detalle", "A"))
            SQL.From(New TFrom("Articulo_Info", "B"))
            SQL.From(New TFrom("Articulo_X_Proveedor_Agencia", "C"))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            SQL.Where(New TField("A", "Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))

            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            SQL.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' This reads from Encabezado row 0, so the header must be loaded before this method
            ' runs.
            SQL.Where(New TField("C", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id")))
            ' The header's Cotizacion_Cliente is compared with Prov_Id, the same pairing
            ' Llenar_Detalle_Cotizacion uses for its price lookup.
            SQL.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Encabezado").Rows(0).Item("Cotizacion_Cliente")))

            If SQL.Open Then
                ' The name Detalle is what EnviarCotizacion looks up. ListKey calls Clear before
                ' loading, so that name is free when this runs.
                SQL.Data.TableName = "Detalle"
                _Data.Tables.Add(SQL.Data)
                Return True
            Else
                ' This failure path logs the error but leaves _MsgError as it was.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "LlenarDetalleCotizacion")
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The quote number is always generated here and never taken from the row.
    ''' Cotizacion_Fec_actualizacion is always set to the current time, while Cotizacion_Fec_ingreso
    ''' is taken from the row.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim MonedaCambio As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
            Dim _SQL As New TInsert(_Transaccion.Conexion)
            ' Header row 0 is the only header row read, so any further rows in Encabezado are not
            ' inserted.
            Dim LnEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' The keys copied into _Cols here are the ones Insertar_Detalle writes on every line
            ' and the ones the caller sees after Insert.
            _Cols.Emp_Id = LnEncabezado("Emp_Id")
            _Cols.CC_Id = LnEncabezado("CC_id")
            _Cols.Suc_Id = LnEncabezado("Suc_Id")
            ' This must come after Emp_Id and CC_Id are set, because GetNext_Identity filters on
            ' those two _Cols values.
            _Cols.Cotizacion_Id = GetNext_Identity()

            _SQL.Table = "Exp_Cotizacion_Encabezado"
            ' Emp_Id, CC_id and Suc_Id come from the row and Cotizacion_Id comes from _Cols. The
            ' row's own Cotizacion_Id column is neither read nor updated.
            _SQL.Into("Emp_Id", New TValue(LnEncabezado("Emp_Id")))
            _SQL.Into("CC_id", New TValue(LnEncabezado("CC_id")))
            _SQL.Into("Cotizacion_Id", New TValue(_Cols.Cotizacion_Id))
            _SQL.Into("Suc_Id", New TValue(LnEncabezado("Suc_Id")))
            _SQL.Into("Cotizacion_Precio_total", New TValue(LnEncabezado("Cotizacion_Precio_total")))
            _SQL.Into("Cotizacion_Cliente", New TValue(LnEncabezado("Cotizacion_Cliente")))
            _SQL.Into("Cotizacion_Contacto", New TValue(LnEncabezado("Cotizacion_Contacto")))
            _SQL.Into("Cotizacion_Direccion", New TValue(LnEncabezado("Cotizacion_Direccion")))
            _SQL.Into("Cotizacion_Email", New TValue(LnEncabezado("Cotizacion_Email")))
            _SQL.Into("Cotizacion_Telefono", New TValue(LnEncabezado("Cotizacion_Telefono")))
            _SQL.Into("Cotizacion_Usuario", New TValue(LnEncabezado("Cotizacion_Usuario")))
            _SQL.Into("Cotizacion_Fec_ingreso", New TValue(LnEncabezado("Cotizacion_Fec_ingreso")))
            _SQL.Into("Agencia_Id", New TValue(LnEncabezado("Agencia_Id")))
            _SQL.Into("Cotizacion_Fec_actualizacion", New TValue(Now))

            If _SQL.Execute() Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "Insertar_Encabezado")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only rows with Cotizacion_cantidad &gt; 0 are written, and Detalle_Id counts only the
    ''' written rows. Quantities 2, 0, 5 give Detalle_Id 1 and 2.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            ' One TInsert is created for all lines and filled again for each row that qualifies.
            Dim _SQL As New TInsert(_Transaccion.Conexion)
            Dim LnDetalle As DataRow
            ' Linea advances only after a successful write, so Detalle_Id has no gaps among the
            ' written lines.
            Dim Linea As Integer = 1

            ' The caller's Detalle rows must carry Articulo_Id, Cotizacion_cantidad and
            ' Cotizacion_Precio. These differ from the Detalle_ column names ListKey loads, so a
            ' table from ListKey needs those columns before Modify can use it.
            For Each LnDetalle In _Data.Tables("Detalle").Rows
                If LnDetalle("Cotizacion_cantidad") > 0 Then
                    _SQL.Table = "Exp_Cotizacion_Detalle"
                    _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    _SQL.Into("CC_id", New TValue(_Cols.CC_Id))
                    _SQL.Into("Cotizacion_Id", New TValue(_Cols.Cotizacion_Id))
                    _SQL.Into("Detalle_Id", New TValue(Linea))
                    _SQL.Into("Articulo_Id", New TValue(LnDetalle("Articulo_Id")))
                    _SQL.Into("Detalle_Cantidad", New TValue(LnDetalle("Cotizacion_cantidad")))
                    ' The price is stored in Detalle_Cotizacion_Precio_total. This insert writes
                    ' no tax, discount or subtotal column.
                    _SQL.Into("Detalle_Cotizacion_Precio_total", New TValue(LnDetalle("Cotizacion_Precio")))

                    If _SQL.Execute() Then
                        ' One TInsert is reused for every row, and clearing it after each execute
                        ' keeps the Into lists from piling up across rows.
                        _SQL.Clear()
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "Insertar_Detalle")
                        _MsgError = _SQL.MSG_Error
                        ' Rows inserted before the failing one stay in the open transaction until
                        ' the caller rolls back.
                        Return False
                    End If
                    Linea += 1
                End If
            Next

            ' An empty Detalle table writes nothing and still returns True, so a header can be
            ' saved with no lines.
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The key columns are used only in the WHERE, never in the SET, so an update cannot move a
    ''' quote to a different key.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            ' Row 0 must carry the existing Cotizacion_Id. This update and the line replacement
            ' both target whatever quote number that row holds.
            Dim LnEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = LnEncabezado("Emp_Id")
            _Cols.CC_Id = LnEncabezado("CC_id")
            _Cols.Suc_Id = LnEncabezado("Suc_Id")
            _Cols.Cotizacion_Id = LnEncabezado("Cotizacion_Id")

            Dim _SQL As New TUpdate(_Transaccion.Conexion)
            _SQL.Table = "Exp_Cotizacion_Encabezado"
            ' Ten columns are set. Cotizacion_Fec_actualizacion, which Insertar_Encabezado stamps,
            ' is not touched on update.
            _SQL.SetValue("Suc_Id", New TValue(LnEncabezado("Suc_Id")))
            _SQL.SetValue("Cotizacion_Email", New TValue(LnEncabezado("Cotizacion_Email")))
            _SQL.SetValue("Cotizacion_Usuario", New TValue(LnEncabezado("Cotizacion_Usuario")))
            _SQL.SetValue("Cotizacion_Precio_total", New TValue(LnEncabezado("Cotizacion_Precio_total")))
            _SQL.SetValue("Cotizacion_Telefono", New TValue(LnEncabezado("Cotizacion_Telefono")))
            _SQL.SetValue("Cotizacion_Direccion", New TValue(LnEncabezado("Cotizacion_Direccion")))
            _SQL.SetValue("Cotizacion_Cliente", New TValue(LnEncabezado("Cotizacion_Cliente")))
            _SQL.SetValue("Cotizacion_Contacto", New TValue(LnEncabezado("Cotizacion_Contacto")))
            _SQL.SetValue("Cotizacion_Fec_ingreso", New TValue(LnEncabezado("Cotizacion_Fec_ingreso")))
            _SQL.SetValue("Agencia_Id", New TValue(LnEncabezado("Agencia_Id")))
            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _SQL.Where(New TField("Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))

            If _SQL.Execute() Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "Modificar_Encabezado")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lines are never updated in place. They are deleted by key and inserted again, so Detalle_Id
    ''' is renumbered from 1 on every save and lines with quantity 0 disappear.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If Borrar_Detalle() Then
                ' Insertar_Detalle uses the same _Cols keys as the delete, and its result becomes
                ' this method's result.
                Return Insertar_Detalle()
            Else
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function Borrar_Detalle() As Boolean
        Try
            ' Deletes all lines of the quote named by the three _Cols keys. Both Remove and the
            ' delete-and-reinsert in Modificar_Detalle rely on it.
            Dim _SQL As New TDelete(_Transaccion.Conexion)
            _SQL.Table = "Exp_Cotizacion_Detalle"
            _SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _SQL.Where(New TField("Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cotizacion_Id))

            If _SQL.Execute() Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SQL.MSG_Error, "Borrar_Detalle")
                _MsgError = _SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies header row 0 of _Data.Tables(0) into _Cols, so the header must be the first table in
    ''' _Data.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so any field not copied below starts from its reset value rather
        ' than from an earlier quote's.
        _Cols.Initialize()
        Dim LnRegistro As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = LnRegistro("Emp_Id")
        _Cols.CC_Id = LnRegistro("CC_id")
        _Cols.Cotizacion_Id = LnRegistro("Cotizacion_Id")
        _Cols.Suc_Id = LnRegistro("Suc_Id")
        _Cols.Cotizacion_Cliente = LnRegistro("Cotizacion_Cliente")
        _Cols.Cotizacion_Email = LnRegistro("Cotizacion_Email")
        _Cols.Cotizacion_Usuario = LnRegistro("Cotizacion_Usuario")
        _Cols.Cotizacion_Precio_total = LnRegistro("Cotizacion_Precio_total")
        _Cols.Cotizacion_Telefono = LnRegistro("Cotizacion_Telefono")
        _Cols.Cotizacion_Direccion = LnRegistro("Cotizacion_Direccion")
        _Cols.Cotizacion_Cliente = LnRegistro("Cotizacion_Cliente")
        _Cols.Cotizacion_Contacto = LnRegistro("Cotizacion_Contacto")
        _Cols.Cotizacion_Fec_ingreso = LnRegistro("Cotizacion_Fec_ingreso")
        ' Releasing the local row reference has no effect on _Data.
        LnRegistro = Nothing
    End Sub
    ''' <summary>
    ''' The next quote number is MAX(Cotizacion_Id) + 1 within one Emp_Id and CC_id, so each company
    ''' and CC_id pair has its own sequence. With a current maximum of 41 the result is 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' During Insert, this MAX query runs on the transaction's connection before the new header
        ' is written.
        Dim _SQL As New TQuery(_Transaccion.Conexion)
        _SQL.Selected(New TMax(New TField("A", "Cotizacion_Id"), "Maximo"))
        _SQL.From(New TFrom("Exp_Cotizacion_Encabezado", "A"))
        _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _SQL.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))

        If _SQL.Open Then
            ' With no quotes yet for the pair, MAX returns NULL, so numbering starts at 1.
            If IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query throws instead of returning a number. Insertar_Encabezado's Catch
            ' logs it and returns False, so Insert rolls back.
            Throw New Exception(_SQL.MSG_Error)
        End If
    End Function
End Class
