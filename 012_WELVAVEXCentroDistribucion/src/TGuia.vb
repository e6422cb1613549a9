Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
''' <summary>
''' Works on members that are not declared in this class: the connection and transaction wrapper
''' _Transaccion, the result DataSet _Data, the error text _MsgError and the end-of-data flag _Eof.
''' </summary>
Public Class TGuia
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the current guide's column values and its Detalle DataSet. The Col setter can replace
    ''' it outright with a TRegGuia that the caller has already filled.
    ''' </summary>
    Private _Cols As New TRegGuia
    ''' <summary>
    ''' The connection goes to the base class. Every query, insert, update and stored procedure
    ''' built below takes _Transaccion.Conexion, so all of them run on this one connection.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegGuia
        Get
            Return _Cols
        End Get
        Set(value As TRegGuia)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The header is written first because GetNext_Identity assigns Guia_id in Insert_Encabezado,
    ''' and every detail line and dispatch update in Insert_Detalle uses that Guia_id. Passing True
    ''' skips deleting old lines, since a new guide has none. If either step fails, both writes are
    ''' rolled back together.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Insert_Encabezado() Then
                ' The step's own message is rethrown, so the Catch logs that text and puts it back
                ' into _MsgError unchanged.
                Throw New Exception(_MsgError)
            End If
            If Not Insert_Detalle(True) Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Insert = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Insert = False
        End Try
    End Function
    ''' <summary>
    ''' Only the header's truck, driver, seal and notes are updated. The lines are then rebuilt:
    ''' Insert_Detalle(False) first deletes the stored lines and releases their dispatch headers,
    ''' then inserts Col.Detalle again. After this, the stored lines match Col.Detalle row for row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Update_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insert_Detalle(False) Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Modify = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Modify = False
        End Try
    End Function
    ''' <summary>
    ''' The details go before the header. Delete_Detalle also resets every dispatch header linked
    ''' through this guide's DES lines to Guia_id 0 and state AP, and that reset needs the detail
    ''' rows to still exist.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Delete_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            If Not Delete_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Remove = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Remove = False
        End Try
    End Function
    ''' <summary>
    ''' Loads one guide by Emp_id and Guia_id. When a row is found, the header goes into Col through
    ''' Record_Load and the lines go into Col.Detalle through ListDetalle. When no row is found, it
    ''' sets _Eof, stores the message "No hay datos", resets Col and returns False. When the query
    ''' itself fails, Col is left as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Guia_id"))
            Query.Selected(New TField("A", "Camion_id"))
            Query.Selected(New TField("A", "Ruta_id"))
            Query.Selected(New TField("A", "Chofer_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Suc_Origen"))
            Query.Selected(New TField("A", "Guia_Marchamo"))
            Query.Selected(New TField("A", "Guia_Observaciones"))
            Query.Selected(New TField("A", "Guia_Estado"))
            Query.Selected(New TField("A", "Guia_Fec_Crea"))
            Query.Selected(New TField("A", "Guia_Usuario_Crea"))
            Query.Selected(New TField("A", "Guia_Fec_Aplicada"))
            Query.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Query.From(New TFrom("inv_Guia_encabezado", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' _Data must be emptied before the result is added, because Record_Load reads
                    ' Tables(0) and would otherwise pick up an older table.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    ListDetalle()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resetting Col here means a failed lookup never leaves the values of a
                    ' previously loaded guide in Col.
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Call Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same header query on the current key but does not copy the row into Col. The result
    ''' stays in _Data, with zero or one row, and _Eof tells which of the two happened.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Guia_id"))
            Query.Selected(New TField("A", "Camion_id"))

            Query.Selected(New TField("A", "Chofer_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Suc_Origen"))
            Query.Selected(New TField("A", "Guia_Marchamo"))
            Query.Selected(New TField("A", "Guia_Observaciones"))
            Query.Selected(New TField("A", "Guia_Estado"))
            Query.Selected(New TField("A", "Guia_Fec_Crea"))
            Query.Selected(New TField("A", "Guia_Usuario_Crea"))
            Query.Selected(New TField("A", "Guia_Fec_Aplicada"))
            Query.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Query.From(New TFrom("inv_Guia_encabezado", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
            If Query.Open Then
                ' Unlike ListKey, an empty result still returns True; the caller has to check _Eof
                ' to tell a miss from a hit.
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Col is reset after every successful List. A ListKey or a write that follows must
                ' set Emp_id and Guia_id again.
                _Cols.Initialize()
                List = True
            Else
                Call Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                List = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function
    ''' <summary>
    ''' Calls INV_Guia_Trans_Aplicar inside its own transaction with Emp_id, Guia_id and
    ''' Usuario_Aplica taken from Col. Nothing in this class sets Usuario_Aplica, so the caller must
    ''' fill it before calling.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Aplicar_Guia() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Aplicar = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Aplicar = False
        End Try
    End Function
    ''' <summary>
    ''' No transaction is opened here. ResultData makes the procedure return a table. On success,
    ''' that table becomes the only table in _Data, under the name "Guia", so callers can find it by
    ''' name.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try

            Dim SP As New TStoreProcedure(_Transaccion.Conexion)
            SP.ResultData = True
            SP.SpName = "INV_Guia_Trans_IMP"
            SP.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Guia_id), TTipoParamSP.Input)
            If Not SP.Execute() Then
                Save_Msg(Me, SP.MSG_Error, "Imprimir")
                _MsgError = SP.MSG_Error
                Return False
            Else
                Clear()
                SP.Data.TableName = "Guia"
                _Data.Tables.Add(SP.Data)
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the guides of Col.Emp_id whose Guia_Fec_Crea falls between both dates, with both ends
    ''' included. It returns three columns: Guia, Fecha as text in the ddMMYYYY format, and Estado.
    ''' If the stored dates carry a time, a pFecha_Final at midnight leaves out rows created later
    ''' that same day.
    ''' </summary>
    Public Function Lista_x_Fechas(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
        Try
            ' Estado is built with TCase from Guia_Estado: "AP" maps to APLICADA and "LI" maps to
            ' LIQUIDADO, while GUARDADA is the value passed in for every other state.
            Dim Estado As New TCase(New TField("A", "Guia_Estado"), New TValue("GUARDADA"), "Estado")
            Estado.AddWhen(New TValue("AP"), New TValue("APLICADA"))
            Estado.AddWhen(New TValue("LI"), New TValue("LIQUIDADO"))
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Guia_Id", "Guia"))
            Query.Selected(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.ddMMYYYY, "Fecha"))
            Query.Selected(Estado)
            Query.From(New TFrom("Inv_Guia_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Guia_Fec_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            Query.Where(New TField("A", "Guia_Fec_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))

            If Query.Open Then
                Clear()
                _Data.Tables.Add(Query.Data)
                Lista_x_Fechas = True
            Else
                Save_Msg(Me, Query.MSG_Error, "Lista_x_Fechas")
                _MsgError = Query.MSG_Error
                Lista_x_Fechas = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_x_Fechas = False
        End Try
    End Function
    ''' <summary>
    ''' Runs Devolver_Articulos inside a transaction. pCaja is an Integer here but
    ''' Devolver_Articulos takes an Int16. A value above 32767, for example 40000, throws an
    ''' OverflowException when the call is made; the Catch handles it, so the method rolls back and
    ''' returns False.
    ''' </summary>
    Public Function Liquidar(pCaja As Integer, pUSuario As Integer, pBodega As Integer, dsDevoluciones As DataSet) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Devolver_Articulos(pCaja, pUSuario, pBodega, dsDevoluciones) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Liquidar = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Liquidar = False
        End Try
    End Function
    ''' <summary>
    ''' The steps run in this order: write each line's Estado from Col.Detalle, delete the stored
    ''' lot and return rows, then insert the rows from pDevoluciones. Deleting before inserting
    ''' makes each save a full replacement, so saving twice does not duplicate rows. If
    ''' Guardar_Devoluciones fails, it has already rolled back and set _MsgError, so here the error
    ''' is only logged and False is returned.
    ''' </summary>
    Public Function Guardar_Liquidacion(pDevoluciones As DataSet) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Actualizar_Estado_Detalles() Then
                Throw New Exception(_MsgError)
            End If
            If Not Eliminar_Devoluciones() Then
                Throw New Exception(_MsgError)
            End If
            If Not Guardar_Devoluciones(pDevoluciones) Then
                Call Save_Msg(Me, _MsgError, "Guardar_Liquidacion")
                Return False
            End If
            _Transaccion.Commit()
            Guardar_Liquidacion = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Guardar_Liquidacion = False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data's first table into Col. Initialize runs first, so any member
    ''' not assigned below starts from its reset value. Several column names differ from the
    ''' property names (Suc_Origen goes to Origen, Guia_Marchamo to Marchamo), so this mapping must
    ''' be kept in step with Insert_Encabezado and with the column list in ListKey.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables.Item(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Guia_id = .Item("Guia_id")
            _Cols.Camion_id = .Item("Camion_id")
            _Cols.Ruta_id = .Item("Ruta_id")
            _Cols.Chofer_id = .Item("Chofer_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Origen = .Item("Suc_Origen")
            _Cols.Marchamo = .Item("Guia_Marchamo")
            _Cols.Observaciones = .Item("Guia_Observaciones")
            _Cols.Estado = .Item("Guia_Estado")
            _Cols.Fec_Crea = .Item("Guia_Fec_Crea")
            _Cols.Usuario_Crea = .Item("Guia_Usuario_Crea")
            _Cols.Fec_Aplicada = .Item("Guia_Fec_Aplicada")
            _Cols.Usuario_Aplica = .Item("Guia_Usuario_Aplica")
        End With
    End Sub
    ''' <summary>
    ''' Returns the highest Guia_id for Col.Emp_id plus one, so each company numbers its guides
    ''' separately. For example, a current maximum of 41 gives 42. With no rows, MAX returns NULL
    ''' and the result is 1. Because the function returns a number, a failed query is reported by
    ''' throwing, and Insert catches that exception.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Guia_id"), "Maximo"))
        Query.From(New TFrom("inv_Guia_encabezado", "A", True))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' The three parameters are added without names, so their order (Emp_id, Guia_id,
    ''' Usuario_Aplica) is what matches them to the procedure's arguments.
    ''' </summary>
    Private Function Aplicar_Guia() As Boolean
        Dim SP As New TStoreProcedure(_Transaccion.Conexion)
        SP.SpName = "INV_Guia_Trans_Aplicar"
        SP.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
        SP.Param(New TValue(_Cols.Guia_id), TTipoParamSP.Input)
        SP.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)
        If Not SP.Execute() Then
            _MsgError = SP.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' The new Guia_id is written back into Col before the insert. Insert_Detalle reads it from
    ''' there, and after a successful Insert the caller can read the new key from Col.Guia_id. Every
    ''' header column comes from Col exactly as given, including Fec_Aplicada and Usuario_Aplica.
    ''' </summary>
    Private Function Insert_Encabezado() As Boolean
        Dim SQL As New TInsert(_Transaccion.Conexion)
        _Cols.Guia_id = GetNext_Identity()
        SQL.Table = "Inv_Guia_encabezado"
        SQL.Into("Emp_id", New TValue(_Cols.Emp_id))
        SQL.Into("Guia_id", New TValue(_Cols.Guia_id))
        SQL.Into("Camion_id", New TValue(_Cols.Camion_id))
        SQL.Into("Ruta_id", New TValue(_Cols.Ruta_id))
        SQL.Into("Chofer_id", New TValue(_Cols.Chofer_id))
        SQL.Into("Suc_id", New TValue(_Cols.Suc_id))
        SQL.Into("Suc_Origen", New TValue(_Cols.Origen))
        SQL.Into("Guia_Marchamo", New TValue(_Cols.Marchamo))
        SQL.Into("Guia_Observaciones", New TValue(_Cols.Observaciones))
        SQL.Into("Guia_Estado", New TValue(_Cols.Estado))
        SQL.Into("Guia_Fec_Crea", New TValue(_Cols.Fec_Crea))
        SQL.Into("Guia_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
        SQL.Into("Guia_Fec_Aplicada", New TValue(_Cols.Fec_Aplicada))
        SQL.Into("Guia_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
        If Not SQL.Execute Then
            _MsgError = SQL.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' When pNuevo is False, the stored lines are deleted first, which also releases their dispatch
    ''' headers. Then each row of Col.Detalle.Tables(0) becomes one line with Estado "E". The row's
    ''' Orden column is stored as Ruta_Orden, which is the alias ListDetalle reads it back under, so
    ''' a Detalle loaded by ListKey can be saved again without changes. An empty table inserts
    ''' nothing and returns True. A Detalle that is Nothing throws, and the caller's Catch handles
    ''' that.
    ''' </summary>
    Private Function Insert_Detalle(pNuevo As Boolean) As Boolean
        If Not pNuevo Then
            If Not Delete_Detalle() Then
                Return False
            End If
        End If
        ' Detalle_id is assigned 1..n in the row order of Detalle. Actualizar_Estado_Detalles
        ' finds each line by its document keys instead.
        Dim Linea As Integer = 1
        Dim SQL As New TInsert(_Transaccion.Conexion)
        ' Inside this function, the name Update_Encabezado refers to this TUpdate object and not
        ' to the method of the same name.
        Dim Update_Encabezado As New TUpdate(_Transaccion.Conexion)
        For Each Fila As DataRow In _Cols.Detalle.Tables(0).Rows
            ' The same insert object is reused for every row, and Clear drops the previous row's
            ' table and values before the new ones are set.
            SQL.Clear()
            SQL.Table = "Inv_Guia_Detalle"
            SQL.Into("Emp_id", New TValue(_Cols.Emp_id))
            SQL.Into("Guia_id", New TValue(_Cols.Guia_id))
            SQL.Into("Detalle_id", New TValue(Linea))
            SQL.Into("Cedi_id", New TValue(Fila.Item("Cedi_id")))
            SQL.Into("Suc_id", New TValue(Fila.Item("Suc_id")))
            SQL.Into("Tipo_id", New TValue(Fila.Item("Tipo_id")))
            SQL.Into("Documento_id", New TValue(Fila.Item("Documento_id")))
            SQL.Into("SubDocumento_id", New TValue(Fila.Item("SubDocumento_id")))
            SQL.Into("Documento_Bultos", New TValue(Fila.Item("Documento_Bultos")))
            SQL.Into("Ruta_Orden", New TValue(Fila.Item("Orden")))
            SQL.Into("Cliente_Id", New TValue(Fila.Item("Cliente_Id")))
            SQL.Into("Estado", New TValue("E"))

            If Not SQL.Execute Then
                _MsgError = SQL.MSG_Error
                Insert_Detalle = False
                Return False
            End If

            'Actualizar Encabezado del Despacho
            If Fila.Item("Tipo_id") = "DES" Then
                ' Only lines whose Tipo_id is DES reach this point. The dispatch header matched by
                ' company, CEDI, branch, Documento_id as Pedido_Id and SubDocumento_id as
                ' SubPedido_Id receives this Guia_id, Desp_Estado "CA" and the local clock time.
                Update_Encabezado.Clear()
                Update_Encabezado.Table = "INV_Despacho_Encabezado"
                Update_Encabezado.SetValue("Guia_id", New TValue(_Cols.Guia_id))
                Update_Encabezado.SetValue("Desp_Estado", New TValue("CA"))
                Update_Encabezado.SetValue("Desp_Fecha_Transporte", New TValue(Now))
                Update_Encabezado.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Update_Encabezado.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Cedi_id")))
                Update_Encabezado.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Suc_id")))
                Update_Encabezado.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Documento_id")))
                Update_Encabezado.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("SubDocumento_id")))
                If Not Update_Encabezado.Execute Then
                    _MsgError = Update_Encabezado.MSG_Error
                    Insert_Detalle = False
                    Return False
                End If
            End If
            Linea += 1
        Next
        Insert_Detalle = True
    End Function
    ''' <summary>
    ''' Changes only Camion_id, Chofer_id, Guia_Marchamo and Guia_Observaciones. Route, branch,
    ''' state and the audit columns keep the values written by Insert_Encabezado.
    ''' </summary>
    Private Function Update_Encabezado() As Boolean
        Dim SQL As New TUpdate(_Transaccion.Conexion)
        SQL.Table = "Inv_Guia_encabezado"
        SQL.SetValue("Camion_id", New TValue(_Cols.Camion_id))
        SQL.SetValue("Chofer_id", New TValue(_Cols.Chofer_id))
        SQL.SetValue("Guia_Marchamo", New TValue(_Cols.Marchamo))
        SQL.SetValue("Guia_Observaciones", New TValue(_Cols.Observaciones))
        SQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        SQL.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not SQL.Execute Then
            _MsgError = SQL.MSG_Error
            Update_Encabezado = False
        Else
            Update_Encabezado = True
        End If
    End Function
    ''' <summary>
    ''' Deletes the header by key. Remove calls it only after Delete_Detalle has succeeded.
    ''' </summary>
    Private Function Delete_Encabezado() As Boolean
        Dim SQL As New TDelete(_Transaccion.Conexion)
        SQL.Table = "inv_Guia_encabezado"
        SQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        SQL.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not SQL.Execute Then
            _MsgError = SQL.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' This step undoes the link that Insert_Detalle stamped. Each dispatch header joined to one of
    ''' this guide's DES lines gets Guia_id 0 and Desp_Estado "AP". The join reads Inv_Guia_Detalle,
    ''' so it must run before the lines are deleted below; reversing the order would leave those
    ''' dispatch headers pointing at a guide with no lines.
    ''' </summary>
    Private Function Delete_Detalle() As Boolean
        Dim SQL As New TDelete(_Transaccion.Conexion)
        Dim Reversar_Despachos As New TUpdate(_Transaccion.Conexion)
        Reversar_Despachos.Table = "INV_Despacho_Encabezado"
        Reversar_Despachos.SetValue("Guia_id", New TValue(0))
        Reversar_Despachos.SetValue("Desp_Estado", New TValue("AP"))
        Reversar_Despachos.From(New TFrom("Inv_Guia_Detalle", "B", True))
        Reversar_Despachos.From(New TFrom("INV_Despacho_Encabezado", "A", True))
        Reversar_Despachos.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Reversar_Despachos.Where(New TField("B", "Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        Reversar_Despachos.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TValue("DES"))
        Reversar_Despachos.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Reversar_Despachos.Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
        Reversar_Despachos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        Reversar_Despachos.Where(New TField("B", "Documento_id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
        Reversar_Despachos.Where(New TField("B", "SubDocumento_id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))
        ' If the reset fails, the function stops before any line is deleted.
        If Not Reversar_Despachos.Execute Then
            _MsgError = Reversar_Despachos.MSG_Error
            Delete_Detalle = False
            Exit Function
        End If

        SQL.Table = "Inv_Guia_Detalle"
        SQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        SQL.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not SQL.Execute Then
            _MsgError = SQL.MSG_Error
            Delete_Detalle = False
            Exit Function
        Else
            Delete_Detalle = True
        End If
    End Function
    ''' <summary>
    ''' Rebuilds Col.Detalle as a single table from Sucursal, Inv_Guia_Detalle,
    ''' INV_Despacho_Encabezado and Cliente. Only lines with Tipo_id DES are returned, and because
    ''' every table is matched by equality, a line with no matching dispatch header, branch or
    ''' customer is left out. TConcat builds the Suc_Nombre display column from the customer's
    ''' Cliente_Id and Cliente_Nombre with " - " between them. Aliases such as Orden and Cliente_Id
    ''' match the names Insert_Detalle reads.
    ''' </summary>
    Private Sub ListDetalle()
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TField("A", "Emp_id"))
        Query.Selected(New TField("A", "Cedi_id"))
        Query.Selected(New TField("A", "Suc_id"))
        Query.Selected(New TField("A", "Tipo_id"))
        Query.Selected(New TConcat("C", "Cliente_Id", "C", "Cliente_Nombre", "Suc_Nombre", " - "))
        Query.Selected(New TField("A", "Documento_id"))
        Query.Selected(New TField("A", "SubDocumento_id"))
        Query.Selected(New TField("B", "Desp_Despachado_Lineas", "Despachado_Lineas"))
        Query.Selected(New TField("B", "Desp_Despachado_Cantidad", "Despachado_Cantidad"))
        Query.Selected(New TField("A", "Documento_Bultos"))
        Query.Selected(New TField("A", "Ruta_Orden", "Orden"))
        Query.Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
        Query.Selected(New TField("A", "Estado", "Estado"))
        Query.From(New TFrom("Sucursal", "S", True))
        Query.From(New TFrom("Inv_Guia_Detalle", "A", True))
        Query.From(New TFrom("INV_Despacho_Encabezado", "B", True))
        Query.From(New TFrom("Cliente", "C", True))
        Query.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
        Query.Where(New TField("A", "Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        Query.Where(New TField("A", "Tipo_id"), OperadoresFiltros.Igual, New TValue("DES"))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
        Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Query.Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_id"))
        Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
        Query.Where(New TField("B", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Documento_id"))
        Query.Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubDocumento_id"))
        Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Query.Where(New TField("C", "Cliente_id"), OperadoresFiltros.Igual, New TField("B", "Cliente_id"))
        ' If the query fails, Detalle is left unchanged and no error is recorded, so ListKey still
        ' returns True.
        If Query.Open Then
            ' An existing DataSet is emptied and reused rather than replaced, so any other
            ' reference to the same object sees the new lines.
            If _Cols.Detalle Is Nothing Then
                _Cols.Detalle = New DataSet
            Else
                _Cols.Detalle.Tables.Clear()
            End If
            _Cols.Detalle.Tables.Add(Query.Data)
        End If
    End Sub
    ''' <summary>
    ''' Creates an empty table for the goods returned on one order. The column names must match what
    ''' Obtener_Devoluciones fills and what Guardar_Devoluciones reads. Reads written as "CEDI_id"
    ''' or "SubPedido_id" still find these columns, because DataTable falls back to a
    ''' case-insensitive match on column names.
    ''' </summary>
    Private Function Crear_Tabla_Dev(pNombreTabla As String) As DataTable
        Crear_Tabla_Dev = New DataTable(pNombreTabla)
        With Crear_Tabla_Dev.Columns
            .Add("Emp_Id", Type.GetType("System.Int16"))
            .Add("Suc_Id", Type.GetType("System.Int16"))
            .Add("CEDI_Id", Type.GetType("System.Int16"))
            .Add("Pedido_Id", Type.GetType("System.Int32"))
            .Add("Subpedido_Id", Type.GetType("System.Int32"))
            .Add("Id", Type.GetType("System.String"))
            .Add("Nombre", Type.GetType("System.String"))
            .Add("Pedida", Type.GetType("System.Decimal"))
            .Add("Devuelto", Type.GetType("System.Decimal"))
            .Add("Aplica_Lote", Type.GetType("System.Boolean"))
            .Add("Vence", Type.GetType("System.Boolean"))
            .Add("Dias_Vence", Type.GetType("System.Int32"))
        End With
    End Function
    ''' <summary>
    ''' Creates the same kind of table for the lots of one order. Guardar_Devoluciones reads
    ''' Articulo_Id, Lote, Cantidad, Vence and Fecha_Vencimiento from it.
    ''' </summary>
    Private Function Crear_Tabla_Dev_Lotes(pNombreTabla As String) As DataTable
        Crear_Tabla_Dev_Lotes = New DataTable(pNombreTabla)
        With Crear_Tabla_Dev_Lotes.Columns
            .Add("Emp_Id", Type.GetType("System.Int16"))
            .Add("Suc_Id", Type.GetType("System.Int16"))
            .Add("Cedi_Id", Type.GetType("System.Int16"))
            .Add("Pedido_Id", Type.GetType("System.Int32"))
            .Add("Subpedido_Id", Type.GetType("System.Int32"))
            .Add("Articulo_Id", Type.GetType("System.String"))
            .Add("Lote", Type.GetType("System.String"))
            .Add("Cantidad", Type.GetType("System.Decimal"))
            .Add("Fecha_Vencimiento", Type.GetType("System.DateTime"))
            .Add("Vence", Type.GetType("System.Boolean"))
        End With
    End Function
    ''' <summary>
    ''' Sets the Col key from the parameters, then reads the returned articles of the guide for one
    ''' CEDI. They are joined to Inv_Despacho_Detalle for the ordered quantity and to Articulo for
    ''' the lot and expiry flags. The result is sorted by Pedido_Id and SubPedido_Id, and each run
    ''' of equal keys becomes one table appended to _Data. _Data is not cleared first, and adding a
    ''' table whose name is already present throws, so _Data must not already hold tables for this
    ''' guide.
    ''' </summary>
    Public Function Obtener_Devoluciones(pEmp_Id As Integer, pGuia_Id As Integer, pCedi_Id As Integer) As Boolean
        Try
            _Cols.Emp_id = pEmp_Id
            _Cols.Guia_id = pGuia_Id
            If IsNothing(_Cols.Detalle) Then _Cols.Detalle = New DataSet

            'por ahora no vamos hacer nada, solo mostraramos las devoluciones.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Linea As Integer = 0
            Dim Linea_Sub As Integer = 0
            Query.Selected(New TField("C", "Articulo_Id", "Id"))
            Query.Selected(New TField("C", "Articulo_Nombre", "Nombre"))
            Query.Selected(New TField("B", "Detalle_Cantidad_Pedida", "Pedida"))
            Query.Selected(New TField("A", "Cantidad_Devuelta", "Devuelto"))
            Query.Selected(New TField("A", "Cedi_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Pedido_id"))
            Query.Selected(New TField("A", "SubPedido_id"))
            Query.Selected(New TField("C", "Articulo_Aplica_Lote"))
            Query.Selected(New TField("C", "Articulo_Vence"))
            Query.Selected(New TField("C", "Articulo_Dias_Vence"))

            Query.From(New TFrom("Inv_Guia_Devolucion", "A", True))
            Query.From(New TFrom("Inv_Despacho_Detalle", "B", True))
            Query.From(New TFrom("Articulo", "C", True))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "Guia_id"), OperadoresFiltros.Igual, New TValue(pGuia_Id))
            Query.Where(New TField("A", "Cedi_id"), OperadoresFiltros.Igual, New TValue(pCedi_Id))

            Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("B", "Cedi_id"), OperadoresFiltros.Igual, New TField("A", "Cedi_id"))
            Query.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            Query.Where(New TField("B", "Pedido_id"), OperadoresFiltros.Igual, New TField("A", "Pedido_id"))
            Query.Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))
            Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            Query.OrdenBy(New TField("A", "Pedido_Id"), TipoOrden.Ascendente)
            Query.OrdenBy(New TField("A", "SubPedido_Id"), TipoOrden.Ascendente)

            If Not Query.Open Then
                Throw New Exception(Query.MSG_Error)
            End If

            ' Rows sorted as (10,1), (10,1), (10,2), (11,1) produce three tables holding 2, 1 and
            ' 1 rows. A new table starts whenever either key differs from the previous row's keys.
            If Query.RowCount > 0 Then
                Dim Dev As DataTable = Nothing
                Dim row As DataRow = Nothing

                For Each Fila As DataRow In Query.Data.Rows
                    If Fila("Pedido_Id") = Linea And Fila("SubPedido_Id") = Linea_Sub Then
                        row = Dev.NewRow
                        row("Emp_Id") = pEmp_Id
                        row("Suc_Id") = Fila("Suc_Id")
                        row("Cedi_Id") = Fila("Cedi_Id")
                        row("Pedido_Id") = CInt(Fila("Pedido_Id"))
                        row("Subpedido_Id") = CInt(Fila("SubPedido_Id"))
                        row("Id") = Fila("Id")
                        row("Nombre") = Fila("Nombre")
                        row("Pedida") = Fila("Pedida")
                        row("Devuelto") = Fila("Devuelto")
                        row("Aplica_Lote") = Fila("Articulo_Aplica_Lote")
                        row("Vence") = Fila("Articulo_Vence")
                        row("Dias_Vence") = Fila("Articulo_Dias_Vence")
                        Dev.Rows.Add(row)
                    Else
                        If Not IsNothing(Dev) Then
                            ' The finished group is added to _Data before Dev is pointed at a new
                            ' table for the next order.
                            _Data.Tables.Add(Dev.Copy)
                        End If
                        Linea = Fila("Pedido_Id")
                        Linea_Sub = Fila("SubPedido_Id")
                        ' The table name joins CEDI, branch, order, sub-order and guide with
                        ' dashes. For example, CEDI 1, branch 3, order 10, sub-order 2 and guide 7
                        ' give "1-3-10-2-7".
                        Dev = Crear_Tabla_Dev(Fila("Cedi_Id") & "-" & Fila("Suc_Id") & "-" & Fila("Pedido_Id") & "-" & Fila("SubPedido_Id") & "-" & pGuia_Id)
                        row = Dev.NewRow
                        row("Emp_Id") = pEmp_Id
                        row("Suc_Id") = Fila("Suc_Id")
                        row("Cedi_Id") = Fila("Cedi_Id")
                        row("Pedido_Id") = CInt(Fila("Pedido_Id"))
                        row("Subpedido_Id") = CInt(Fila("SubPedido_Id"))
                        row("Id") = Fila("Id")
                        row("Nombre") = Fila("Nombre")
                        row("Pedida") = Fila("Pedida")
                        row("Devuelto") = Fila("Devuelto")
                        row("Aplica_Lote") = Fila("Articulo_Aplica_Lote")
                        row("Vence") = Fila("Articulo_Vence")
                        row("Dias_Vence") = Fila("Articulo_Dias_Vence")
                        Dev.Rows.Add(row)
                    End If
                Next
                ' The last group is never followed by a change of key, so it has to be added here
                ' after the loop.
                If Not IsNothing(Dev) Then
                    _Data.Tables.Add(Dev.Copy)
                End If
                ' Lots are loaded only when at least one return row exists. When there are none,
                ' the method returns True and leaves _Data untouched.
                ListDetalle_Dev_Lotes()
            End If
            Obtener_Devoluciones = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Obtener_Devoluciones = False
        End Try
    End Function
    ''' <summary>
    ''' Reads the lot rows of Col's guide across all CEDIs and groups them by order and sub-order,
    ''' in the same way as Obtener_Devoluciones. If the query fails or returns no rows, nothing is
    ''' added and no error is recorded.
    ''' </summary>
    Private Sub ListDetalle_Dev_Lotes()

        Dim Query As New TQuery(_Transaccion.Conexion)
        Dim Linea As Integer = 0
        Dim Linea_Sub As Integer = 0

        Query.Selected(New TField("Emp_Id"))
        Query.Selected(New TField("Guia_Id"))
        Query.Selected(New TField("Cedi_Id"))
        Query.Selected(New TField("Suc_Id"))
        Query.Selected(New TField("Pedido_Id"))
        Query.Selected(New TField("SubPedido_Id"))
        Query.Selected(New TField("Articulo_Id"))
        Query.Selected(New TField("Lote_Numero"))
        Query.Selected(New TField("Cantidad_Devuelta"))
        Query.Selected(New TField("Lote_Vence"))
        Query.Selected(New TField("Lote_Fecha_Vencimiento"))


        Query.From(New TFrom("Inv_Guia_Devolucion_Lote", True))
        Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        Query.OrdenBy(New TField("Pedido_Id"), TipoOrden.Ascendente)
        Query.OrdenBy(New TField("SubPedido_Id"), TipoOrden.Ascendente)
        If Query.Open AndAlso Query.RowCount > 0 Then
            Dim Dev As DataTable = Nothing
            Dim row As DataRow = Nothing

            For Each Fila As DataRow In Query.Data.Rows
                If Fila("Pedido_Id") = Linea And Fila("SubPedido_Id") = Linea_Sub Then
                    row = Dev.NewRow
                    row("Emp_Id") = Fila("Emp_Id")
                    row("Suc_Id") = Fila("Suc_Id")
                    row("Cedi_Id") = Fila("Cedi_Id")
                    row("Pedido_Id") = CInt(Fila("Pedido_Id"))
                    row("Subpedido_Id") = CInt(Fila("SubPedido_Id"))
                    row("Articulo_Id") = Fila("Articulo_Id")
                    row("Lote") = Fila("Lote_Numero")
                    row("Cantidad") = Fila("Cantidad_Devuelta")
                    row("Fecha_Vencimiento") = Fila("Lote_Fecha_Vencimiento")
                    row("Vence") = Fila("Lote_Vence")
                    Dev.Rows.Add(row)
                Else
                    Linea = Fila("Pedido_Id")
                    Linea_Sub = Fila("SubPedido_Id")
                    If Not IsNothing(Dev) Then _Data.Tables.Add(Dev.Copy)
                    ' The lot table name is the return table's name with "-Lotes" added, for
                    ' example "1-3-10-2-7-Lotes". Guardar_Devoluciones depends on that suffix to
                    ' choose the target table.
                    Dev = Crear_Tabla_Dev_Lotes(Fila("Cedi_Id") & "-" & Fila("Suc_Id") & "-" & Fila("Pedido_Id") & "-" & Fila("SubPedido_Id") & "-" & _Cols.Guia_id & "-Lotes")
                    row = Dev.NewRow
                    row("Emp_Id") = Fila("Emp_Id")
                    row("Suc_Id") = Fila("Suc_Id")
                    row("Cedi_Id") = Fila("Cedi_Id")
                    row("Pedido_Id") = CInt(Fila("Pedido_Id"))
                    row("Subpedido_Id") = CInt(Fila("SubPedido_Id"))
                    row("Articulo_Id") = Fila("Articulo_Id")
                    row("Lote") = Fila("Lote_Numero")
                    row("Cantidad") = Fila("Cantidad_Devuelta")
                    row("Fecha_Vencimiento") = Fila("Lote_Fecha_Vencimiento")
                    row("Vence") = Fila("Lote_Vence")
                    Dev.Rows.Add(row)
                End If
            Next
            ' Adds the final lot group, which the loop itself never adds.
            If Not IsNothing(Dev) Then
                _Data.Tables.Add(Dev.Copy)
            End If
        End If
    End Sub
    ''' <summary>
    ''' For each line of Col.Detalle whose Estado is "P", it clears the matching dispatch header's
    ''' Guia_Id to 0 and sets Desp_Estado to "AP". This is the per-line form of the reset in
    ''' Delete_Detalle. A new TUpdate is built for each line, so no Clear is needed.
    ''' </summary>
    Private Function Actualizar_Despacho() As Boolean
        For Each Fila As DataRow In _Cols.Detalle.Tables(0).Rows
            If Fila("Estado") = "P" Then
                Dim Update_Encabezado As New TUpdate(_Transaccion.Conexion)
                Update_Encabezado.Table = "Inv_Despacho_Encabezado"
                Update_Encabezado.SetValue("Guia_Id", New TValue(0))
                Update_Encabezado.SetValue("Desp_Estado", New TValue("AP"))
                Update_Encabezado.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Update_Encabezado.Where(New TField("CEDI_id"), OperadoresFiltros.Igual, New TValue(Fila("Cedi_id")))
                Update_Encabezado.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_id")))
                Update_Encabezado.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(Fila("Documento_id")))
                Update_Encabezado.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Fila("SubDocumento_id")))
                If Not Update_Encabezado.Execute Then
                    _MsgError = Update_Encabezado.MSG_Error
                    Return False
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sets the header state to "LI", which Lista_x_Fechas shows as LIQUIDADO.
    ''' </summary>
    Private Function Actualizar_Estado_Encabezado() As Boolean
        Dim Update_Encabezado As New TUpdate(_Transaccion.Conexion)
        Update_Encabezado.Table = "Inv_Guia_encabezado"
        Update_Encabezado.SetValue("Guia_Estado", New TValue("LI"))
        Update_Encabezado.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Update_Encabezado.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not Update_Encabezado.Execute Then
            _MsgError = Update_Encabezado.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Writes each Detalle row's Estado into the stored line. Lines that have no row in Detalle
    ''' keep their current state, and if two Detalle rows share the same keys, the last one wins.
    ''' </summary>
    Private Function Actualizar_Estado_Detalles() As Boolean
        Dim Update_Detalle As New TUpdate(_Transaccion.Conexion)
        Dim Fila As DataRow
        For Each Fila In _Cols.Detalle.Tables(0).Rows
            Update_Detalle.Clear()
            Update_Detalle.Table = "Inv_Guia_Detalle"
            Update_Detalle.SetValue("Estado", New TValue(Fila("Estado")))
            Update_Detalle.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Update_Detalle.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
            Update_Detalle.Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(Fila("Cedi_id")))
            Update_Detalle.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_id")))
            Update_Detalle.Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(Fila("Tipo_id")))
            Update_Detalle.Where(New TField("Documento_id"), OperadoresFiltros.Igual, New TValue(Fila("Documento_id")))
            Update_Detalle.Where(New TField("SubDocumento_id"), OperadoresFiltros.Igual, New TValue(Fila("SubDocumento_id")))
            If Not Update_Detalle.Execute Then
                _MsgError = Update_Detalle.MSG_Error
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Lot rows are deleted before return rows, each filtered by company and guide. Clear resets
    ''' the table and filters between the two deletes, so the second one does not keep the first
    ''' one's conditions.
    ''' </summary>
    Private Function Eliminar_Devoluciones() As Boolean
        Dim Delete_Detalle As New TDelete(_Transaccion.Conexion)
        Delete_Detalle.Table = "Inv_Guia_Devolucion_Lote"
        Delete_Detalle.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Delete_Detalle.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not Delete_Detalle.Execute Then
            _MsgError = Delete_Detalle.MSG_Error
            Return False
        End If
        Delete_Detalle.Clear()
        Delete_Detalle.Table = "Inv_Guia_Devolucion"
        Delete_Detalle.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Delete_Detalle.Where(New TField("Guia_id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_id))
        If Not Delete_Detalle.Execute Then
            _MsgError = Delete_Detalle.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Walks every table in pDevoluciones. Rows of tables whose name contains "Lotes" go to
    ''' Inv_Guia_Devolucion_Lote, and all other rows go to Inv_Guia_Devolucion. Col.Usuario_Crea is
    ''' stored both as the user and as the authorizer. An empty DataSet inserts nothing and returns
    ''' True. On failure, this function rolls back the caller's transaction itself.
    ''' </summary>
    Private Function Guardar_Devoluciones(pDevoluciones As DataSet) As Boolean
        Try
            Dim I As Integer = 0
            Dim Linea As Integer = 0
            Dim Guardar As New TInsert(_Transaccion.Conexion)
            While I < pDevoluciones.Tables.Count
                Linea = 1
                Dim dt As DataTable = pDevoluciones.Tables(I)
                For Each Fila As DataRow In dt.Rows
                    Guardar.Clear()
                    ' IndexOf returns 11 for "1-3-10-2-7-Lotes", so that table is treated as lots.
                    ' It returns -1 for a plain return table name, and a name that starts with
                    ' "Lotes" gives 0, so such a table is also treated as returns.
                    If dt.TableName.IndexOf("Lotes") > 0 Then
                        Guardar.Table = "Inv_Guia_Devolucion_Lote"
                        Guardar.Into("Emp_id", New TValue(_Cols.Emp_id))
                        Guardar.Into("Guia_id", New TValue(_Cols.Guia_id))
                        Guardar.Into("Cedi_id", New TValue(Fila.Item("Cedi_id")))
                        Guardar.Into("Suc_id", New TValue(Fila.Item("Suc_id")))
                        Guardar.Into("Pedido_id", New TValue(Fila.Item("Pedido_id")))
                        Guardar.Into("SubPedido_id", New TValue(Fila.Item("SubPedido_id")))
                        Guardar.Into("Articulo_id", New TValue(Fila.Item("Articulo_Id")))
                        Guardar.Into("Lote_Numero", New TValue(Fila.Item("Lote")))
                        Guardar.Into("Detalle_Id", New TValue(Linea))
                        Guardar.Into("Cantidad_Devuelta", New TValue(Fila.Item("Cantidad")))
                        Guardar.Into("Lote_Vence", New TValue(Fila.Item("Vence")))
                        Guardar.Into("Lote_Fecha_Vencimiento", New TValue(Fila.Item("Fecha_Vencimiento")))
                        Guardar.Into("Usuario_Id", New TValue(_Cols.Usuario_Crea))
                        Guardar.Into("Usuario_Id_Autoriza", New TValue(_Cols.Usuario_Crea))
                        ' Detalle_Id numbers the lot rows 1..n within each table, because Linea is
                        ' reset to 1 each time a new table starts.
                        Linea += 1
                    Else
                        Guardar.Table = "Inv_Guia_Devolucion"
                        Guardar.Into("Emp_id", New TValue(_Cols.Emp_id))
                        Guardar.Into("Guia_id", New TValue(_Cols.Guia_id))
                        Guardar.Into("CEDI_id", New TValue(Fila.Item("CEDI_id")))
                        Guardar.Into("Suc_id", New TValue(Fila.Item("Suc_id")))
                        Guardar.Into("Pedido_id", New TValue(Fila.Item("Pedido_id")))
                        Guardar.Into("SubPedido_id", New TValue(Fila.Item("SubPedido_id")))
                        Guardar.Into("Articulo_id", New TValue(Fila.Item("Id")))
                        Guardar.Into("Cantidad_Devuelta", New TValue(Fila.Item("Devuelto")))
                    End If
                    If Not Guardar.Execute Then
                        Throw New Exception(Guardar.MSG_Error)
                    End If
                Next
                I += 1
            End While
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls Inv_Guia_Trans_Liquidar with five unnamed parameters in this order: company, cash
    ''' register, user, guide and warehouse. The order must match the procedure's arguments.
    ''' </summary>
    Private Function Devolver_Articulos(pCaja As Int16, pUsuario As Integer, pBodega As Integer, pDevoluciones As DataSet) As Boolean
        Dim sp As New TStoreProcedure(_Transaccion.Conexion)
        sp.Clear()
        sp.SpName = "Inv_Guia_Trans_Liquidar"
        sp.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
        sp.Param(New TValue(pCaja), TTipoParamSP.Input)
        sp.Param(New TValue(pUsuario), TTipoParamSP.Input)
        sp.Param(New TValue(_Cols.Guia_id), TTipoParamSP.Input)
        sp.Param(New TValue(pBodega), TTipoParamSP.Input)
        If Not sp.Execute Then
            _MsgError = sp.MSG_Error
            Return False
        Else
            Return True
        End If
    End Function
End Class
