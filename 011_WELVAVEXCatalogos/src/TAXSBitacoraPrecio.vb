' Keeps a per-company log of price and margin changes: one header row in
' AXS_Bitacora_Precio_Encabezado and detail rows in AXS_Bitacora_Precio_Detalle, each holding six
' prices and six margins for a branch and article, both before ("_Ant") and after. Insert and
' Insertar_Cambio_MargenPrecio both write the header first, because that step sets
' _Cols.BitacoraId and every detail row then carries it. ListKey loads one header into _Cols
' through Record_Load, Lista returns the headers of a company and user, and Lista_Detalle returns
' the detail of the entry whose keys are in _Cols. Restaurar_Bitacora copies the "_Ant" values
' back onto Articulo_x_Sucursal and marks the header as restored, inside one transaction. The
' shared state is _Cols, which callers fill before each call; failures come back as False or
' Nothing with the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Linq

Public Class TAXSBitacoraPrecio
    Inherits TManagerTable
    ''' <summary>
    ''' Current log header, used both as input (keys, values and the Detalle list to write) and as
    ''' output (filled by ListKey). Every query below reads its Emp_Id and BitacoraId from here.
    ''' </summary>
    Private _Cols As New TRegAxSBitacoraPrecioEncabezado

    ''' <summary>
    ''' Every query and command below runs on _Transaccion.Conexion, inherited from TManagerTable.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Get hands out the same instance, so values set through Col are the ones Insert and the other
    ''' methods read; Set swaps in a whole new record.
    ''' </summary>
    Public Property Col() As TRegAxSBitacoraPrecioEncabezado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAxSBitacoraPrecioEncabezado)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' The header is written before the detail and sets _Cols.BitacoraId to the new entry's id,
    ''' which the detail rows take as their Bitacora_Id. Returns False with
    ''' _MsgError set on the first failure.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False without touching the database or _MsgError. A logged entry is changed only
    ''' through Restaurar_Bitacora.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns False without touching the database or _MsgError, so log entries are not deleted
    ''' through this class.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Loads the single header matching _Cols.BitacoraId and _Cols.Emp_Id. Both must be set before
    ''' the call. On success the row is copied into _Cols; on no match _Cols is reset.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' The CASE turns the stored state "RE" into "RESTAURADA" and any other state into
            ' "APLICADA", aliased back to Bitacora_Estado so Record_Load can read it under the
            ' column's own name. "RE" is the value Modificar_Reversion writes.
            Dim CASO As New TCase(New TField("A", "Bitacora_Estado"), New TValue("APLICADA"), "Bitacora_Estado")
            CASO.AddWhen(New TValue("RE"), New TValue("RESTAURADA"))

            Dim SQLBitacora As New TQuery(_Transaccion.Conexion)
            SQLBitacora.Selected(New TField("A", "Bitacora_Id"))
            SQLBitacora.Selected(New TField("A", "Emp_Id"))
            SQLBitacora.Selected(New TField("A", "Usuario_Id"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Fecha"))
            SQLBitacora.Selected(CASO)
            SQLBitacora.Selected(New TField("A", "Bitacora_XML"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Fecha_Reversion"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Usuario_Reversion"))
            SQLBitacora.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
            SQLBitacora.Where("A", "Bitacora_Id", OperadoresFiltros.Igual, _Cols.BitacoraId)
            SQLBitacora.Where("A", "Emp_Id", OperadoresFiltros.Igual, _Cols.Emp_Id)

            ' A failed Open and an empty result take different paths: only a failed query goes
            ' through Save_Msg, while zero rows sets _Eof and the "No hay datos" message.
            If SQLBitacora.Open Then
                If SQLBitacora.RowCount() > 0 Then
                    _Eof = False
                    ' Clear comes before adding the result, so that Tables(0), which Record_Load
                    ' reads, is this query's table.
                    Me.Clear()
                    _Data.Tables.Add(SQLBitacora.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resets _Cols so values from an earlier load are not mistaken for the missing
                    ' entry.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, SQLBitacora.MSG_Error, "ListKey")
                _MsgError = SQLBitacora.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every header for Param.Empresa and Param.Usuario, newest Bitacora_Fecha first. No
    ''' rows gives an empty list and a failed query gives Nothing, so callers must tell the two
    ''' apart.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAxSBitacoraPrecioEncabezado)
        Try
            Dim _Temporal As New List(Of TRegAxSBitacoraPrecioEncabezado)
            ' Same CASE as in ListKey, so Estado holds "RESTAURADA" or "APLICADA" rather than the
            ' stored code.
            Dim CASO As New TCase(New TField("A", "Bitacora_Estado"), New TValue("APLICADA"), "Bitacora_Estado")
            CASO.AddWhen(New TValue("RE"), New TValue("RESTAURADA"))

            Dim SQLBitacora As New TQuery(_Transaccion.Conexion)
            SQLBitacora.Selected(New TField("A", "Bitacora_Id"))
            SQLBitacora.Selected(New TField("A", "Emp_Id"))
            SQLBitacora.Selected(New TField("A", "Usuario_Id"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Fecha"))
            SQLBitacora.Selected(CASO)
            SQLBitacora.Selected(New TField("A", "Bitacora_XML"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Fecha_Reversion"))
            SQLBitacora.Selected(New TField("A", "Bitacora_Usuario_Reversion"))
            SQLBitacora.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
            SQLBitacora.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQLBitacora.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            SQLBitacora.OrdenBy("A", "Bitacora_Fecha", TipoOrden.Descendente)

            If SQLBitacora.Open Then
                ' Rows are typed As Object, so Item is late-bound and each value is converted on
                ' assignment to the record's property. One record is built per row, keeping the
                ' query's descending date order.
                _Temporal = (From A As Object In SQLBitacora.Data.Rows
                             Select New TRegAxSBitacoraPrecioEncabezado With {.BitacoraId = A.Item("Bitacora_Id"), _
                                                    .Emp_Id = A.Item("Emp_Id"), _
                                                    .Usuario_Id = A.Item("Usuario_Id"), _
                                                    .Fecha = A.Item("Bitacora_Fecha"), _
                                                    .Estado = A.Item("Bitacora_Estado"), _
                                                    .XML = A.Item("Bitacora_XML"), _
                                                    .Fecha_Reversion = A.Item("Bitacora_Fecha_Reversion"), _
                                                    .Usuario_Reversion = A.Item("Bitacora_Usuario_Reversion")}).ToList
            Else
                Throw New Exception(SQLBitacora.MSG_Error)
            End If
            Return _Temporal
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Logs a price or margin change whose prior values sit in the table named by pTablaTemporal.
    ''' That table must have Suc_Id, Articulo_Id, Precio1_Ant to Precio6_Ant and Margen1_Ant to
    ''' Margen6_Ant columns. The header goes first so the detail step has _Cols.BitacoraId.
    ''' </summary>
    Public Function Insertar_Cambio_MargenPrecio(ByVal pTablaTemporal As String) As Boolean
        Try
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Cambio_Precios(pTablaTemporal) Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            ' _MsgError already holds the failing step's message, which is rethrown and stored
            ' again here.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail rows of the entry identified by _Cols.BitacoraId and _Cols.Emp_Id, for
    ''' example after ListKey has loaded it. No rows gives an empty list; a failed query gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista_Detalle() As List(Of TRegAxSBitacoraPrecioDetalle)
        Try
            Dim _Temporal As New List(Of TRegAxSBitacoraPrecioDetalle)
            Dim SQLDetalle As New TQuery(_Transaccion.Conexion)
            SQLDetalle.Selected(New TField("A", "Bitacora_Id"))
            SQLDetalle.Selected(New TField("A", "Detalle_Id"))
            SQLDetalle.Selected(New TField("A", "Suc_Id"))
            SQLDetalle.Selected(New TField("A", "Articulo_Id"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio1_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio2_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio3_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio4_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio5_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio6_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio1"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio2"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio3"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio4"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio5"))
            SQLDetalle.Selected(New TField("A", "Articulo_Precio6"))

            SQLDetalle.Selected(New TField("A", "Articulo_Margen1_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen2_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen3_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen4_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen5_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen6_Ant"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen1"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen2"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen3"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen4"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen5"))
            SQLDetalle.Selected(New TField("A", "Articulo_Margen6"))

            SQLDetalle.From(New TFrom("AXS_Bitacora_Precio_Detalle", "A", True))
            SQLDetalle.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.BitacoraId))
            SQLDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If SQLDetalle.Open Then
                ' Each row becomes one detail record, with the stored "_Ant" columns and the
                ' current ones copied side by side through late-bound Item access.
                _Temporal = (From A As Object In SQLDetalle.Data.Rows
                             Select New TRegAxSBitacoraPrecioDetalle With {.BitacoraId = A.Item("Bitacora_Id"), _
                                                                            .DestalleId = A.Item("Detalle_Id"), _
                                                                            .SucId = A.Item("Suc_Id"), _
                                                                            .ArticuloId = A.Item("Articulo_Id"), _
                                                                            .Precio1_Ant = A.Item("Articulo_Precio1_Ant"), _
                                                                            .Precio2_Ant = A.Item("Articulo_Precio2_Ant"), _
                                                                            .Precio3_Ant = A.Item("Articulo_Precio3_Ant"), _
                                                                            .Precio4_Ant = A.Item("Articulo_Precio4_Ant"), _
                                                                            .Precio5_Ant = A.Item("Articulo_Precio5_Ant"), _
                                                                            .Precio6_Ant = A.Item("Articulo_Precio6_Ant"), _
                                                                            .Precio1 = A.Item("Articulo_Precio1"), _
                                                                            .Precio2 = A.Item("Articulo_Precio2"), _
                                                                            .Precio3 = A.Item("Articulo_Precio3"), _
                                                                            .Precio4 = A.Item("Articulo_Precio4"), _
                                                                            .Precio5 = A.Item("Articulo_Precio5"), _
                                                                            .Precio6 = A.Item("Articulo_Precio6"), _
                                                                            .Margen1_Ant = A.Item("Articulo_Margen1_Ant"), _
                                                                            .Margen2_Ant = A.Item("Articulo_Margen2_Ant"), _
                                                                            .Margen3_Ant = A.Item("Articulo_Margen3_Ant"), _
                                                                            .Margen4_Ant = A.Item("Articulo_Margen4_Ant"), _
                                                                            .Margen5_Ant = A.Item("Articulo_Margen5_Ant"), _
                                                                            .Margen6_Ant = A.Item("Articulo_Margen6_Ant"), _
                                                                            .Margen1 = A.Item("Articulo_Margen1"), _
                                                                            .Margen2 = A.Item("Articulo_Margen2"), _
                                                                            .Margen3 = A.Item("Articulo_Margen3"), _
                                                                            .Margen4 = A.Item("Articulo_Margen4"), _
                                                                            .Margen5 = A.Item("Articulo_Margen5"), _
                                                                            .Margen6 = A.Item("Articulo_Margen6")}).ToList
            Else
                Throw New Exception(SQLDetalle.MSG_Error)
            End If
            Return _Temporal
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Detalle")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Puts back the prices and margins recorded before the change. For every detail row of this
    ''' entry, the matching Articulo_x_Sucursal row (same Suc_Id and Articulo_Id) gets the "_Ant"
    ''' values. For example, a detail for branch 2 and article 10 with Articulo_Precio1_Ant 50 sets
    ''' AXS_Precio1 to 50 on that branch's article. Detail rows with no matching article row change
    ''' nothing. _Cols.Usuario_Reversion must be set first, since Modificar_Reversion writes it.
    ''' </summary>
    Public Function Restaurar_Bitacora() As Boolean
        Try
            ' The transaction covers both the price update and the header change, so either both
            ' are kept or the catch block rolls both back.
            _Transaccion.BeginTransaction()

            Dim SQL As New TUpdate(_Transaccion.Conexion)
            SQL.Table = ("Articulo_x_Sucursal")
            ' Every price and margin column is assigned from the "_Ant" column of the same slot,
            ' so all twelve values return together.
            SQL.SetValue("AxS_Margen1", New TField("B", "Articulo_Margen1_Ant"))
            SQL.SetValue("AxS_Margen2", New TField("B", "Articulo_Margen2_Ant"))
            SQL.SetValue("AxS_Margen3", New TField("B", "Articulo_Margen3_Ant"))
            SQL.SetValue("AxS_Margen4", New TField("B", "Articulo_Margen4_Ant"))
            SQL.SetValue("AxS_Margen5", New TField("B", "Articulo_Margen5_Ant"))
            SQL.SetValue("AxS_Margen6", New TField("B", "Articulo_Margen6_Ant"))
            SQL.SetValue("AXS_Precio1", New TField("B", "Articulo_Precio1_Ant"))
            SQL.SetValue("AXS_Precio2", New TField("B", "Articulo_Precio2_Ant"))
            SQL.SetValue("AXS_Precio3", New TField("B", "Articulo_Precio3_Ant"))
            SQL.SetValue("AXS_Precio4", New TField("B", "Articulo_Precio4_Ant"))
            SQL.SetValue("AXS_Precio5", New TField("B", "Articulo_Precio5_Ant"))
            SQL.SetValue("AXS_Precio6", New TField("B", "Articulo_Precio6_Ant"))
            SQL.From(New TFrom("Articulo_x_Sucursal", "A", True))
            SQL.From(New TFrom("AXS_Bitacora_Precio_Detalle", "B", True))
            SQL.Where(New TField("B", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.BitacoraId))
            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            SQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            ' Prices are restored before the header is marked. If marking fails, the exception
            ' reaches RollBack and the restored prices are undone as well.
            If SQL.Execute() Then
                If Modificar_Reversion() Then
                    _Transaccion.Commit()
                    Return True
                Else
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Restaurar_Bitacora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into _Cols. ListKey calls it only after adding a
    ''' result with at least one row. Initialize runs first so fields not read here do not keep
    ''' earlier values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.BitacoraId = .Item("Bitacora_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Fecha = .Item("Bitacora_Fecha")
            _Cols.XML = .Item("Bitacora_XML")
            _Cols.Estado = .Item("Bitacora_Estado")
            _Cols.Fecha_Reversion = .Item("Bitacora_Fecha_Reversion")
            _Cols.Usuario_Reversion = .Item("Bitacora_Usuario_Reversion")
        End With
    End Sub

    ''' <summary>
    ''' Writes the header row. GetNext_Identity is scoped by _Cols.Emp_Id, so Emp_Id must be set
    ''' before this runs. Bitacora_Fecha takes the server's Getdate() rather than _Cols.Fecha.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)
            ' Ids are numbered per company, so the new id is computed and written with the row.
            _Cols.BitacoraId = GetNext_Identity()
            SQL.Table = "AXS_Bitacora_Precio_Encabezado"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Bitacora_Id", New TValue(_Cols.BitacoraId))
            SQL.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            SQL.Into("Bitacora_Fecha", New TField("Getdate()"))
            ' Single quotes are stripped from the XML before it is stored, so the saved text can
            ' differ from _Cols.XML.
            SQL.Into("Bitacora_XML", New TConjuntoString(Replace(_Cols.XML, "'", "")))
            SQL.Into("Bitacora_Estado", New TValue(_Cols.Estado))
            SQL.Into("Bitacora_Fecha_Reversion", New TValue(_Cols.Fecha_Reversion))
            SQL.Into("Bitacora_Usuario_Reversion", New TValue(_Cols.Usuario_Reversion))

            ' On failure the query's message is rethrown and lands in _MsgError, which Insert and
            ' Insertar_Cambio_MargenPrecio pass on.
            If SQL.Execute Then
                Return True
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one detail row per entry of _Cols.Detalle, with Detalle_Id numbered 1, 2, 3 in list
    ''' order. An empty list inserts nothing and returns True, leaving the header alone. It stops at
    ''' the first failing row; rows written before it are not removed here.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)
            Dim _
                Consecutivo As Integer = 1

            For Each _Detalle As TRegAxSBitacoraPrecioDetalle In _Cols.Detalle
                ' Table is set inside the loop so it is present again after each Clear below.
                SQL.Table = ("AXS_Bitacora_Precio_Detalle")
                SQL.Into("Bitacora_Id", New TValue(_Cols.BitacoraId))
                SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                SQL.Into("Detalle_Id", New TValue(Consecutivo))
                SQL.Into("Suc_Id", New TValue(_Detalle.SucId))
                SQL.Into("Articulo_Id", New TValue(_Detalle.ArticuloId))
                SQL.Into("Articulo_Precio1_Ant", New TValue(_Detalle.Precio1_Ant))
                SQL.Into("Articulo_Precio2_Ant", New TValue(_Detalle.Precio2_Ant))
                SQL.Into("Articulo_Precio3_Ant", New TValue(_Detalle.Precio3_Ant))
                SQL.Into("Articulo_Precio4_Ant", New TValue(_Detalle.Precio4_Ant))
                SQL.Into("Articulo_Precio5_Ant", New TValue(_Detalle.Precio5_Ant))
                SQL.Into("Articulo_Precio6_Ant", New TValue(_Detalle.Precio6_Ant))
                SQL.Into("Articulo_Precio1", New TValue(_Detalle.Precio1))
                SQL.Into("Articulo_Precio2", New TValue(_Detalle.Precio2))
                SQL.Into("Articulo_Precio3", New TValue(_Detalle.Precio3))
                SQL.Into("Articulo_Precio4", New TValue(_Detalle.Precio4))
                SQL.Into("Articulo_Precio5", New TValue(_Detalle.Precio5))
                SQL.Into("Articulo_Precio6", New TValue(_Detalle.Precio6))

                SQL.Into("Articulo_Margen1_Ant", New TValue(_Detalle.Margen1_Ant))
                SQL.Into("Articulo_Margen2_Ant", New TValue(_Detalle.Margen2_Ant))
                SQL.Into("Articulo_Margen3_Ant", New TValue(_Detalle.Margen3_Ant))
                SQL.Into("Articulo_Margen4_Ant", New TValue(_Detalle.Margen4_Ant))
                SQL.Into("Articulo_Margen5_Ant", New TValue(_Detalle.Margen5_Ant))
                SQL.Into("Articulo_Margen6_Ant", New TValue(_Detalle.Margen6_Ant))
                SQL.Into("Articulo_Margen1", New TValue(_Detalle.Margen1))
                SQL.Into("Articulo_Margen2", New TValue(_Detalle.Margen2))
                SQL.Into("Articulo_Margen3", New TValue(_Detalle.Margen3))
                SQL.Into("Articulo_Margen4", New TValue(_Detalle.Margen4))
                SQL.Into("Articulo_Margen5", New TValue(_Detalle.Margen5))
                SQL.Into("Articulo_Margen6", New TValue(_Detalle.Margen6))

                If SQL.Execute Then
                    ' Clear empties the inserted values before the next row adds its own, and the
                    ' counter moves on only after a successful insert.
                    SQL.Clear()
                    Consecutivo += 1
                Else
                    _MsgError = SQL.MSG_Error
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
    ''' Works in two statements. First an INSERT ... SELECT copies the branch, article and "_Ant"
    ''' values from the temporary table, with zeros in the new-value columns. Then an UPDATE joined
    ''' to Articulo_x_Sucursal overwrites those zeros with the article's current prices and margins.
    ''' The values logged as new are therefore whatever Articulo_x_Sucursal holds when this runs.
    ''' </summary>
    Private Function Insertar_Detalle_Cambio_Precios(ByVal pTablaTemporal As String) As Boolean
        Try
            Dim SQLTemporal As New TQuery(_Transaccion.Conexion)
            ' Row_Number is taken over all temporary rows ordered by Articulo_Id, so Detalle_Id
            ' runs 1..n. For example, articles 30, 10 and 20 get Detalle_Id 3, 1 and 2, and the
            ' same article in two branches still gets two distinct numbers.
            SQLTemporal.Selected(New TField("", "Row_Number() Over(Order By Articulo_Id) Detalle_Id"))
            SQLTemporal.Selected(New TField("TMP", "Suc_Id"))
            SQLTemporal.Selected(New TField("TMP", "Articulo_Id"))
            SQLTemporal.Selected(New TField("TMP", "Precio1_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Precio2_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Precio3_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Precio4_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Precio5_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Precio6_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen1_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen2_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen3_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen4_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen5_Ant"))
            SQLTemporal.Selected(New TField("TMP", "Margen6_Ant"))
            SQLTemporal.From(New TFrom(pTablaTemporal, "TMP", True))

            Dim SQLDetalle As New TInsert(_Transaccion.Conexion)
            SQLDetalle.Table = "AXS_Bitacora_Precio_Detalle"
            SQLDetalle.Into("Bitacora_Id", New TValue(_Cols.BitacoraId))
            SQLDetalle.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQLDetalle.Into("Detalle_Id", New TField("TMP", "Detalle_Id"))
            SQLDetalle.Into("Suc_Id", New TField("TMP", "Suc_Id"))
            SQLDetalle.Into("Articulo_Id", New TField("TMP", "Articulo_Id"))
            SQLDetalle.Into("Articulo_Precio1_Ant", New TField("TMP", "Precio1_Ant"))
            SQLDetalle.Into("Articulo_Precio2_Ant", New TField("TMP", "Precio2_Ant"))
            SQLDetalle.Into("Articulo_Precio3_Ant", New TField("TMP", "Precio3_Ant"))
            SQLDetalle.Into("Articulo_Precio4_Ant", New TField("TMP", "Precio4_Ant"))
            SQLDetalle.Into("Articulo_Precio5_Ant", New TField("TMP", "Precio5_Ant"))
            SQLDetalle.Into("Articulo_Precio6_Ant", New TField("TMP", "Precio6_Ant"))
            ' Zero placeholders, replaced by the UPDATE below. A detail row whose branch and
            ' article have no Articulo_x_Sucursal row keeps these zeros.
            SQLDetalle.Into("Articulo_Precio1", New TValue(0))
            SQLDetalle.Into("Articulo_Precio2", New TValue(0))
            SQLDetalle.Into("Articulo_Precio3", New TValue(0))
            SQLDetalle.Into("Articulo_Precio4", New TValue(0))
            SQLDetalle.Into("Articulo_Precio5", New TValue(0))
            SQLDetalle.Into("Articulo_Precio6", New TValue(0))
            SQLDetalle.Into("Articulo_Margen1_Ant", New TField("TMP", "Margen1_Ant"))
            SQLDetalle.Into("Articulo_Margen2_Ant", New TField("TMP", "Margen2_Ant"))
            SQLDetalle.Into("Articulo_Margen3_Ant", New TField("TMP", "Margen3_Ant"))
            SQLDetalle.Into("Articulo_Margen4_Ant", New TField("TMP", "Margen4_Ant"))
            SQLDetalle.Into("Articulo_Margen5_Ant", New TField("TMP", "Margen5_Ant"))
            SQLDetalle.Into("Articulo_Margen6_Ant", New TField("TMP", "Margen6_Ant"))
            SQLDetalle.Into("Articulo_Margen1", New TValue(0))
            SQLDetalle.Into("Articulo_Margen2", New TValue(0))
            SQLDetalle.Into("Articulo_Margen3", New TValue(0))
            SQLDetalle.Into("Articulo_Margen4", New TValue(0))
            SQLDetalle.Into("Articulo_Margen5", New TValue(0))
            SQLDetalle.Into("Articulo_Margen6", New TValue(0))
            ' The SELECT above is used as the insert's source under alias TMP, which is what the
            ' TField("TMP", ...) values refer to.
            SQLDetalle.From(New TFrom(SQLTemporal, "TMP"))
            If Not SQLDetalle.Execute Then Throw New Exception(SQLDetalle.MSG_Error)

            ' The inner join pairs each detail row (ASBPD) with its article row (AXS) by both
            ' Suc_Id and Articulo_Id. Only detail rows with a match get updated.
            Dim InnerAXS As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AXS", True)
            InnerAXS.Where(New TField("ASBPD", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXS", "Suc_Id"))
            InnerAXS.Where(New TField("ASBPD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))

            Dim SQLModificar As New TUpdate(_Transaccion.Conexion)
            SQLModificar.Table = "AXS_Bitacora_Precio_Detalle"
            SQLModificar.SetValue("Articulo_Precio1", New TField("AXS", "AxS_Precio1"))
            SQLModificar.SetValue("Articulo_Precio2", New TField("AXS", "AxS_Precio2"))
            SQLModificar.SetValue("Articulo_Precio3", New TField("AXS", "AxS_Precio3"))
            SQLModificar.SetValue("Articulo_Precio4", New TField("AXS", "AxS_Precio4"))
            SQLModificar.SetValue("Articulo_Precio5", New TField("AXS", "AxS_Precio5"))
            SQLModificar.SetValue("Articulo_Precio6", New TField("AXS", "AxS_Precio6"))
            SQLModificar.SetValue("Articulo_Margen1", New TField("AXS", "AxS_Margen1"))
            SQLModificar.SetValue("Articulo_Margen2", New TField("AXS", "AxS_Margen2"))
            SQLModificar.SetValue("Articulo_Margen3", New TField("AXS", "AxS_Margen3"))
            SQLModificar.SetValue("Articulo_Margen4", New TField("AXS", "AxS_Margen4"))
            SQLModificar.SetValue("Articulo_Margen5", New TField("AXS", "AxS_Margen5"))
            SQLModificar.SetValue("Articulo_Margen6", New TField("AXS", "AxS_Margen6"))
            SQLModificar.From(New TFrom("AXS_Bitacora_Precio_Detalle", "ASBPD", True))
            SQLModificar.From(InnerAXS)
            ' Limits the update to the rows just inserted for this entry's Bitacora_Id.
            SQLModificar.Where(New TField("ASBPD", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.BitacoraId))
            If Not SQLModificar.Execute Then Throw New Exception(SQLModificar.MSG_Error)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Detalle_Cambio_Precios")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the header as restored: state "RE", which ListKey and Lista show as "RESTAURADA", the
    ''' server's current time, and _Cols.Usuario_Reversion. It runs inside the transaction opened by
    ''' Restaurar_Bitacora, whose rollback also covers this update.
    ''' </summary>
    Private Function Modificar_Reversion() As Boolean
        Try
            Dim SQL As New TUpdate(_Transaccion.Conexion)
            SQL.Table = "AXS_Bitacora_Precio_Encabezado"
            SQL.SetValue("Bitacora_Estado", New TValue("RE"))
            SQL.SetValue("Bitacora_Fecha_Reversion", New TField("Getdate()"))
            SQL.SetValue("Bitacora_Usuario_Reversion", New TValue(_Cols.Usuario_Reversion))
            SQL.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.BitacoraId))

            If Not SQL.Execute Then Throw New Exception(SQL.MSG_Error)

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True without querying or loading anything; the headers are read through Lista
    ''' instead.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The next id is one more than the company's largest Bitacora_Id. For example, a maximum of 41
    ''' gives 42. A company with no entries makes MAX return NULL, which gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
        SQL.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
        SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' A failed query throws here; Insertar_Encabezado catches it and returns False with the
        ' message.
        If Not SQL.Open Then Throw New Exception(SQL.MSG_Error)
        If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then Return 1
        ' The column value is an Object, so the addition is late-bound and the result is converted
        ' to the Long return type.
        Return SQL.Data.Rows(0).Item("Maximo") + 1
    End Function
End Class
