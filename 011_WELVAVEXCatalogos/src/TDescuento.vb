' Manages sale discounts for one company (Emp_Id): the parent row in Descuento_Venta and its child
' rows. The children are branch rows, detail rows in a table chosen by Tipo_Id (0 article, 1
' category, 2 department, 3 provider, 6 card) and customer rows. The current record lives in
' _Cols, while _Data both receives query results and carries the input rows that the save methods
' read back, chiefly Tables(0) and a table named Sucursales. Most public save methods open a
' transaction on _Transaccion, run private steps that return False with text in _MsgError, turn
' that into an exception and roll back, stamping parent, branch and detail rows with one shared
' Descuento_Fec_Actualizacion. Before deleting, the methods copy the affected rows' Consecutivo
' into Bit_Tabla_Borrar, hand the delete SQL to _Bitacora, or both.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Public Class TDescuento
    Inherits TManagerTable

    ''' <summary>
    ''' The single record the class works on. ListKey fills it via Record_Load; Modify, Remove, the
    ''' Remove_* methods and the private save steps read Emp_Id and Descuento_Id from it as the key;
    ''' Insert and Insertar write the new Descuento_Id back into it. List, ListXEmpresa,
    ''' ListDescuentoDetails and Generar_Datos call Initialize on it after loading, so a caller that
    ''' needs the current key must read it before those calls or set it again afterwards.
    ''' </summary>
    Private _Cols As New TRegDescuento
    ''' <summary>
    ''' Kept as a field because it is created in one method and filled in another: Remove creates it
    ''' and EliminarDetalleDescuento adds to it. Remove, Remove_Articulo, Remove_Depto,
    ''' Remove_Categoria, Remove_Proveedor and Remove_Articulo_Menudeo each replace it with a new
    ''' instance, so nothing from an earlier call carries over.
    ''' </summary>
    Private _Bitacora As TBitacoraSQL

    ''' <summary>
    ''' Only the connection is passed on; nothing is read from the database here, so _Cols stays a
    ''' fresh TRegDescuento until ListKey or the Col setter fills it.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the record object itself, so edits made through Col change the key and values that
    ''' the save and delete methods read. The setter swaps in a whole new record; Emp_Id,
    ''' Descuento_Id and Tipo_Id are what the key-based and detail methods take from it.
    ''' </summary>
    Public Property Col() As TRegDescuento
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescuento)
            _Cols = value
        End Set
    End Property

#Region "Metodos Generador"
    ''' <summary>
    ''' Writes one Descuento_Venta row from _Cols and nothing else: no branch, detail or customer
    ''' rows. It neither begins nor commits a transaction, so the row is written in whatever state
    ''' _Transaccion is in. Insertar, by contrast, writes fewer parent columns but adds branch and
    ''' detail rows inside its own transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            ' The key is taken before any column is added, so the same value goes into the row and
            ' stays in _Cols, where the caller reads the new id. GetNext_Identity filters by
            ' _Cols.Emp_Id, so Emp_Id must be set first; with existing ids 3 and 7 for that
            ' company the new one is 8. If its query fails it throws, and the Catch below returns
            ' False.
            _Cols.Descuento_Id = Me.GetNext_Identity()
            _Insert.Table = "Descuento_Venta"
            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
            _Insert.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _Insert.Into("Descuento_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Descuento_Monto", New TValue(_Cols.Monto))
            _Insert.Into("Descuento_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Insert.Into("Descuento_Fecha_Final", New TValue(_Cols.Fecha_Final))
            _Insert.Into("Descuento_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            _Insert.Into("Descuento_Hora_Final", New TValue(_Cols.Hora_Final))
            _Insert.Into("Descuento_Dia1", New TValue(_Cols.Dia1))
            _Insert.Into("Descuento_Dia2", New TValue(_Cols.Dia2))
            _Insert.Into("Descuento_Dia3", New TValue(_Cols.Dia3))
            _Insert.Into("Descuento_Dia4", New TValue(_Cols.Dia4))
            _Insert.Into("Descuento_Dia5", New TValue(_Cols.Dia5))
            _Insert.Into("Descuento_Dia6", New TValue(_Cols.Dia6))
            _Insert.Into("Descuento_Dia7", New TValue(_Cols.Dia7))
            _Insert.Into("Descuento_Global", New TValue(_Cols.Descuento_Global))
            _Insert.Into("Descuento_Monto_Credito", New TValue(_Cols.Monto_Credito))
            _Insert.Into("Descuento_Aplica_Pago_Tarjeta", New TValue(_Cols.Aplica_Pago_Tarjeta))
            _Insert.Into("Descuento_Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
            _Insert.Into("Descuento_Precio", New TValue(_Cols.Precio))
            _Insert.Into("Descuento_Precio_Default", New TValue(_Cols.Precio_Default))
            _Insert.Into("Descuento_Aplica_Express", New TValue(_Cols.Aplica_Express))
            _Insert.Into("Descuento_Aplica_Automatico", New TValue(_Cols.Aplica_Automatico))
            _Insert.Into("Descuento_Monto_Tarjeta", New TValue(_Cols.Monto_Tarjeta))
            _Insert.Into("Descuento_Aplica_Volumen", New TValue(_Cols.Aplica_Volumen))
            _Insert.Into("Descuento_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            ' The update stamp is not taken from _Cols; the current time is written, so it
            ' reflects when the row was inserted.
            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(Now))            'Def33610
            _Insert.Into("Descuento_Aplica_Marca_Comercial", New TValue(_Cols.Aplica_Marca_Comercial))       'Req24109 Se agrega variable para decierto por Aplica_Marca_Comercial

            ' A failed Execute is not thrown: the builder's message is logged under the name
            ' Insert and copied to _MsgError. This branch and the Catch both return False, so
            ' callers read _MsgError to learn why.
            If _Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing discount in one transaction: parent columns first, then the stamp of its
    ''' branch rows, then the stamp of the detail rows of its type. Modificar_Detalle picks its
    ''' table from the Tipo_Id that Modificar_Descuento has just written, so after a type change it
    ''' stamps the new type's table, not the old one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Fecha_Act As Date
        Try
            ' Taken once and passed to all three steps, so Descuento_Venta,
            ' Descuento_Venta_Sucursal and the detail table end with identical stamps instead of
            ' three slightly different times.
            _Fecha_Act = Now
            _Transaccion.BeginTransaction()
            If Not Modificar_Descuento(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursales(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Detalle(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Logging happens before RollBack; _MsgError keeps the message of the step that
            ' failed, because each Throw above passes that step's _MsgError on.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a whole discount: the rows of the five detail tables, then the branch rows, then the
    ''' parent, children before parent. Before any delete, the Consecutivo of the rows is written to
    ''' Bit_Tabla_Borrar, and each delete statement is passed to _Bitacora, which is saved after the
    ''' deletes commit.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim _Del As TDelete
        Try
            _Transaccion.BeginTransaction()
            ' A new log per call, tagged with the runtime type name, so an instance of a derived
            ' class records its own class name. EliminarDetalleDescuento, called below, adds to
            ' this same object.
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            ' Must run before the deletes because it reads the Consecutivo of the rows about to
            ' go; once they are deleted the same queries would find nothing. It writes inside the
            ' transaction just opened, so a later failure also rolls these log rows back.
            If Not (GuardarBitacoraBorrar()) Then
                Throw New Exception(_MsgError)
            End If

            ' One TDelete is shared with EliminarDetalleDescuento; that method ends with Clear, so
            ' the branch delete below starts from only the Table and Where set here.
            _Del = New TDelete(_Transaccion.Conexion)
            If Not EliminarDetalleDescuento(_Del) Then
                Throw New Exception(_MsgError)
            End If

            'Borrando al padre ....
            _Del.Table = "Descuento_Venta_Sucursal"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _Del.Execute Then
                Throw New Exception(_Del.MSG_Error)
            End If
            ' The SQL is read after Execute, so the text passed to the log is the statement that
            ' ran, and before the Clear that prepares _Del for the parent table.
            _Bitacora.Add("Descuento_Venta_Sucursal", _Del.SQL, _Cols.Emp_Id)

            _Del.Clear()
            _Del.Table = "Descuento_Venta"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _Del.Execute Then
                Throw New Exception(_Del.MSG_Error)
            End If
            _Bitacora.Add("Descuento_Venta", _Del.SQL, _Cols.Emp_Id)

            ' The deletes are committed before the log is saved, and the log gets a transaction of
            ' its own. If Guardar then fails, the Catch rolls back only that second transaction;
            ' the deleted rows stay deleted and the method still returns False.
            _Transaccion.Commit()
            _Transaccion.BeginTransaction()
            If Not _Bitacora.Guardar() Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one discount by the Emp_Id and Descuento_Id already in _Cols. When a row comes back,
    ''' _Data is cleared, the result added and Record_Load copies it into _Cols. When none comes
    ''' back, _Eof is set, _MsgError becomes 'No hay datos' and _Cols is reset with Initialize. A
    ''' query error also returns False but leaves _Eof as it was, so _Eof and _MsgError are how a
    ''' caller tells a miss from a failure.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Query As TQuery
        Try
            Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Descuento_Id"))
            Query.Selected(New TField("A", "Tipo_Id"))
            Query.Selected(New TField("A", "Descuento_Nombre"))
            Query.Selected(New TField("A", "Descuento_Monto"))
            Query.Selected(New TField("A", "Descuento_Fecha_Inicio"))
            Query.Selected(New TField("A", "Descuento_Fecha_Final"))
            Query.Selected(New TField("A", "Descuento_Hora_Inicio"))
            Query.Selected(New TField("A", "Descuento_Hora_Final"))
            Query.Selected(New TField("A", "Descuento_Dia1"))
            Query.Selected(New TField("A", "Descuento_Dia2"))
            Query.Selected(New TField("A", "Descuento_Dia3"))
            Query.Selected(New TField("A", "Descuento_Dia4"))
            Query.Selected(New TField("A", "Descuento_Dia5"))
            Query.Selected(New TField("A", "Descuento_Dia6"))
            Query.Selected(New TField("A", "Descuento_Dia7"))
            Query.Selected(New TField("A", "Descuento_Global"))
            Query.Selected(New TField("A", "Descuento_Monto_Credito"))
            Query.Selected(New TField("A", "Descuento_Aplica_Pago_Tarjeta"))
            Query.Selected(New TField("A", "Descuento_Aplica_Cliente"))
            Query.Selected(New TField("A", "Descuento_Precio"))
            Query.Selected(New TField("A", "Descuento_Precio_Default"))
            Query.Selected(New TField("A", "Descuento_Aplica_Express"))
            Query.Selected(New TField("A", "Descuento_Aplica_Automatico"))
            Query.Selected(New TField("A", "Descuento_Monto_Tarjeta"))
            Query.Selected(New TField("A", "Descuento_Aplica_Volumen"))
            Query.Selected(New TField("A", "Descuento_Aplica_Tipo_Cliente"))
            ' The list has to name every column Record_Load reads; dropping one here makes
            ' Record_Load fail when it indexes the row, and the Catch below reports that as False.
            Query.Selected(New TField("A", "Descuento_Aplica_Marca_Comercial"))        '#15335 Se agrega campo Marca_Comercial
            Query.From(New TFrom("Descuento_Venta", "A", True))
            Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result is added because Record_Load reads
                    ' _Data.Tables(0); the fresh result has to be the first table in the set.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with ID and Nombre of the company's discounts of one type, for browsing. The
    ''' company comes from Param.Empresa but the type from _Cols.Tipo_Id, so Col.Tipo_Id must be set
    ''' first. An empty result still returns True, with _Eof set; only a query failure or an
    ''' exception returns False.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim SQL As TQuery
        Try
            SQL = New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Descuento_Id", "ID"))
            SQL.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            SQL.From(New TFrom("Descuento_Venta", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), New TValue(Param.Empresa))
            SQL.Where(New TField("A", "Tipo_Id"), New TValue(_Cols.Tipo_Id))
            ' Only the Id and Nombre filter kinds add a condition; any other TipoFiltro lists
            ' every discount of that company and type. The Nombre case uses the Parecido operator
            ' with Param.Nombre rather than an equality.
            Select Case Param.TipoFiltro
                Case Is = TParam.Id
                    SQL.Where(New TField("A", "Descuento_Id"), New TValue(Param.Id))
                Case Is = TParam.Nombre
                    SQL.Where(New TField("A", "Descuento_Nombre"), _
                              OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End Select

            If SQL.Open Then
                If SQL.RowCount <= 0 Then
                    _Eof = True
                Else
                    _Eof = False
                End If
                Clear()
                _Data.Tables.Add(SQL.Data)

                _MsgError = ""
                ' After the load _Cols is reset and _MsgError emptied, so no discount is current.
                ' Record_Load is not called because the result holds only the two aliased columns.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns the rows as TRegDescuento objects with only
    ''' Descuento_Id and Nombre set, and leaves _Data and _Eof untouched. Zero rows give an empty
    ''' list; a query failure or an exception gives Nothing, so callers must test for Nothing apart
    ''' from an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegDescuento)
        Dim SQL As TQuery
        Dim _listaRetorno As New List(Of TRegDescuento)
        Try
            SQL = New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Descuento_Id", "ID"))
            SQL.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            SQL.From(New TFrom("Descuento_Venta", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), New TValue(Param.Empresa))
            SQL.Where(New TField("A", "Tipo_Id"), New TValue(_Cols.Tipo_Id))
            Select Case Param.TipoFiltro
                Case Is = TParam.Id
                    SQL.Where(New TField("A", "Descuento_Id"), New TValue(Param.Id))
                Case Is = TParam.Nombre
                    SQL.Where(New TField("A", "Descuento_Nombre"), _
                              OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End Select

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    ' The row values are read through the aliases ID and Nombre given in Selected
                    ' above; renaming an alias there breaks this projection.
                    _listaRetorno = (From A In SQL.Data.Rows Select New TRegDescuento With {.Descuento_Id = A("ID"), .Nombre = A("Nombre")}).ToList()
                End If
            Else
                Save_Msg(Me, SQL.MSG_Error, "Lista")
                _MsgError = SQL.MSG_Error
                _listaRetorno = Nothing
            End If
            Return _listaRetorno
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Creates a discount with its branches and detail rows in one transaction. Preconditions:
    ''' _Cols holds Emp_Id, Tipo_Id and the parent values; _Data holds a table named Sucursales with
    ''' Activo, Emp_id and Suc_id columns, and the detail rows for the type in _Data.Tables(0), a
    ''' table other than Sucursales. Fewer parent columns are written than in Insert:
    ''' Descuento_Monto_Credito, Descuento_Precio and the Aplica columns other than
    ''' Aplica_Automatico are not set here.
    ''' </summary>
    Public Function Insertar() As Boolean
        Dim _Insert As TInsert
        Try
            _Transaccion.BeginTransaction()
            _Insert = New TInsert(_Transaccion.Conexion)
            ' The new id goes into _Cols before the insert because the branch and detail steps
            ' below read _Cols.Descuento_Id; GetNext_Identity runs inside the transaction just
            ' begun.
            _Cols.Descuento_Id = Me.GetNext_Identity()

            _Insert.Table = "Descuento_Venta"
            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
            _Insert.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _Insert.Into("Descuento_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Descuento_Monto", New TValue(_Cols.Monto))
            _Insert.Into("Descuento_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Insert.Into("Descuento_Fecha_Final", New TValue(_Cols.Fecha_Final))
            _Insert.Into("Descuento_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            _Insert.Into("Descuento_Hora_Final", New TValue(_Cols.Hora_Final))
            _Insert.Into("Descuento_Dia1", New TValue(_Cols.Dia1))
            _Insert.Into("Descuento_Dia2", New TValue(_Cols.Dia2))
            _Insert.Into("Descuento_Dia3", New TValue(_Cols.Dia3))
            _Insert.Into("Descuento_Dia4", New TValue(_Cols.Dia4))
            _Insert.Into("Descuento_Dia5", New TValue(_Cols.Dia5))
            _Insert.Into("Descuento_Dia6", New TValue(_Cols.Dia6))
            _Insert.Into("Descuento_Dia7", New TValue(_Cols.Dia7))
            _Insert.Into("Descuento_Global", New TValue(_Cols.Descuento_Global))
            _Insert.Into("Descuento_Aplica_Automatico", New TValue(_Cols.Aplica_Automatico))
            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(Now))        'Def33610

            If _Insert.Execute Then
                ' Now is read again here, so the branch rows first get a stamp a moment later than
                ' the parent's. That difference does not last: DescuentoListSaveNoTran takes its
                ' own time and rewrites the parent and branch stamps with it, so after commit the
                ' parent, branch and detail rows all carry that one value.
                If Not (Salvar_Sucursales_Descuento(Now)) Then
                    Throw New Exception("Error salvando detalle del descuento, Salvar_Sucursales_Descuento")
                End If
                ' The NoTran variant is used because the transaction is already open;
                ' DescuentoListSave would call BeginTransaction again. It writes the three ids
                ' back into _Cols, which here are the values already there.
                If Not (DescuentoListSaveNoTran(_Cols.Emp_Id, _Cols.Descuento_Id, _Cols.Tipo_Id)) Then
                    Throw New Exception("Error salvando detalle del descuento")
                End If
            Else
                Throw New Exception(_Insert.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            ' RollBack also undoes the parent row, so a failure in the branch or detail step
            ' leaves no rows behind; the new id placed in _Cols is not restored, though.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the branch rows of the current discount: it deletes the existing ones and inserts
    ''' one row per active entry of _Data.Tables("Sucursales"). It then stamps all of them with
    ''' pFecha_Act. Errors are not logged here; the message goes to _MsgError and the caller throws
    ''' it.
    ''' </summary>
    Private Function Salvar_Sucursales_Descuento(ByVal pFecha_Act As Date) As Boolean
        Dim _Del As TDelete
        Dim _Row As DataRow
        Dim _Upd As TUpdate

        Try
            _Del = New TDelete(_Transaccion.Conexion)
            _Del.Table = "Descuento_Venta_Sucursal"
            ' The delete names Sucursal as a second source joined on Emp_Id and Suc_Id, so only
            ' branch rows whose branch exists in Sucursal match; a Descuento_Venta_Sucursal row
            ' for a branch missing from Sucursal is not removed by this statement.
            _Del.From(New TFrom("Descuento_Venta_Sucursal", "A", True))
            _Del.From(New TFrom("Sucursal", "B", True))
            _Del.Where(New TField("A", "Emp_ID"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("A", "Descuento_ID"), New TValue(_Cols.Descuento_Id))
            _Del.Where(New TField("B", "Emp_Id"), New TField("A", "Emp_Id"))
            _Del.Where(New TField("B", "Suc_Id"), New TField("A", "Suc_Id"))
            If Not (_Del.Execute) Then
                _MsgError = _Del.MSG_Error : Throw New Exception(_MsgError)
            End If

            ' The table is looked up by name; if _Data has no Sucursales table the indexer yields
            ' Nothing, .Rows throws, and the Catch returns False, which makes Insertar roll back.
            For Each _Row In _Data.Tables("Sucursales").Rows
                Dim _Insert = New TInsert(_Transaccion.Conexion)
                ' Only rows whose Activo converts to True get a branch row: three listed branches
                ' with Activo True, False, True give two inserts. A DBNull Activo makes CBool
                ' throw and ends the loop through the Catch. Emp_id is taken from the row, not
                ' from _Cols.
                If CBool(_Row("Activo")) Then
                    _Insert.Table = "Descuento_Venta_Sucursal"
                    _Insert.Into("Emp_ID", New TValue(_Row("Emp_id")))
                    _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                    _Insert.Into("Suc_ID", New TValue(_Row("Suc_id")))
                    _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))             'Def33610

                    If Not _Insert.Execute Then
                        _MsgError = _Insert.MSG_Error : Throw New Exception(_MsgError)
                    End If

                End If
            Next

            ' The update covers every branch row of the discount, including those just inserted
            ' with the same pFecha_Act, and it runs even when no row was inserted.
            _Upd = New TUpdate(_Transaccion.Conexion)
            _Upd.Table = "Descuento_Venta_Sucursal"
            _Upd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))            'Def33610
            _Upd.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Upd.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Upd.Execute Then
                Return True
            Else
                _MsgError = _Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Detalle"
    ''' <summary>
    ''' Loads the detail list of a discount, joining detail table D to its catalog table A so each
    ''' row has the item's ID and Nombre. Articles also bring D.Descuento_Porcentaje as Monto and
    ''' cards bring D.Tarjeta_Porc_Desc. Salvar_Articulos and Salvar_Detalle read those same column
    ''' names back from _Data.Tables(0), so a list loaded here can be edited and saved with
    ''' DescuentoListSave. It returns True even with no rows, with _Eof set.
    ''' </summary>
    Public Function ListDescuentoDetails(ByVal pEmpId As Integer, ByVal pDescuentoId As Integer, ByVal pTipoID As Integer) As Boolean
        Dim Query As TQuery
        Dim Tipo As String
        Try
            Query = New TQuery(_Transaccion.Conexion)
            Tipo = ""

            ' Types map as 0 article, 1 category, 2 department, 3 provider and 6 card, the same
            ' mapping the save methods use. Any other pTipoID adds no column, source or condition
            ' before the query is opened.
            Select Case pTipoID
                Case Is = 0     'Articulo
                    Query.Selected(New TField("A", "Articulo_Id", "ID"))
                    Query.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                    Query.Selected(New TField("D", "Descuento_Porcentaje", "Monto"))
                    Query.From(New TFrom("Descuento_Venta_Articulo", "D", True))
                    Query.From(New TFrom("Articulo_Info", "A", True))
                    ' The first two conditions join A to D on company and item id; the last two
                    ' restrict D to the requested discount.
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
                    Query.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("D", "Articulo_ID"))
                    Query.Where(New TField("D", "Emp_Id"), New TValue(pEmpId))
                    Query.Where(New TField("D", "Descuento_Id"), New TValue(pDescuentoId))
                    Tipo = "Artículo"
                Case Is = 3     'Proveedor
                    Query.Selected(New TField("A", "Prov_ID", "ID"))
                    Query.Selected(New TField("A", "Prov_Nombre", "Nombre"))
                    Query.From(New TFrom("Descuento_Venta_Proveedor", "D", True))
                    Query.From(New TFrom("Proveedor", "A", True))
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
                    Query.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("D", "Prov_Id"))
                    Query.Where(New TField("D", "Emp_Id"), New TValue(pEmpId))
                    Query.Where(New TField("D", "Descuento_Id"), New TValue(pDescuentoId))
                    Tipo = "Proveedor"
                Case Is = 1   'Categoria
                    Query.Selected(New TField("A", "Categoria_Id", "ID"))
                    Query.Selected(New TField("A", "Categoria_Nombre", "Nombre"))
                    Query.From(New TFrom("Descuento_Venta_Categoria", "D", True))
                    Query.From(New TFrom("Categoria_Articulo", "A", True))
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
                    Query.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))
                    Query.Where(New TField("D", "Emp_Id"), New TValue(pEmpId))
                    Query.Where(New TField("D", "Descuento_Id"), New TValue(pDescuentoId))
                    Tipo = "Categoría"
                Case Is = 2 'Departamento
                    Query.Selected(New TField("A", "Depto_Id", "ID"))
                    Query.Selected(New TField("A", "Depto_Nombre", "Nombre"))
                    Query.From(New TFrom("Descuento_Venta_Departamento", "D", True))
                    Query.From(New TFrom("Departamento", "A", True))
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
                    Query.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))
                    Query.Where(New TField("D", "Emp_Id"), New TValue(pEmpId))
                    Query.Where(New TField("D", "Descuento_Id"), New TValue(pDescuentoId))
                    Tipo = "Departamento"
                Case Is = 6 'Tarjetas
                    Query.Selected(New TField("A", "Tarjeta_Id", "ID"))
                    Query.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))
                    Query.Selected(New TField("D", "Tarjeta_Porc_Desc", "Tarjeta_Porc_Desc"))
                    Query.From(New TFrom("Descuento_Venta_Tarjetas", "D", True))
                    Query.From(New TFrom("Tarjeta", "A", True))
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_ID"))
                    Query.Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("D", "Tarjeta_Id"))
                    Query.Where(New TField("D", "Emp_Id"), New TValue(pEmpId))
                    Query.Where(New TField("D", "Descuento_Id"), New TValue(pDescuentoId))
                    Tipo = "Tarjetas"
            End Select

            If Query.Open Then
                If Query.RowCount <= 0 Then
                    _Eof = True
                Else
                    _Eof = False
                End If
                Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "ListDescuentoDetails")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the detail rows of one discount with the rows in _Data.Tables(0), in its own
    ''' transaction. The parameters overwrite the key and type in _Cols, so a record loaded earlier
    ''' is redirected to this discount; the type chooses which detail table is cleared and refilled.
    ''' </summary>
    Public Function DescuentoListSave(ByVal pEmpId As Integer, ByVal pDescuentoId As Integer, ByVal pTipoID As Integer) As Boolean
        Dim _Fecha_Act As Date

        Try
            _Fecha_Act = Now
            _Cols.Emp_Id = pEmpId
            _Cols.Descuento_Id = pDescuentoId
            _Cols.Tipo_Id = pTipoID

            _Transaccion.BeginTransaction()

            ' Salvar_Detalle runs first because it deletes and reinserts the detail rows with
            ' _Fecha_Act; the two calls after it only move the parent and branch stamps to the
            ' same moment. Any False throws _MsgError into the Catch, which rolls back all three.
            If Not Salvar_Detalle(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Fecha_Descuento(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursales(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same three steps as DescuentoListSave but neither begins, commits nor rolls back,
    ''' relying on a transaction opened by the caller, as Insertar does. On failure it only logs and
    ''' returns False; undoing the steps already run is left to the caller's RollBack.
    ''' </summary>
    Public Function DescuentoListSaveNoTran(ByVal pEmpId As Integer, ByVal pDescuentoId As Integer, ByVal pTipoID As Integer) As Boolean
        Dim _Fecha_Act As Date

        Try
            _Fecha_Act = Now
            _Cols.Emp_Id = pEmpId
            _Cols.Descuento_Id = pDescuentoId
            _Cols.Tipo_Id = pTipoID

            If Not Salvar_Detalle(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Fecha_Descuento(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursales(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos"
    ''' <summary>
    ''' Lists every discount of Param.Empresa with its type aliased Tipo, ID and Nombre, ordered by
    ''' Tipo_Id ascending, so type 0 discounts come first, then type 1, and so on. Unlike List it
    ''' ignores _Cols.Tipo_Id and Param.TipoFiltro, and it returns True with _Eof set when there are
    ''' none.
    ''' </summary>
    Public Function ListXEmpresa(ByVal Param As ParamFilter) As Boolean
        Dim SQL As TQuery
        Try
            SQL = New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Tipo_Id", "Tipo"))
            SQL.Selected(New TField("A", "Descuento_Id", "ID"))
            SQL.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            SQL.From(New TFrom("Descuento_Venta", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), New TValue(Param.Empresa))
            SQL.OrdenBy("A", "Tipo_Id", TipoOrden.Ascendente)

            If SQL.Open Then
                If SQL.RowCount <= 0 Then
                    _Eof = True
                Else
                    _Eof = False
                End If
                Clear()
                _Data.Tables.Add(SQL.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "ListXEmpresa")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure Inv_Articulo_Sin_Movimiento with four inputs from pDatos, passed
    ''' by position in the order Emp_Id, Dias_Antig, Porc_Venta, Sucursales; that order must match
    ''' the procedure's parameter list. The result is added to _Data without a Clear, so earlier
    ''' tables stay in front of it and it is not necessarily Tables(0). _Cols is reset afterwards.
    ''' </summary>
    Public Function Generar_Datos(ByVal pDatos As TRegDescuento) As Boolean
        Dim Store As TStoreProcedure

        Try
            Store = New TStoreProcedure(_Transaccion.Conexion)

            Store.ResultData = True
            Store.SpName = "Inv_Articulo_Sin_Movimiento"
            Store.Param(New TValue(pDatos.Emp_Id), TTipoParamSP.Input)
            Store.Param(New TValue(pDatos.Dias_Antig), TTipoParamSP.Input)
            Store.Param(New TValue(pDatos.Porc_Venta), TTipoParamSP.Input)
            Store.Param(New TConjuntoString(pDatos.Sucursales), TTipoParamSP.Input)

            If Store.Execute Then
                _Data.Tables.Add(Store.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Store.MSG_Error, "Generar_Datos")
                _MsgError = Store.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the article, provider, category, department and card rows of the current discount
    ''' using the caller's TDelete. It depends on the caller having created _Bitacora, as Remove does.
    ''' </summary>
    Public Function EliminarDetalleDescuento(ByVal _delete As TDelete) As Boolean
        ' The five deletes run one after another on the caller's connection. The first failure
        ' returns False at once with earlier deletes already executed, and Remove's RollBack is
        ' what undoes them.
        Try
            _delete.Table = "Descuento_Venta_Articulo"
            _delete.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _delete.Execute Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _delete.Clear()
            _Bitacora.Add("Descuento_Venta_Articulo", _delete.SQL, _Cols.Emp_Id)

            _delete.Table = "Descuento_Venta_Proveedor"
            _delete.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _delete.Execute Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _delete.Clear()
            _Bitacora.Add("Descuento_Venta_Proveedor", _delete.SQL, _Cols.Emp_Id)

            _delete.Table = "Descuento_Venta_Categoria"
            _delete.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _delete.Execute Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _delete.Clear()
            _Bitacora.Add("Descuento_Venta_Categoria", _delete.SQL, _Cols.Emp_Id)

            _delete.Table = "Descuento_Venta_Departamento"
            _delete.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _delete.Execute Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _delete.Clear()
            _Bitacora.Add("Descuento_Venta_Departamento", _delete.SQL, _Cols.Emp_Id)

            _delete.Table = "Descuento_Venta_Tarjetas"
            _delete.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _delete.Execute Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _delete.Clear()
            _Bitacora.Add("Descuento_Venta_Tarjetas", _delete.SQL, _Cols.Emp_Id)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one article from the current discount inside a transaction. It records that
    ''' article's rows in Bit_Tabla_Borrar, deletes them, then moves the stamp of the parent, its
    ''' branches and the remaining detail rows to one new time. The SQL log in _Bitacora is saved
    ''' only after Commit, outside the transaction.
    ''' </summary>
    Public Function Remove_Articulo(ByVal pArticulo_Id As String) As Boolean
        Dim _Del As TDelete
        Dim _Fecha_Act As Date
        Try
            _Transaccion.BeginTransaction()
            _Del = New TDelete(_Transaccion.Conexion)
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            ' A non-blank pArticulo_Id limits the log to that article's rows. A blank one would
            ' log every article row of the discount, while the delete below still matches only
            ' rows with that Articulo_Id.
            If Not (GuardarBitacoraArticuloBorrar(pArticulo_Id)) Then
                Throw New Exception(_MsgError)
            End If

            _Del.Table = "Descuento_Venta_Articulo"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            _Del.Where(New TField("Articulo_Id"), New TValue(pArticulo_Id))
            If Not _Del.Execute Then
                Throw New Exception(_Del.MSG_Error)
            End If
            _Bitacora.Add("Descuento_Venta_Articulo", _Del.SQL, _Cols.Emp_Id)

            _Fecha_Act = Now
            If Not Modificar_Fecha_Descuento(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursales(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            ' Modificar_Detalle picks its table from _Cols.Tipo_Id, so a loaded discount of a type
            ' outside 0 to 3 and 6 makes the whole removal roll back.
            If Not Modificar_Detalle(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            _Bitacora.Guardar()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one department from the current discount. Unlike Remove_Articulo it opens no
    ''' transaction and updates no stamp: it records the rows in Bit_Tabla_Borrar, deletes, then
    ''' adds the SQL to the log and saves it. With pDepto_Id 0 the log step records every department
    ''' row of the discount, while the delete matches only Depto_Id 0.
    ''' </summary>
    Public Function Remove_Depto(ByVal pDepto_Id As Integer) As Boolean
        Dim _Del As TDelete
        Try
            _Del = New TDelete(_Transaccion.Conexion)
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            If Not (GuardarBitacoraDeptoBorrar(pDepto_Id)) Then
                Throw New Exception(_MsgError)
            End If

            _Del.Table = "Descuento_Venta_Departamento"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            _Del.Where(New TField("Depto_Id"), New TValue(pDepto_Id))
            If _Del.Execute Then
                _Bitacora.Add("Descuento_Venta_Departamento", _Del.SQL, _Cols.Emp_Id)
                _Bitacora.Guardar()
                Return True
            Else
                Save_Msg(Me, _Del.MSG_Error, "Remove_Depto")
                _MsgError = _Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same steps as Remove_Depto for Descuento_Venta_Categoria: log the matching consecutives,
    ''' delete by Categoria_Id, then save the SQL log, with no transaction and no stamp update. A
    ''' pCategoria_Id of 0 or less widens the log step to all categories of the discount but not the
    ''' delete.
    ''' </summary>
    Public Function Remove_Categoria(ByVal pCategoria_Id As Integer) As Boolean
        Dim _Del As TDelete
        Try
            _Del = New TDelete(_Transaccion.Conexion)
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            If Not (GuardarBitacoraCategoriaBorrar(pCategoria_Id)) Then
                Throw New Exception(_MsgError)
            End If

            _Del.Table = "Descuento_Venta_Categoria"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            _Del.Where(New TField("Categoria_Id"), New TValue(pCategoria_Id))
            If _Del.Execute Then
                _Bitacora.Add("Descuento_Venta_Categoria", _Del.SQL, _Cols.Emp_Id)
                _Bitacora.Guardar()
                Return True
            Else
                Save_Msg(Me, _Del.MSG_Error, "Remove_Categoria")
                _MsgError = _Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for Descuento_Venta_Proveedor keyed by Prov_Id. No transaction is opened here,
    ''' so if the delete fails this method does not undo the Bit_Tabla_Borrar rows written first.
    ''' </summary>
    Public Function Remove_Proveedor(ByVal pProv_Id As Integer) As Boolean
        Dim _Del As TDelete
        Try
            _Del = New TDelete(_Transaccion.Conexion)
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name

            If Not (GuardarBitacoraProveedorBorrar(pProv_Id)) Then
                Throw New Exception(_MsgError)
            End If

            _Del.Table = "Descuento_Venta_Proveedor"
            _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            _Del.Where(New TField("Prov_Id"), New TValue(pProv_Id))
            If _Del.Execute Then
                _Bitacora.Add("Descuento_Venta_Proveedor", _Del.SQL, _Cols.Emp_Id)
                _Bitacora.Guardar()
                Return True
            Else
                Save_Msg(Me, _Del.MSG_Error, "Remove_Proveedor")
                _MsgError = _Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Clientes_Wizard"
    ''' <summary>
    ''' Adds one Descuento_Venta_Cliente row per customer in pDatos for the given company and
    ''' discount, reusing one TInsert cleared before each row. A Nothing or empty list is thrown as
    ''' an error and ends as False. The first failed insert stops the loop; rows inserted before it
    ''' stay unless the caller rolls back, as Ejecutar_Clientes_Wizard does. Each row is stamped
    ''' with its own Now.
    ''' </summary>
    Public Function Insert_Clientes_Wizard(ByVal pEmp_Id As Integer, ByVal pDescuento As Integer, ByVal pDatos As List(Of TRegCliente)) As Boolean
        Dim _Result As Boolean = True
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            If Not IsNothing(pDatos) Then
                If pDatos.Count > 0 Then
                    If pDatos.Count > 0 Then
                        For Each Row As TRegCliente In pDatos
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Cliente"
                            _Insert.Into("Emp_Id", New TValue(pEmp_Id))
                            _Insert.Into("Descuento_Id", New TValue(pDescuento))
                            _Insert.Into("Cliente_Id", New TValue(Row.Cliente_Id))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(Now))            'Def33610
                            If Not _Insert.Execute Then
                                Throw New Exception(_Insert.MSG_Error)
                            End If
                        Next
                    Else
                        Throw New Exception("no hay registros para insertar (rows)")
                    End If
                Else
                    Throw New Exception("no hay registros para insertar (datatable)")
                End If
            Else
                Throw New Exception("no hay registros para insertar (dataset)")
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Result = False
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Loads the customers attached to a discount, with their names from Cliente, into a cleared
    ''' _Data. Rows with Cliente_Id 0 are left out, matching Delete_Clientes_Wizard, which also
    ''' leaves them in place. No rows still returns True.
    ''' </summary>
    Public Function List_Clientes_Wizard(ByVal pEmp_Id As Integer, ByVal pDesc_Id As Integer) As Boolean
        Dim _Result As Boolean = True
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Cliente_Id", "Id"))
            _Query.Selected(New TField("C", "Cliente_Nombre", "Nombre"))

            _Query.From(New TFrom("Descuento_Venta_Cliente", "A", True))
            _Query.From(New TFrom("Cliente", "C", True))

            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(pEmp_Id))
            _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(pDesc_Id))


            If _Query.Open Then
                Clear()
                _Data.Tables.Add(_Query.Data)
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Result = False
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Clears the customers of a discount with two statements that share the same three conditions.
    ''' First an INSERT ... SELECT copies into Bit_Tabla_Borrar the Consecutivo of each row about to
    ''' go, with the table name and time; then the delete removes those rows. Keeping both filters
    ''' identical is what makes the log match the deletion. Rows with Cliente_Id 0 are kept, and no
    ''' transaction is opened here.
    ''' </summary>
    Public Function Delete_Clientes_Wizard(ByVal pEmp_Id As Integer, ByVal pDescuento As Integer) As Boolean
        Dim _Result As Boolean = True
        Try
            ' This local named _Bitacora is a TInsert and hides the class field of the same name
            ' inside this method.
            Dim _Bitacora As New TInsert(_Transaccion.Conexion)

            _Bitacora.Table = "Bit_Tabla_Borrar"
            _Bitacora.Into("Tabla_Nombre", New TValue("Descuento_Venta_Cliente"))
            _Bitacora.Into("Consecutivo", New TField("Consecutivo"))
            _Bitacora.Into("Tabla_Fec_Borra", New TValue(Now))
            _Bitacora.From(New TFrom("Descuento_Venta_Cliente", True))
            _Bitacora.Where(New TField("Emp_Id"), New TValue(pEmp_Id))
            _Bitacora.Where(New TField("Descuento_Id"), New TValue(pDescuento))
            _Bitacora.Where(New TField("Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))

            If Not _Bitacora.Execute() Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If

            Dim _Del As New TDelete(_Transaccion.Conexion)
            _Del.Table = "Descuento_Venta_Cliente"
            _Del.Where(New TField("Emp_Id"), New TValue(pEmp_Id))
            _Del.Where(New TField("Descuento_Id"), New TValue(pDescuento))
            _Del.Where(New TField("Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))

            If Not _Del.Execute() Then
                Throw New Exception(_Del.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Delete_Clientes_Wizard")
            _MsgError = ex.Message
            _Result = False
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Asks TCliente.Clientes_X_Tipo for the customers matching pParam and attaches them to
    ''' discount pParam.DocId. If that call returns Nothing the method returns True without
    ''' inserting, whereas an empty list reaches Insert_Clientes_Wizard and fails there. Exceptions
    ''' are stored in _MsgError but not passed to Save_Msg.
    ''' </summary>
    Public Function Clientes_Wizard_X_Tipo(ByVal pParam As ParamFilter) As Boolean
        Dim _Result As Boolean = True
        Try
            Dim cliente As New TCliente(_Transaccion.Conexion)
            Dim clientesARetornar As List(Of TRegCliente) = cliente.Clientes_X_Tipo(pParam)
            If Not IsNothing(clientesARetornar) Then
                _Result = Insert_Clientes_Wizard(pParam.Empresa, pParam.DocId, clientesARetornar)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            _Result = False
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Rebuilds the customer list of a discount in one transaction: it deletes the current
    ''' customers, then inserts either the rows passed in (SELECCIONADOS) or those chosen by
    ''' customer type (MASIVO). Any other pTipo only deletes and commits. A failure in either step
    ''' rolls back the delete too, so the old list survives; SELECCIONADOS with an empty pDatos
    ''' fails that way.
    ''' </summary>
    Public Function Ejecutar_Clientes_Wizard(ByVal pParam As ParamFilter, _
                                             ByVal pDatos As List(Of TRegCliente), _
                                             ByVal pTipo As String) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Delete_Clientes_Wizard(pParam.Empresa, pParam.DocId) Then
                Throw New Exception(_MsgError)
            End If

            If pTipo = "SELECCIONADOS" Then
                If Not Insert_Clientes_Wizard(pParam.Empresa, pParam.DocId, pDatos) Then
                    Throw New Exception(_MsgError)
                End If
            ElseIf pTipo = "MASIVO" Then
                If Not Clientes_Wizard_X_Tipo(pParam) Then
                    Throw New Exception(_MsgError)
                End If
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
#End Region

#Region "Articulos_Wizard"
    Public Function Consultar_Articulos_Por_Asociar(ByVal Param As ParamFilter) As Boolean
        Dim SQL As TQuery
        Try
            SQL = New TQuery(_Transaccion.Conexion)

            If Param.Proveedores = "Todos" Then
                SQL.Selected(New TField("A", "Articulo_Id", "Id"))
                SQL.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                SQL.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                SQL.From(New TFrom("Articulo", "A", True))
                SQL.Where(New TField("A", "Emp_Id"), New TValue(Param.Empresa))
                If Param.Casas <> "Todas" Then
                    SQL.Where(New TField("A", "Casa_Id"), _
                        OperadoresFiltros.En, New TConjunto(Param.Casas))
                End If
                If Param.Marcas <> "Todas" Then
                    SQL.Where(New TField("A", "Marca_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Marcas))
                End If
                If Param.Categorias <> "Todas" Then
                    SQL.Where(New TField("A", "Categoria_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    ' Subcategorias is applied only together with a restricted Categorias; with
                    ' Categorias Todas any subcategory passes.
                    SQL.Where(New TField("A", "Subcategoria_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Subcategorias))
                End If

            Else
                ' The join returns one row per article and matching provider, so an article linked
                ' to two of the chosen providers would appear twice; Distinct collapses those to
                ' one.
                SQL.Distinct = True
                SQL.Selected(New TField("A", "Articulo_Id", "Id"))
                SQL.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                SQL.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                SQL.From(New TFrom("Articulo_Info", "A", True))
                SQL.From(New TFrom("Articulo_X_Proveedor", "B", True))
                SQL.Where(New TField("A", "Emp_Id"), New TValue(Param.Empresa))
                If Param.Casas <> "Todas" Then
                    SQL.Where(New TField("A", "Casa_Id"), _
                        OperadoresFiltros.En, New TConjunto(Param.Casas))
                End If
                If Param.Marcas <> "Todas" Then
                    SQL.Where(New TField("A", "Marca_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Marcas))
                End If
                If Param.Categorias <> "Todas" Then
                    SQL.Where(New TField("A", "Categoria_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    SQL.Where(New TField("A", "Subcategoria_Id"), _
                            OperadoresFiltros.En, New TConjunto(Param.Subcategorias))
                End If

                SQL.Where(New TField("B", "Prov_Id"), _
                        OperadoresFiltros.En, New TConjunto(Param.Proveedores))

                SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            End If

            If Param.TipoFiltro = TParam.Nombre Then
                ' The name filter is built on Articulo_Nombre + A.Articulo_Id, so the Parecido
                ' match runs against name and id together and a search can hit either part.
                SQL.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            SQL.OrdenBy("A", "Articulo_Nombre")
            If SQL.Open Then
                _Data.Tables.Add(SQL.Data)

                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Consultar_Articulos_Por_Asociar")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces all article rows of the current discount with the articles chosen by pParam, in one
    ''' transaction. Tipo_Id is forced to 0 in _Cols so Salvar_Detalle_Wizard works on
    ''' Descuento_Venta_Articulo. Emp_Id and Descuento_Id must already be set in _Cols, and the
    ''' parent and branch stamps then move to the same _Fecha_Act.
    ''' </summary>
    Public Function Ejecutar_Articulos_Wizard(ByVal pParam As ParamFilter) As Boolean
        Dim _Fecha_Act As Date

        Try
            _Fecha_Act = Now
            _Cols.Tipo_Id = 0
            _Transaccion.BeginTransaction()

            If Not Salvar_Detalle_Wizard(pParam, _Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Fecha_Descuento(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Sucursales(_Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If


            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

#End Region

#Region "Privates"
#Region "Wizard_Proceso"

    ''' <summary>
    ''' Looks up Articulo_Codigo_Hijo of the given parent article, removes that child article from
    ''' the current discount and saves the SQL log at once. Only the first returned row is used; if
    ''' the parent is not found it returns True having done nothing.
    ''' </summary>
    Private Function Remove_Articulo_Menudeo(ByVal pArticulo_Padre As String) As Boolean
        Dim _Del As TDelete
        Dim _Query As TQuery
        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Articulo_Codigo_Hijo"))
            _Query.From(New TFrom("Articulo", True))
            _Query.Where(New TField("Emp_ID"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Articulo_ID"), New TValue(pArticulo_Padre))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Del = New TDelete(_Transaccion.Conexion)
                    _Bitacora = New TBitacoraSQL
                    _Bitacora.Concepto = Me.GetType.Name

                    _Del.Table = "Descuento_Venta_Articulo"
                    _Del.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
                    _Del.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
                    _Del.Where(New TField("Articulo_Id"), New TValue(_Query.Data.Rows(0).Item("Articulo_Codigo_Hijo")))
                    If Not _Del.Execute Then
                        _MsgError = _Query.MSG_Error
                        Return False
                    End If
                    _Bitacora.Add("Descuento_Venta_Articulo", _Del.SQL, _Cols.Emp_Id)
                    _Bitacora.Guardar()
                End If
            Else
                _MsgError = _Query.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the child article of pArticuloPadre_Id, read from Articulo_Codigo_Hijo, into the
    ''' current discount with pFecha_Act as its stamp. No Descuento_Porcentaje is written. A missing
    ''' parent returns True without inserting, and only the first row of the lookup is used.
    ''' </summary>
    Private Function Salvar_Articulo_Menudeo(ByVal pArticuloPadre_Id As String, ByVal pFecha_Act As Date) As Boolean
        Dim _Insert As TInsert
        Dim _Query As TQuery
        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Articulo_Codigo_Hijo"))
            _Query.From(New TFrom("Articulo", True))
            _Query.Where(New TField("Emp_ID"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Articulo_ID"), New TValue(pArticuloPadre_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Insert = New TInsert(_Transaccion.Conexion)
                    _Insert.Table = "Descuento_Venta_Articulo"
                    _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                    _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                    _Insert.Into("Articulo_ID", New TValue(_Query.Data.Rows(0).Item("Articulo_Codigo_Hijo")))
                    _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))     'Def33610
                    If Not _Insert.Execute Then
                        _MsgError = _Insert.MSG_Error
                        Return False
                    End If
                End If
            Else
                _MsgError = _Query.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Descuento_Venta_Articulo row per row of _Data.Tables(0), reading the article
    ''' from column id. DataRow column lookup ignores case, so the ID alias from
    ''' ListDescuentoDetails matches. No existence check is made here, unlike the other detail types
    ''' in Salvar_Detalle, and the first failed insert returns False for the caller to roll back.
    ''' </summary>
    Private Function Salvar_Articulos(ByVal pFecha_Act As Date) As Boolean
        Dim _Insert As TInsert
        Dim _Row As DataRow

        Try
            ' Checked once, before the loop. A table with a Monto column keeps each row's
            ' percentage; one without it, such as the Id, Nombre and Servicio_externo result of
            ' Consultar_Articulos_Por_Asociar, stores 0 for every article.
            Dim blnMonto As Boolean = _Data.Tables(0).Columns.Contains("Monto")
            For Each _Row In _Data.Tables(0).Rows
                _Insert = New TInsert(_Transaccion.Conexion)
                _Insert.Table = "Descuento_Venta_Articulo"
                _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                _Insert.Into("Articulo_ID", New TValue(_Row("id")))
                _Insert.Into("Descuento_Porcentaje", New TValue(If(blnMonto, _Row("Monto"), 0)))
                _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))         'Def33610
                If Not _Insert.Execute Then
                    _MsgError = _Insert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs the same delete-and-refill as Salvar_Detalle with one difference. For type 0 the
    ''' article rows come from an INSERT ... SELECT built from pParam by
    ''' Insert_Articulos_Descuento_Venta, not from _Data.Tables(0); the other types still read
    ''' _Data.Tables(0).
    ''' </summary>
    Private Function Salvar_Detalle_Wizard(ByVal pParam As ParamFilter, ByVal pFecha_Act As Date) As Boolean
        Dim _Insert As TInsert
        Dim _Del As TDelete
        Dim _Row As DataRow
        Dim strTablas As String

        Try
            strTablas = ""
            ' The type-to-table mapping is repeated in Salvar_Detalle, Modificar_Detalle and
            ' ListDescuentoDetails; a new type has to be added in each of them.
            Select Case _Cols.Tipo_Id
                Case Is = 0
                    strTablas = "Descuento_Venta_Articulo"
                Case Is = 1
                    strTablas = "Descuento_Venta_Categoria"
                Case Is = 2
                    strTablas = "Descuento_Venta_Departamento"
                Case Is = 3
                    strTablas = "Descuento_Venta_Proveedor"
                Case Is = 6
                    strTablas = "Descuento_Venta_Tarjetas"
            End Select

            ' Before deleting, an INSERT ... SELECT writes one Bit_Tabla_Borrar row per existing
            ' detail row of the discount, with the table name, its Consecutivo and the time. The
            ' same _Insert object is reused after Clear for the inserts below.
            _Insert = New TInsert(_Transaccion.Conexion)
            _Insert.Table = "Bit_Tabla_Borrar"
            _Insert.Into("Tabla_Nombre", New TValue(strTablas))
            _Insert.Into("Consecutivo", New TField("Consecutivo"))
            _Insert.Into("Tabla_Fec_Borra", New TValue(Now))
            _Insert.From(New TFrom(strTablas, True))
            _Insert.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Insert.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _Insert.Execute Then
                Throw New Exception(_Insert.MSG_Error)
            End If

            _Del = New TDelete(_Transaccion.Conexion)
            _Del.Table = strTablas
            _Del.Where(New TField("Emp_ID"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_ID"), New TValue(_Cols.Descuento_Id))
            If Not _Del.Execute Then
                _MsgError = _Del.MSG_Error
                Throw New Exception(_MsgError)
            End If

            Select Case _Cols.Tipo_Id
                Case Is = 0     'Articulo
                    If Not (Insert_Articulos_Descuento_Venta(pParam, pFecha_Act)) Then
                        Throw New Exception(_MsgError)
                    End If
                Case Is = 1   'Categoria
                    For Each _Row In _Data.Tables(0).Rows
                        ' All rows of the discount were deleted just above, and the check runs on
                        ' the same connection, so it only finds rows inserted earlier in this
                        ' loop. If ID 5 appears twice in the table, the first pass inserts it and
                        ' the second skips it. A failed check also returns False and lets the
                        ' insert go ahead.
                        If Not (EstaCategoriaAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Categoria"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Categoria_ID", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))         'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                Case Is = 2     ''Departamento
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaDeptoAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Departamento"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Depto_ID", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))         'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                Case Is = 3     ' proveedor
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaProveedorAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Proveedor"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Prov_id", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))         'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If

                    Next
                Case Is = 6     'Tarjetas
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaTipoTarjetaAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Tarjetas"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Tarjeta_Id", New TValue(_Row("ID")))
                            _Insert.Into("Tarjeta_Porc_Desc", New TValue(_Row("Tarjeta_Porc_Desc")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(Now))            'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
            End Select

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Insert_Articulos_Descuento_Venta(ByVal pParam As ParamFilter, ByVal pFecha_Act As Date) As Boolean
        Dim _Insert As TInsert
        Dim _Result As Boolean = True
        Try
            Dim _QueryArticulos As New TQuery(_Transaccion.Conexion)

            ' The provider branch uses the same join and Distinct as
            ' Consultar_Articulos_Por_Asociar; without Distinct an article linked to several
            ' chosen providers would be inserted once per provider.
            If pParam.Proveedores <> "Todos" Then
                _QueryArticulos.Distinct = True
                _QueryArticulos.Selected(New TField("A", "Articulo_Id", "Id"))
                _QueryArticulos.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                _QueryArticulos.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                _QueryArticulos.From(New TFrom("Articulo_Info", "A", True))
                _QueryArticulos.From(New TFrom("Articulo_X_Proveedor", "B", True))
                _QueryArticulos.Where(New TField("A", "Emp_Id"), New TValue(pParam.Empresa))
                If pParam.Casas <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))
                End If
                If pParam.Marcas <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(pParam.Marcas))
                End If
                If pParam.Categorias <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    _QueryArticulos.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Subcategorias))
                End If

                _QueryArticulos.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pParam.Proveedores))
                _QueryArticulos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                _QueryArticulos.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                If pParam.Articulos <> "Todos" Then
                    _QueryArticulos.Where(New TField("A", "Articulo_Id"), _
                        OperadoresFiltros.En, New TConjuntoString(pParam.Articulos))
                End If
            Else
                _QueryArticulos.Selected(New TField("A", "Articulo_Id", "Id"))
                _QueryArticulos.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                _QueryArticulos.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                _QueryArticulos.From(New TFrom("Articulo", "A", True))
                _QueryArticulos.Where(New TField("A", "Emp_Id"), New TValue(pParam.Empresa))

                If pParam.Casas <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))
                End If
                If pParam.Marcas <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(pParam.Marcas))
                End If
                If pParam.Categorias <> "Todas" Then
                    _QueryArticulos.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    _QueryArticulos.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Subcategorias))
                End If
                If pParam.Articulos <> "Todos" Then
                    _QueryArticulos.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(pParam.Articulos))
                End If

            End If

            _Insert = New TInsert(_Transaccion.Conexion)
            _Insert.Table = "Descuento_Venta_Articulo"
            ' The article query becomes a subquery aliased tmp. Each of its rows yields one
            ' inserted row, with Articulo_Id taken from its Id alias and the other three values
            ' constant; Descuento_Porcentaje is not written.
            _Insert.From(New TFrom(_QueryArticulos, "tmp"))

            _Insert.Into("Emp_ID", New TValue(pParam.Empresa))
            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))     'Def33610
            _Insert.Into("Articulo_Id", New TField("tmp", "Id"))

            If _Insert.Execute Then
                _Insert.Clear()
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insertar_Articulos")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Result = False
        End Try
        Return _Result
    End Function

#End Region

    ''' <summary>
    ''' Replaces the detail rows of the current discount with those in _Data.Tables(0). It picks the
    ''' table from _Cols.Tipo_Id, logs the existing rows in Bit_Tabla_Borrar, deletes them, then
    ''' inserts the new set. It opens no transaction; its callers run it inside one. An empty
    ''' Tables(0) leaves the discount with no detail rows of that type.
    ''' </summary>
    Private Function Salvar_Detalle(ByVal pFecha_Act As Date) As Boolean
        Dim _Insert As TInsert
        Dim _Del As TDelete
        Dim _Row As DataRow
        Dim strTablas As String

        Try
            strTablas = ""
            Select Case _Cols.Tipo_Id
                Case Is = 0
                    strTablas = "Descuento_Venta_Articulo"
                Case Is = 1
                    strTablas = "Descuento_Venta_Categoria"
                Case Is = 2
                    strTablas = "Descuento_Venta_Departamento"
                Case Is = 3
                    strTablas = "Descuento_Venta_Proveedor"
                Case Is = 6
                    strTablas = "Descuento_Venta_Tarjetas"
            End Select

            _Insert = New TInsert(_Transaccion.Conexion)
            _Insert.Table = "Bit_Tabla_Borrar"
            _Insert.Into("Tabla_Nombre", New TValue(strTablas))
            _Insert.Into("Consecutivo", New TField("Consecutivo"))
            _Insert.Into("Tabla_Fec_Borra", New TValue(Now))
            _Insert.From(New TFrom(strTablas, True))
            _Insert.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Insert.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not _Insert.Execute Then
                Throw New Exception(_Insert.MSG_Error)
            End If

            'Borrando al padre ....
            _Del = New TDelete(_Transaccion.Conexion)
            _Del.Table = strTablas

            _Del.Where(New TField("Emp_ID"), New TValue(_Cols.Emp_Id))
            _Del.Where(New TField("Descuento_ID"), New TValue(_Cols.Descuento_Id))
            If Not _Del.Execute Then
                _MsgError = _Del.MSG_Error
                Throw New Exception(_MsgError)
            End If

            Select Case _Cols.Tipo_Id
                Case Is = 0     'Articulo
                    ' Type 0 returns from inside the Select; the other types fall through their
                    ' loops to the Return True after it.
                    If Not Salvar_Articulos(pFecha_Act) Then
                        Throw New Exception(_MsgError)
                    Else
                        Return True
                    End If
                Case Is = 1   'Categoria
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaCategoriaAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Categoria"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Categoria_ID", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))     'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                Case Is = 2     ''Departamento
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaDeptoAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Departamento"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Depto_ID", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))     'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                Case Is = 3     ' proveedor
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaProveedorAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Proveedor"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Prov_id", New TValue(_Row("ID")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))     'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
                Case Is = 6     'Tarjetas
                    For Each _Row In _Data.Tables(0).Rows
                        If Not (EstaTipoTarjetaAsociadoDescuento(_Row("ID"))) Then
                            _Insert.Clear()
                            _Insert.Table = "Descuento_Venta_Tarjetas"
                            _Insert.Into("Emp_ID", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Descuento_ID", New TValue(_Cols.Descuento_Id))
                            _Insert.Into("Tarjeta_Id", New TValue(_Row("ID")))
                            ' Card rows need a Tarjeta_Porc_Desc column in Tables(0), as
                            ' ListDescuentoDetails provides; a table without it makes the lookup
                            ' throw, and the method returns False.
                            _Insert.Into("Tarjeta_Porc_Desc", New TValue(_Row("Tarjeta_Porc_Desc")))
                            _Insert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))            'Def33610
                            If Not _Insert.Execute Then
                                _MsgError = _Insert.MSG_Error
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Next
            End Select
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether card pTipoId is already attached to the current discount. A failed query is
    ''' logged and also returns False, so the callers treat a failure like 'not attached' and go on
    ''' to insert.
    ''' </summary>
    Private Function EstaTipoTarjetaAsociadoDescuento(ByVal pTipoId As Integer) As Boolean
        Dim _Query As TQuery
        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Tarjeta_Id"))
            _Query.From(New TFrom("Descuento_Venta_Tarjetas", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Tarjeta_Id"), New TValue(pTipoId))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves only the parent's Descuento_Fec_Actualizacion and leaves its other columns as they
    ''' are; the detail and branch paths call it so the parent stamp matches the rows they just
    ''' wrote.
    ''' </summary>
    Private Function Modificar_Fecha_Descuento(ByVal pFecha_Act As Date) As Boolean
        Dim _Upd As TUpdate
        Try
            _Upd = New TUpdate(_Transaccion.Conexion)
            _Upd.Table = "Descuento_Venta"
            _Upd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))            'Def33610
            _Upd.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Upd.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Upd.Execute Then
                Return True
            Else
                _MsgError = _Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every column that Insert writes except the two key columns, which serve only in the
    ''' Where. Tipo_Id is updated too, but detail rows of the previous type are neither moved nor
    ''' removed here.
    ''' </summary>
    Private Function Modificar_Descuento(ByVal pFecha_Act As DateTime) As Boolean
        Dim _Upd As TUpdate
        Try
            _Upd = New TUpdate(_Transaccion.Conexion)
            _Upd.Table = "Descuento_Venta"
            _Upd.SetValue("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _Upd.SetValue("Descuento_Nombre", New TValue(_Cols.Nombre))
            _Upd.SetValue("Descuento_Monto", New TValue(_Cols.Monto))
            _Upd.SetValue("Descuento_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Upd.SetValue("Descuento_Fecha_Final", New TValue(_Cols.Fecha_Final))
            _Upd.SetValue("Descuento_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            _Upd.SetValue("Descuento_Hora_Final", New TValue(_Cols.Hora_Final))
            _Upd.SetValue("Descuento_Dia1", New TValue(_Cols.Dia1))
            _Upd.SetValue("Descuento_Dia2", New TValue(_Cols.Dia2))
            _Upd.SetValue("Descuento_Dia3", New TValue(_Cols.Dia3))
            _Upd.SetValue("Descuento_Dia4", New TValue(_Cols.Dia4))
            _Upd.SetValue("Descuento_Dia5", New TValue(_Cols.Dia5))
            _Upd.SetValue("Descuento_Dia6", New TValue(_Cols.Dia6))
            _Upd.SetValue("Descuento_Dia7", New TValue(_Cols.Dia7))
            _Upd.SetValue("Descuento_Global", New TValue(_Cols.Descuento_Global))
            _Upd.SetValue("Descuento_Monto_Credito", New TValue(_Cols.Monto_Credito))
            _Upd.SetValue("Descuento_Aplica_Pago_Tarjeta", New TValue(_Cols.Aplica_Pago_Tarjeta))
            _Upd.SetValue("Descuento_Aplica_Cliente", New TValue(_Cols.Aplica_Cliente))
            _Upd.SetValue("Descuento_Precio", New TValue(_Cols.Precio))
            _Upd.SetValue("Descuento_Precio_Default", New TValue(_Cols.Precio_Default))
            _Upd.SetValue("Descuento_Aplica_Express", New TValue(_Cols.Aplica_Express))
            _Upd.SetValue("Descuento_Aplica_Automatico", New TValue(_Cols.Aplica_Automatico))
            _Upd.SetValue("Descuento_Monto_Tarjeta", New TValue(_Cols.Monto_Tarjeta))
            _Upd.SetValue("Descuento_Aplica_Volumen", New TValue(_Cols.Aplica_Volumen))
            _Upd.SetValue("Descuento_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            _Upd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))
            _Upd.SetValue("Descuento_Aplica_Marca_Comercial", New TValue(_Cols.Aplica_Marca_Comercial))       'Req24109 Se agrega variable para decierto por Aplica_Marca_Comercial

            _Upd.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Upd.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Upd.Execute Then
                Return True
            Else
                _MsgError = _Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the stamp on all branch rows of the current discount without changing which branches
    ''' are attached.
    ''' </summary>
    Private Function Modificar_Sucursales(ByVal pFecha_Act As DateTime) As Boolean
        Dim _Upd As TUpdate
        Try
            _Upd = New TUpdate(_Transaccion.Conexion)
            _Upd.Table = "Descuento_Venta_Sucursal"
            _Upd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))        'Def33610
            _Upd.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Upd.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Upd.Execute Then
                Return True
            Else
                _MsgError = _Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only types 0 to 3 and 6 have a detail table here. Any other Tipo_Id returns False
    ''' with a message, and every caller turns that into a rollback of its transaction.
    ''' </summary>
    Private Function Modificar_Detalle(ByVal pFecha_Act As Date) As Boolean
        Dim _Upd As TUpdate
        Try
            ' The TUpdate is built before the Select; for an unknown type the method returns
            ' before anything is executed.
            _Upd = New TUpdate(_Transaccion.Conexion)
            Select Case _Cols.Tipo_Id
                Case Is = 0     'Articulo
                    _Upd.Table = "Descuento_Venta_Articulo"
                Case Is = 1   'Categoria
                    _Upd.Table = "Descuento_Venta_Categoria"
                Case Is = 2 'Departamento
                    _Upd.Table = "Descuento_Venta_Departamento"
                Case Is = 3 'Proveedor
                    _Upd.Table = "Descuento_Venta_Proveedor"
                Case Is = 6 'Tarjetas
                    _Upd.Table = "Descuento_Venta_Tarjetas"
                Case Else
                    _MsgError = "El tipo de descuento no ha sido definido"
                    Return False
            End Select
            _Upd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))        'Def33610
            _Upd.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Upd.Where(New TField("Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Upd.Execute Then
                Return True
            Else
                _MsgError = _Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes into Bit_Tabla_Borrar the Consecutivo of the rows Remove will delete. Articles,
    ''' providers, categories and departments go through their helpers, then come the branch rows
    ''' and finally the parent row. The first failure throws and returns False, and Remove turns
    ''' that into a rollback of the log rows already written.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Dim Tablas As TBitTablaBorrar
        Dim _Query As TQuery

        Try
            ' A blank article id and a 0 for the other ids add no item condition in those helpers,
            ' so each logs all rows of the discount in its table.
            If Not (GuardarBitacoraArticuloBorrar("")) Then
                Throw New Exception(_MsgError)
            End If
            If Not (GuardarBitacoraProveedorBorrar(0)) Then
                Throw New Exception(_MsgError)
            End If
            If Not (GuardarBitacoraCategoriaBorrar(0)) Then
                Throw New Exception(_MsgError)
            End If
            If Not (GuardarBitacoraDeptoBorrar(0)) Then
                Throw New Exception(_MsgError)
            End If

            ' One TBitTablaBorrar is reused: for each row its Col fields are overwritten and
            ' Insert adds a new log row, so two branch rows give two log rows.
            Tablas = New TBitTablaBorrar(_Transaccion.Conexion)
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta_Sucursal", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta_Sucursal"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            _Query.Clear()
            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs the consecutives of the discount's article rows. A blank or whitespace pArticulo_Id
    ''' logs all of them, any other value only that article's rows. Passing Nothing makes Trim
    ''' throw, which the Catch returns as False.
    ''' </summary>
    Private Function GuardarBitacoraArticuloBorrar(ByVal pArticulo_Id As String) As Boolean
        Dim Tablas As TBitTablaBorrar
        Dim _Query As TQuery

        Try
            Tablas = New TBitTablaBorrar(_Transaccion.Conexion)
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta_Articulo", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If Not (pArticulo_Id.Trim = "") Then
                _Query.Where(New TField("A", "Articulo_Id"), New TValue(pArticulo_Id))
            End If
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta_Articulo"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only a positive pDepto_Id narrows the log to one department; 0 or a negative value logs
    ''' every department row of the discount.
    ''' </summary>
    Private Function GuardarBitacoraDeptoBorrar(ByVal pDepto_Id As Integer) As Boolean
        Dim Tablas As TBitTablaBorrar
        Dim _Query As TQuery

        Try
            Tablas = New TBitTablaBorrar(_Transaccion.Conexion)
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta_Departamento", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If pDepto_Id > 0 Then
                _Query.Where(New TField("A", "Depto_Id"), New TValue(pDepto_Id))
            End If
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta_Departamento"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Categories follow the same rule: a positive pCategoria_Id logs that category's rows only,
    ''' anything else logs all of them.
    ''' </summary>
    Private Function GuardarBitacoraCategoriaBorrar(ByVal pCategoria_Id As Integer) As Boolean
        Dim Tablas As TBitTablaBorrar
        Dim _Query As TQuery

        Try
            Tablas = New TBitTablaBorrar(_Transaccion.Conexion)
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta_Categoria", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If pCategoria_Id > 0 Then
                _Query.Where(New TField("A", "Categoria_Id"), New TValue(pCategoria_Id))
            End If
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta_Categoria"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Providers follow the same rule with pProv_Id.
    ''' </summary>
    Private Function GuardarBitacoraProveedorBorrar(ByVal pProv_Id As Integer) As Boolean
        Dim Tablas As TBitTablaBorrar
        Dim _Query As TQuery

        Try
            Tablas = New TBitTablaBorrar(_Transaccion.Conexion)
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Consecutivo"))
            _Query.From(New TFrom("Descuento_Venta_Proveedor", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))
            If pProv_Id > 0 Then
                _Query.Where(New TField("A", "Prov_Id"), New TValue(pProv_Id))
            End If
            If _Query.Open Then
                For Each _Row As DataRow In _Query.Data.Rows
                    Tablas.Col.Tabla_Nombre = "Descuento_Venta_Proveedor"
                    Tablas.Col.Consecutivo = _Row("Consecutivo")
                    If Not (Tablas.Insert) Then
                        Throw New Exception(Tablas.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the article counterpart of the other existence checks; as with them, a query failure
    ''' is logged and reported as False.
    ''' </summary>
    Private Function EstaArticuloAsociadoDescuento(ByVal pArticuloId As String) As Boolean
        Dim _Query As TQuery

        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Articulo_Id"))
            _Query.From(New TFrom("Descuento_Venta_Articulo", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Articulo_Id"), New TValue(pArticuloId))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Salvar_Detalle and Salvar_Detalle_Wizard call it before each category insert; it returns
    ''' True when the category already has a row for this discount.
    ''' </summary>
    Private Function EstaCategoriaAsociadoDescuento(ByVal pCategoria_Id As Integer) As Boolean
        Dim _Query As TQuery

        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Categoria_Id"))
            _Query.From(New TFrom("Descuento_Venta_Categoria", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Categoria_Id"), New TValue(pCategoria_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Department check, used the same way before each department insert in both refill methods.
    ''' </summary>
    Private Function EstaDeptoAsociadoDescuento(ByVal pDepto_Id As Integer) As Boolean
        Dim _Query As TQuery

        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Depto_Id"))
            _Query.From(New TFrom("Descuento_Venta_Departamento", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Depto_Id"), New TValue(pDepto_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Provider check, used the same way before each provider insert; those inserts write the id
    ''' into the column Prov_id.
    ''' </summary>
    Private Function EstaProveedorAsociadoDescuento(ByVal pProv_Id As Integer) As Boolean
        Dim _Query As TQuery

        Try
            _Query = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Prov_Id"))
            _Query.From(New TFrom("Descuento_Venta_Proveedor", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Prov_Id"), New TValue(pProv_Id))
            _Query.Where(New TField("A", "Descuento_Id"), New TValue(_Cols.Descuento_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols, so at least one row must exist, as
    ''' ListKey checks; with no rows Rows(0) throws. Emp_Id, Descuento_Id and Tipo_Id are copied
    ''' without a DBNull check, while the other columns fall back to "", False or 0 when null. The
    ''' column names here must match those ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim row As DataRow

        _Cols.Initialize()
        row = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = row("Emp_Id")
        _Cols.Descuento_Id = row("Descuento_Id")
        _Cols.Tipo_Id = row("Tipo_Id")
        _Cols.Nombre = IIf(Not IsDBNull(row("Descuento_Nombre")), row("Descuento_Nombre"), "")
        _Cols.Monto = IIf(Not IsDBNull(row("Descuento_Monto")), row("Descuento_Monto"), "")
        _Cols.Monto_Credito = IIf(Not IsDBNull(row("Descuento_Monto_Credito")), row("Descuento_Monto_Credito"), "")
        _Cols.Fecha_Inicio = IIf(Not IsDBNull(row("Descuento_Fecha_Inicio")), row("Descuento_Fecha_Inicio"), "")
        _Cols.Fecha_Final = IIf(Not IsDBNull(row("Descuento_Fecha_Final")), row("Descuento_Fecha_Final"), "")
        _Cols.Hora_Inicio = IIf(Not IsDBNull(row("Descuento_Hora_Inicio")), row("Descuento_Hora_Inicio"), "")
        _Cols.Hora_Final = IIf(Not IsDBNull(row("Descuento_Hora_Final")), row("Descuento_Hora_Final"), "")
        _Cols.Dia1 = IIf(Not IsDBNull(row("Descuento_Dia1")), row("Descuento_Dia1"), "")
        _Cols.Dia2 = IIf(Not IsDBNull(row("Descuento_Dia2")), row("Descuento_Dia2"), "")
        _Cols.Dia3 = IIf(Not IsDBNull(row("Descuento_Dia3")), row("Descuento_Dia3"), "")
        _Cols.Dia4 = IIf(Not IsDBNull(row("Descuento_Dia4")), row("Descuento_Dia4"), "")
        _Cols.Dia5 = IIf(Not IsDBNull(row("Descuento_Dia5")), row("Descuento_Dia5"), "")
        _Cols.Dia6 = IIf(Not IsDBNull(row("Descuento_Dia6")), row("Descuento_Dia6"), "")
        _Cols.Dia7 = IIf(Not IsDBNull(row("Descuento_Dia7")), row("Descuento_Dia7"), "")
        _Cols.Descuento_Global = IIf(Not IsDBNull(row("Descuento_Global")), row("Descuento_Global"), "")
        _Cols.Aplica_Pago_Tarjeta = IIf(Not IsDBNull(row("Descuento_Aplica_Pago_Tarjeta")), row("Descuento_Aplica_Pago_Tarjeta"), False)
        _Cols.Aplica_Cliente = IIf(Not IsDBNull(row("Descuento_Aplica_Cliente")), row("Descuento_Aplica_Cliente"), False)
        _Cols.Precio = IIf(Not IsDBNull(row("Descuento_Precio")), row("Descuento_Precio"), 0)
        _Cols.Precio_Default = IIf(Not IsDBNull(row("Descuento_Precio_Default")), row("Descuento_Precio_Default"), False)
        _Cols.Aplica_Express = IIf(Not IsDBNull(row("Descuento_Aplica_Express")), row("Descuento_Aplica_Express"), False)
        _Cols.Aplica_Automatico = IIf(Not IsDBNull(row("Descuento_Aplica_Automatico")), row("Descuento_Aplica_Automatico"), False)
        _Cols.Monto_Tarjeta = IIf(Not IsDBNull(row("Descuento_Monto_Tarjeta")), row("Descuento_Monto_Tarjeta"), 0)
        _Cols.Aplica_Volumen = IIf(Not IsDBNull(row("Descuento_Aplica_Volumen")), row("Descuento_Aplica_Volumen"), 0)
        _Cols.Aplica_Tipo_Cliente = IIf(Not IsDBNull(row("Descuento_Aplica_Tipo_Cliente")), row("Descuento_Aplica_Tipo_Cliente"), 0)
        _Cols.Aplica_Marca_Comercial = IIf(Not IsDBNull(row("Descuento_Aplica_Marca_Comercial")), row("Descuento_Aplica_Marca_Comercial"), 0)       '#15335 Se agrega campo Marca_Comercial

        row = Nothing
    End Sub

    ''' <summary>
    ''' Returns the next Descuento_Id for _Cols.Emp_Id as the highest existing id plus one, counted
    ''' per company. If the company's ids are 1, 2 and 9 it returns 10; if it has none it returns 1.
    ''' A failed query throws instead of returning, so callers rely on their own Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As TQuery

        Query = New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Descuento_id"), "Maximo"))
        Query.From(New TFrom("Descuento_Venta", "A", True))
        Query.Where(New TField("A", "Emp_Id"), New TValue(_Cols.Emp_Id))
        If Query.Open Then
            ' MAX over no rows comes back as one row holding DBNull rather than no row, so the
            ' first row is read without a count check and then tested for null.
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

End Class
