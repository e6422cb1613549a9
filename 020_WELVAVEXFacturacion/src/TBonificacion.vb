' Maintains Bonificacion records across three tables: a header row in PV_Bonificacion_Encabezado,
' per-article rows in PV_Bonificacion_Detalle and client links in PV_Bonificacion_Cliente. Every
' statement is built on the inherited transaction's connection. The current record lives in _Cols,
' and its Emp_id plus Bonificacion_id key every modify, delete and keyed read. Insert and Modify
' write the header first and then rewrite the detail rows from _Cols.Detalles, while Remove
' deletes details, client links and header inside its own transaction. ListKey fills _Cols and its
' Detalles from the database, List and Lista search a company with an optional id or article-name
' filter, and Consultar_Clientes and Guardar_Clientes move client links between the database and
' _Data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos


Public Class TBonificacion
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the single current record: writes read from it and Record_Load fills it. List always
    ''' resets it, and ListKey resets it when no row matches.
    ''' </summary>
    Private _Cols As New TRegBonificacion
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegBonificacion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBonificacion)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts the header, then returns whatever Insertar_Detalle returns. No transaction is opened
    ''' here, unlike in Remove.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim MInsert As TInsert

        Try

            MInsert = New TInsert(Me._Transaccion.Conexion)
            MInsert.Table = "PV_Bonificacion_Encabezado"
            ' The id is taken before the Into calls and written back into _Cols, so
            ' Insertar_Detalle and the caller see the new key. GetNext_Identity filters by
            ' _Cols.Emp_id, so Emp_id must already be set; if the company's highest id is 7, both
            ' header and details get 8.
            _Cols.Bonificacion_id = Me.GetNext_Identity
            MInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            MInsert.Into("Bonificacion_id", New TValue(_Cols.Bonificacion_id))
            MInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            MInsert.Into("Bonificacion_Cantidad", New TValue(_Cols.Cantidad))
            MInsert.Into("Bonificacion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MInsert.Into("Bonificacion_Fecha_Fin", New TValue(_Cols.Fecha_Fin))
            MInsert.Into("Usuario_id", New TValue(_Cols.Usuario_id))
            ' Entry and update stamps both take the local machine's Now at insert time; Modify
            ' later refreshes only the update stamp.
            MInsert.Into("Bonificacion_Fecha_Ingreso", New TValue(Now))
            MInsert.Into("Bonificacion_Fec_Actualizacion", New TValue(Now))
            ' A failed header insert skips the details entirely.
            If MInsert.Execute Then
                Return Insertar_Detalle()
            Else
                Call Save_Msg(Me, MInsert.MSG_Error, "Insert")
                _MsgError = MInsert.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable header columns of the record keyed by _Cols.Emp_id and
    ''' Bonificacion_id, leaving the key and Bonificacion_Fecha_Ingreso as they were, then replaces
    ''' all its detail rows.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim MUpdate As TUpdate

        Try

            MUpdate = New TUpdate(Me._Transaccion.Conexion)
            MUpdate.Table = "PV_Bonificacion_Encabezado"
            MUpdate.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            MUpdate.SetValue("Bonificacion_Cantidad", New TValue(_Cols.Cantidad))
            MUpdate.SetValue("Bonificacion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MUpdate.SetValue("Bonificacion_Fecha_Fin", New TValue(_Cols.Fecha_Fin))
            MUpdate.SetValue("Usuario_id", New TValue(_Cols.Usuario_id))
            MUpdate.SetValue("Bonificacion_Fec_Actualizacion", New TValue(Now))
            MUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MUpdate.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))

            If MUpdate.Execute Then
                ' Details are not compared item by item: Modificar_Detalle deletes every detail
                ' row of the key and reinserts _Cols.Detalles, so an item dropped from that list
                ' disappears from the table.
                Return Modificar_Detalle()
            Else
                Call Save_Msg(Me, MUpdate.MSG_Error, "Modify")
                _MsgError = MUpdate.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Detail rows and client links are deleted before the header inside one transaction. Any
    ''' failure throws into the Catch, which rolls all the deletes back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim MDelete As TDelete
        Dim Op As Boolean

        Try

            Call _Transaccion.BeginTransaction()
            Op = Eliminar_Detalle()
            ' Eliminar_Detalle sets _MsgError without logging, so throwing it routes the message
            ' through the Catch, which logs it and rolls back.
            If Not Op Then Throw New Exception(_MsgError)
            MDelete = New TDelete(Me._Transaccion.Conexion)
            MDelete.Table = "PV_Bonificacion_Cliente"
            MDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MDelete.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            If Not MDelete.Execute Then Throw New Exception(MDelete.MSG_Error)
            MDelete = New TDelete(Me._Transaccion.Conexion)
            MDelete.Table = "PV_Bonificacion_Encabezado"
            MDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MDelete.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))

            If Not MDelete.Execute Then Throw New Exception(MDelete.MSG_Error)
            Call _Transaccion.Commit()
            Return True


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Call _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one record by _Cols.Emp_id and Bonificacion_id into _Cols, with the article name taken
    ''' from Articulo_Info, and then loads its detail items.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim MQuery As TQuery

        Try

            MQuery = New TQuery(Me._Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Emp_id"))
            MQuery.Selected(New TField("A", "Bonificacion_id"))
            MQuery.Selected(New TField("A", "Articulo_Id"))
            MQuery.Selected(New TField("B", "Articulo_Nombre"))
            MQuery.Selected(New TField("A", "Bonificacion_Cantidad"))
            MQuery.Selected(New TField("A", "Bonificacion_Fecha_Inicio"))
            MQuery.Selected(New TField("A", "Bonificacion_Fecha_Fin"))
            MQuery.Selected(New TField("A", "Usuario_id"))
            MQuery.Selected(New TField("A", "Bonificacion_Fecha_Ingreso"))
            ' Listing two tables with the B-to-A conditions below acts as an inner join, so a
            ' header whose article has no Articulo_Info row for the same company is reported as
            ' not found.
            MQuery.From(New TFrom("PV_Bonificacion_Encabezado", "A", True))
            MQuery.From(New TFrom("Articulo_Info", "B", True))
            MQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MQuery.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            MQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            MQuery.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            If MQuery.Open Then
                If MQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads row 0 of the first table in _Data, so the query result is
                    ' added right after Clear.
                    _Data.Tables.Add(MQuery.Data)
                    Call Record_Load()
                    Clear()
                    ' The detail result is ignored: a header with no detail rows still loads and
                    ' returns True, leaving _Cols.Detalles as an empty list.
                    Call Consultar_Detalle()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resetting _Cols keeps a previously loaded record from being taken for this
                    ' key.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, MQuery.MSG_Error, "ListKey")
                _MsgError = MQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with a display table for one company, optionally narrowed by id or exact article
    ''' name. Success with no rows still returns True and is flagged through _Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim MQuery As TQuery

        Try

            MQuery = New TQuery(Me._Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Bonificacion_id", "Id"))
            MQuery.Selected(New TField("A", "Articulo_Id", "Artículo"))
            MQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            MQuery.Selected(New TField("A", "Bonificacion_Cantidad", "Cantidad"))
            ' Dates come back as YYYYMMdd text for display, unlike Lista, which reads the raw date
            ' columns to assign into TRegBonificacion.
            MQuery.Selected(New TDateTOString(New TField("A", "Bonificacion_Fecha_Inicio"), FormatoFechas.YYYYMMdd, "Inicia"))
            MQuery.Selected(New TDateTOString(New TField("A", "Bonificacion_Fecha_Fin"), FormatoFechas.YYYYMMdd, "Finaliza"))
            MQuery.From(New TFrom("PV_Bonificacion_Encabezado", "A", True))
            MQuery.From(New TFrom("Articulo_Info", "B", True))
            MQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' TipoFiltro is tested against Id and Nombre separately, so at most one filter
            ' applies; any other value lists every record of the company.
            If Param.TipoFiltro = TParam.Id Then
                MQuery.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            MQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            MQuery.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            If Param.TipoFiltro = TParam.Nombre Then
                MQuery.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            If MQuery.Open Then
                _Eof = (MQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(MQuery.Data)
                _MsgError = ""
                ' The listed rows are not loaded into _Cols, so it is reset; ListKey is needed to
                ' load one record.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, MQuery.MSG_Error, "List")
                _MsgError = MQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the matches as TRegBonificacion objects: an empty list when nothing matches and
    ''' Nothing on any failure, so callers can tell the two apart. Only the six selected fields are
    ''' filled.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegBonificacion)
        Dim MQuery As TQuery
        Dim Listado As List(Of TRegBonificacion)

        Try

            MQuery = New TQuery(Me._Transaccion.Conexion)
            Listado = New List(Of TRegBonificacion)
            MQuery.Selected(New TField("A", "Bonificacion_id", "Id"))
            MQuery.Selected(New TField("A", "Articulo_Id", "Artículo"))
            MQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            MQuery.Selected(New TField("A", "Bonificacion_Cantidad", "Cantidad"))
            MQuery.Selected(New TField("A", "Bonificacion_Fecha_Inicio", "Inicia"))
            MQuery.Selected(New TField("A", "Bonificacion_Fecha_Fin", "Finaliza"))
            MQuery.From(New TFrom("PV_Bonificacion_Encabezado", "A", True))
            MQuery.From(New TFrom("Articulo_Info", "B", True))
            MQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                MQuery.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            MQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            MQuery.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            If Param.TipoFiltro = TParam.Nombre Then
                ' Unlike List, the name filter here uses Parecido with a TConjunto rather than an
                ' equality test.
                MQuery.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If MQuery.Open Then
                If MQuery.Data.Rows.Count > 0 Then
                    Listado = (From A In MQuery.Data.Rows Select New TRegBonificacion With {
                               .Bonificacion_id = A("Id"),
                               .Articulo_Id = A("Artículo"),
                               .Articulo_Nombre = A("Nombre"),
                               .Cantidad = A("Cantidad"),
                               .Fecha_Inicio = A("Inicia"),
                               .Fecha_Fin = A("Finaliza")
                            }).ToList
                End If
            Else
                ' Throwing sends a failed query through the Catch, so it is logged once and
                ' Nothing is returned.
                Throw New Exception(MQuery.MSG_Error)
            End If

            Return Listado

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the clients linked to the current key, with names from Cliente, as a new table in _Data
    ''' without clearing first. Its position among _Data's tables therefore depends on what is
    ''' already there, while Guardar_Clientes reads the first table.
    ''' </summary>
    Public Function Consultar_Clientes() As Boolean
        Dim MQuery As TQuery

        Try

            MQuery = New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Cliente_Id", "Id"))
            MQuery.Selected(New TField("B", "Cliente_Nombre", "Nombre"))
            MQuery.From(New TFrom("PV_Bonificacion_Cliente", "A", True))
            MQuery.From(New TFrom("Cliente", "B", True))
            MQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MQuery.Where(New TField("A", "Bonificacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            MQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MQuery.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            If MQuery.Open Then
                _Data.Tables.Add(MQuery.Data)
                Return True
            Else
                Call Save_Msg(Me, MQuery.MSG_Error, "Consultar_Clientes")
                _MsgError = MQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the current key's client links with the rows of _Data.Tables(0), reading each
    ''' client from its Id column, which matches the alias set in Consultar_Clientes. All existing
    ''' links are deleted first, so an empty table leaves the record with no clients and returns
    ''' True.
    ''' </summary>
    Public Function Guardar_Clientes() As Boolean
        Dim Mins As TInsert
        Dim Mdel As TDelete
        Dim _Reg As DataRow

        Try

            _Reg = Nothing
            Mins = New TInsert(_Transaccion.Conexion)
            Mdel = New TDelete(_Transaccion.Conexion)
            Mdel.Table = "PV_Bonificacion_Cliente"
            Mdel.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Mdel.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            If Mdel.Execute Then
                Mins.Table = "PV_Bonificacion_Cliente"
                For Each _Reg In _Data.Tables(0).Rows
                    Mins.Into("Emp_id", New TValue(_Cols.Emp_id))
                    Mins.Into("Bonificacion_id", New TValue(_Cols.Bonificacion_id))
                    Mins.Into("Cliente_Id", New TValue(_Reg("Id")))
                    Mins.Into("BC_Fec_Actualizacion", New TValue(Now))
                    If Mins.Execute Then
                        ' The one TInsert is reused for every row, so it is cleared before the
                        ' next row's values are added.
                        Mins.Clear()
                    Else
                        Call Save_Msg(Me, Mins.MSG_Error, "Guardar_Clientes")
                        _MsgError = Mins.MSG_Error
                        ' A failed insert stops the loop; rows inserted earlier in this call are
                        ' not removed here.
                        Return False
                    End If
                Next
                Return True
            Else
                Call Save_Msg(Me, Mdel.MSG_Error, "Guardar_Clientes")
                _MsgError = Mdel.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first _Data table into _Cols after resetting it. The column names are
    ''' those selected in ListKey, so the two must change together. An empty table would throw on
    ''' Rows(0), which is why ListKey calls this only after checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim _Reg As DataRow

        _Cols.Initialize()
        _Reg = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = _Reg("Emp_id")
        _Cols.Bonificacion_id = _Reg("Bonificacion_id")
        _Cols.Articulo_Id = _Reg("Articulo_Id")
        _Cols.Articulo_Nombre = _Reg("Articulo_Nombre")
        _Cols.Cantidad = _Reg("Bonificacion_Cantidad")
        _Cols.Fecha_Inicio = _Reg("Bonificacion_Fecha_Inicio")
        _Cols.Fecha_Fin = _Reg("Bonificacion_Fecha_Fin")
        _Cols.Usuario_id = _Reg("Usuario_id")
        _Cols.Fecha_Ingreso = _Reg("Bonificacion_Fecha_Ingreso")
        _Reg = Nothing
    End Sub
    ''' <summary>
    ''' Ids are numbered per company as MAX(Bonificacion_Id) + 1 within Emp_id. If the company's
    ''' highest id is 7, this returns 8. With no rows MAX yields NULL and this returns 1, and a
    ''' failed query throws with its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim MQuery As TQuery

        ' There is no Try here, so a thrown query error reaches Insert's Catch, which logs it and
        ' returns False before the header is written.
        MQuery = New TQuery(Me._Transaccion.Conexion)
        MQuery.Selected(New TMax(New TField("A", "Bonificacion_Id"), "Maximo"))
        MQuery.From(New TFrom("PV_Bonificacion_Encabezado", "A", True))
        MQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        If MQuery.Open Then
            If IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return MQuery.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(MQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Writes one PV_Bonificacion_Detalle row per item in _Cols.Detalles under the current key. An
    ''' empty list writes nothing and returns True, and a Nothing list throws in For Each and
    ''' returns False through the Catch.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Dim Minsert As TInsert

        Try

            Minsert = New TInsert(Me._Transaccion.Conexion)
            For Each Ditem As TRegBonificacionDetalle In _Cols.Detalles
                Minsert.Table = "PV_Bonificacion_Detalle"
                Minsert.Into("Emp_id", New TValue(_Cols.Emp_id))
                Minsert.Into("Bonificacion_id", New TValue(_Cols.Bonificacion_id))
                Minsert.Into("Articulo_Id", New TValue(Ditem.Articulo_Id))
                Minsert.Into("Detalle_Cantidad_Bonificada", New TValue(Ditem.Cantidad_Bonificada))
                Minsert.Into("BD_Fec_Actualizacion", New TValue(Now))
                If Minsert.Execute Then
                    Minsert.Clear()
                Else
                    Call Save_Msg(Me, Minsert.MSG_Error, "Insertar_Detalle")
                    _MsgError = Minsert.MSG_Error
                    Return False
                End If
            Next
            Return True


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes, then reinserts the details. When the delete fails the If is skipped and the
    ''' function ends without a Return, so it yields False, with _MsgError already set by
    ''' Eliminar_Detalle.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try

            If Eliminar_Detalle() Then
                Return Insertar_Detalle()
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every detail row of the current key. On failure it only sets _MsgError, without
    ''' calling Save_Msg, and leaves logging to callers such as Remove.
    ''' </summary>
    Private Function Eliminar_Detalle() As Boolean
        Dim MDelete As TDelete

        Try

            MDelete = New TDelete(Me._Transaccion.Conexion)
            MDelete.Table = "PV_Bonificacion_Detalle"
            MDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MDelete.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            If MDelete.Execute Then
                Return True
            Else
                _MsgError = MDelete.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Detalles is replaced with an empty list first, so when there are no rows or the query fails
    ''' it never keeps a previous record's items. The join with Articulo_Info drops detail rows
    ''' whose article has no info row for the company.
    ''' </summary>
    Private Function Consultar_Detalle() As Boolean
        Dim MQuery As TQuery

        Try

            _Cols.Detalles = New List(Of TRegBonificacionDetalle)
            MQuery = New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            MQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            MQuery.Selected(New TField("A", "Detalle_Cantidad_Bonificada", "Cantidad"))
            MQuery.From(New TFrom("PV_Bonificacion_Detalle", "A", True))
            MQuery.From(New TFrom("Articulo_Info", "B", True))
            MQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MQuery.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            MQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            MQuery.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            If MQuery.Open Then
                If MQuery.RowCount > 0 Then
                    _Cols.Detalles = (From A In MQuery.Data.Rows Select New TRegBonificacionDetalle With {
                                      .Articulo_Id = A("Id"),
                                      .Articulo_Nombre = A("Nombre"),
                                      .Cantidad_Bonificada = A("Cantidad")
                                      }).ToList
                    Return True
                Else
                    _MsgError = "No hay detalle"
                    Return False
                End If
            Else
                Save_Msg(Me, MQuery.MSG_Error, "Consultar Detalle")
                _MsgError = MQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
