' Reads rows from the database tables listed in PV_Sincroniza_Tablas into the shared Data set, one
' DataTable per table, narrowed to one company, branch, register and warehouse. It also records
' each register's progress per table, the last sync date and last sequence value, in
' PV_Sincroniza_Tablas_Caja. Sincronizacion_ServerToLocal_Data stores the ids in fields and then
' calls Sincronizacion_ServerToLocal_Tabla once per configured table, and that method adds rows, a
' count or a placeholder to Data. The flag overloads set _Inicial or _ObtenerCantidad around that
' same run and clear it in Finally. Failures return False with MSG_Error set and a logged message.
Imports WELVAVEX.AccesoDatos

Public Class TSincronizacion

    ''' <summary>
    ''' The result set every public read writes into. The Sinc_ServerToLocal_Tablas* methods clear
    ''' it and leave one table. Sincronizacion_ServerToLocal_Data clears it once and then gets one
    ''' table per synced table, named after that table, plus seven Apartado_* tables when Apartado
    ''' rows arrive. The Data property hands out this same instance, so a caller still holding it
    ''' sees the next call's Clear unless it swapped in its own set through the setter.
    ''' </summary>
    Protected _Data As New DataSet
    ''' <summary>
    ''' The one connection that every query, update and insert in this class is built on; the
    ''' constructor takes it as given and nothing here opens or closes it.
    ''' </summary>
    Protected _Conexion As Acceso_Generico
    ''' <summary>
    ''' Holds the last error text. After the constructor nothing resets it, so a message can still
    ''' be there after a later call that returned True. The Obtener_Apartado_* helpers also write
    ''' "No hay datos" here when a document part has no rows, and the pass still succeeds.
    ''' </summary>
    Protected _MsgError As String

    ''' <summary>
    ''' These four ids are filled at the start of each Sincronizacion_ServerToLocal_Data call and
    ''' read by Sincronizacion_ServerToLocal_Tabla. That method uses them for the progress lookup,
    ''' the per-table WHERE clauses and the Tabla_Filtros keys, so it only gives meaningful results
    ''' after the public entry point has set them.
    ''' </summary>
    Protected _Emp_id As Integer
    Protected _Suc_id As Integer
    Protected _Caja_id As Integer
    Protected _Bodega_id As Integer
    ' Set only for the length of one SincronizacionInicial_ServerToLocal_Data call or one
    ' Sincronizacion_ServerToLocal_Data call with pObtenerCantidad.
    Protected _Inicial As Boolean
    ''' <summary>
    ''' When True, Sincronizacion_ServerToLocal_Tabla still builds the full data query, but it adds
    ''' a one-row count table instead of the rows. It also leaves out the Top cap and the ordering.
    ''' </summary>
    Protected _ObtenerCantidad As Boolean


    ''' <summary>
    ''' Starts with an empty error text. _Data is already an empty DataSet from its field
    ''' initializer, so Data can be read before any sync.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        _Conexion = pConexion
        _MsgError = ""
    End Sub


    ''' <summary>
    ''' The setter lets a caller supply its own DataSet. Every later call then clears and fills that
    ''' set rather than the one created with the object.
    ''' </summary>
    Public Property Data As DataSet
        Set(value As DataSet)
            _Data = value
        End Set
        Get
            Return _Data
        End Get
    End Property

    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' Lists the name of every configured table in Tabla_Orden order, without any per-register
    ''' progress. On success _Data holds only that one table. On failure _Data keeps its previous
    ''' content, because Clear runs only after the query has opened.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas() As Boolean

        Try

            Dim _Q_Tablas As New TQuery(_Conexion)

            _Q_Tablas.Selected(New TField("A", "Tabla_Nombre"))
            _Q_Tablas.From(New TFrom("PV_Sincroniza_Tablas", "A", True))

            _Q_Tablas.OrdenBy("A", "Tabla_Orden")

            If _Q_Tablas.Open Then

                ' Clear comes before Add, so this result is the only table in _Data. Results of an
                ' earlier sync pass are dropped at this point.
                _Data.Tables.Clear()
                _Data.Tables.Add(_Q_Tablas.Data)
                Return True

            End If

            ' A query that fails to open, as opposed to one that throws, is logged under the
            ' method name and its error copied to MSG_Error. The Catch below logs ex.Source
            ' instead. Every public method here follows the same two-path pattern.
            WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Tablas.MSG_Error, "Sinc_ServerToLocal_Tablas")
            _MsgError = _Q_Tablas.MSG_Error
            Return False


        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The configured tables in Tabla_Orden order, each with this register's last sync date and
    ''' sequence (NULL for a table the register never synced). On success, _Data holds that table.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas(pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer) As Boolean

        Try

            Dim _Q_Tablas As New TQuery(_Conexion)
            ' The register filters sit in the LEFT JOIN's condition rather than in a WHERE. A
            ' configured table with no progress row for this register therefore still comes back.
            ' Moving them into the query's WHERE would drop such tables, because their B columns
            ' are NULL and NULL never equals a value.
            Dim _J_Caja As New TJoin(TTipoJoin.Left, "PV_Sincroniza_Tablas_Caja", "B", True)
            With _J_Caja
                .Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TField("B", "Tabla_Nombre"))
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                .Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
            End With

            _Q_Tablas.Selected(New TField("A", "Tabla_Nombre"))
            _Q_Tablas.Selected(New TField("B", "Tabla_Fec_Sincroniza"))
            _Q_Tablas.Selected(New TField("B", "Tabla_Consecutivo"))
            _Q_Tablas.From(New TFrom("PV_Sincroniza_Tablas", "A", True))
            _Q_Tablas.From(_J_Caja)

            _Q_Tablas.OrdenBy("A", "Tabla_Orden")

            If _Q_Tablas.Open Then
                _Data.Tables.Clear()
                _Data.Tables.Add(_Q_Tablas.Data)
                Return True
            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Tablas.MSG_Error, "Sinc_ServerToLocal_Tablas")
            _MsgError = _Q_Tablas.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The tables of one sync priority (Tabla_Prioridad: the A, B or C whose intervals the general
    ''' parameters Intervalo_Sinc_ServertoLocal_Prioridad_* hold), in Tabla_Orden order.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas_Prioridad(pPrioridad As String) As Boolean

        Try

            Dim _Q_Tablas As New TQuery(_Conexion)

            _Q_Tablas.Selected(New TField("A", "Tabla_Nombre"))
            _Q_Tablas.From(New TFrom("PV_Sincroniza_Tablas", "A", True))
            ' pPrioridad is compared exactly as passed. A priority with no configured tables opens
            ' fine and leaves an empty table in _Data.
            _Q_Tablas.Where(New TField("A", "Tabla_Prioridad"), OperadoresFiltros.Igual, New TValue(pPrioridad))

            _Q_Tablas.OrdenBy("A", "Tabla_Orden")

            If _Q_Tablas.Open Then
                _Data.Tables.Clear()
                _Data.Tables.Add(_Q_Tablas.Data)
                Return True
            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Tablas.MSG_Error, "Sinc_ServerToLocal_Tablas_Prioridad")
            _MsgError = _Q_Tablas.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same run as the overload without pObtenerCantidad. When it is True, each table comes back
    ''' as one row, Cantidad, counting the rows the pass would send, instead of the rows.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_Data(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pBodega_Id As Integer, pIntento As Integer, pTablaCampos As String, pObtenerCantidad As Boolean) As Boolean
        ' Finally clears the flag even when the run throws. A later plain call on this instance
        ' therefore returns rows again, not counts.
        _ObtenerCantidad = pObtenerCantidad
        Try
            Return Sincronizacion_ServerToLocal_Data(pTable, pEmp_id, pSuc_id, pCaja_id, pBodega_Id, pIntento, pTablaCampos)
        Finally
            _ObtenerCantidad = False
        End Try
    End Function

    ''' <summary>
    ''' The initial load of a register: the same run as Sincronizacion_ServerToLocal_Data, but
    ''' every table is read as on a first sync (1900/01/01), whatever date the register last
    ''' recorded. The stored sequence still drives batches from pIntento 2 on.
    ''' </summary>
    Public Function SincronizacionInicial_ServerToLocal_Data(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pBodega_Id As Integer, pIntento As Integer, pTablaCampos As String) As Boolean
        ' Finally puts _Inicial back to False, so the next ordinary run reads the stored dates
        ' again instead of starting every table from 1900/01/01.
        _Inicial = True
        Try
            Return Sincronizacion_ServerToLocal_Data(pTable, pEmp_id, pSuc_id, pCaja_id, pBodega_Id, pIntento, pTablaCampos)
        Finally
            _Inicial = False
        End Try
    End Function

    ''' <summary>
    ''' Sets the last sync date for one register and table. It runs an UPDATE on the four-part key
    ''' Emp_id, Suc_id, Caja_id and Tabla_Nombre, then an INSERT of that key with the date when no
    ''' row was touched. This method writes no Tabla_Consecutivo, neither on update nor on insert.
    ''' </summary>
    Public Function Sinc_ServerToLocal_ActualizaFecha(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFecha As Date) As Boolean


        Try

            Dim _Q_Modify As New TUpdate(_Conexion)
            Dim _Q_Insert As New TInsert(_Conexion)

            _Q_Modify.Table = "PV_Sincroniza_Tablas_Caja"

            _Q_Modify.SetValue("Tabla_Fec_Sincroniza", New TValue(pFecha))

            _Q_Modify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Q_Modify.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            _Q_Modify.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
            _Q_Modify.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTable))

            ' A failed UPDATE goes straight to the error branch and never reaches the insert. Only
            ' a successful UPDATE that matched nothing creates the row.
            If _Q_Modify.Execute() Then

                ' Zero affected rows means this register has no progress row for the table yet, so
                ' one is created instead. E.g. the first time a register records Articulo, the
                ' UPDATE touches 0 rows and the INSERT adds the key with pFecha.
                If _Q_Modify.RowAfected = 0 Then

                    _Q_Insert.Table = "PV_Sincroniza_Tablas_Caja"

                    _Q_Insert.Into("Emp_id", New TValue(pEmp_id))
                    _Q_Insert.Into("Suc_id", New TValue(pSuc_id))
                    _Q_Insert.Into("Caja_id", New TValue(pCaja_id))
                    _Q_Insert.Into("Tabla_Nombre", New TValue(pTable))
                    _Q_Insert.Into("Tabla_Fec_Sincroniza", New TValue(pFecha))

                    If Not _Q_Insert.Execute Then
                        WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Insert.MSG_Error, "Sinc_ServerToLocal_ActualizaFecha")
                        _MsgError = _Q_Insert.MSG_Error
                        Return False
                    End If


                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Modify.MSG_Error, "Sinc_ServerToLocal_ActualizaFecha")
                _MsgError = _Q_Modify.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function Sincronizacion_ServerToLocal_Data(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pBodega_Id As Integer, pIntento As Integer, pTablaCampos As String) As Boolean

        Try

            ' The ids go into fields before anything else, because
            ' Sincronizacion_ServerToLocal_Tabla reads them from there and not from parameters.
            _Emp_id = pEmp_id
            _Suc_id = pSuc_id
            _Caja_id = pCaja_id
            _Bodega_id = pBodega_Id

            Dim _Q_Tablas As New TQuery(_Conexion)

            _Q_Tablas.Selected(New TField("A", "Tabla_Nombre"))
            _Q_Tablas.Selected(New TField("A", "Tabla_Orden"))
            ' Tabla_Filtros, Tabla_Maximo and Tabla_Nombre_Consecutivo configure each table's
            ' filter list, batch size and sequence column, and are passed straight to the table
            ' read.
            _Q_Tablas.Selected(New TField("A", "Tabla_Filtros"))
            _Q_Tablas.Selected(New TField("A", "Tabla_Maximo"))
            _Q_Tablas.Selected(New TField("A", "Tabla_Nombre_Consecutivo"))
            _Q_Tablas.From(New TFrom("PV_Sincroniza_Tablas", "A", True))

            If pTable.ToUpper <> "TODOS" Then
                ' TUpper on the column and ToUpper on the argument make the match
                ' case-insensitive, so "articulo" selects the row named Articulo. The table read
                ' then receives the configured spelling from the row, which keeps the exact-case
                ' branch tests in Sincronizacion_ServerToLocal_Tabla matching.
                _Q_Tablas.Where(New TUpper(New TField("A", "Tabla_Nombre")), OperadoresFiltros.Igual, New TValue(pTable.ToUpper))
            End If


            _Q_Tablas.OrdenBy("A", "Tabla_Orden")

            If _Q_Tablas.Open Then

                ' Cleared once per pass. Each table call then adds its own DataTable, so after the
                ' loop _Data holds only this pass's results, in Tabla_Orden order.
                _Data.Tables.Clear()

                For Each _Fila As DataRow In _Q_Tablas.Data.Rows

                    Sincronizacion_ServerToLocal_Tabla(_Fila.Item("Tabla_Nombre"), _Fila.Item("Tabla_Filtros"), _Fila.Item("Tabla_Maximo"), _Fila.Item("Tabla_Nombre_Consecutivo"), pIntento, pTablaCampos)

                Next

                ' After the loop, a Caja_Cierre request gets one more read. It has no filters, no
                ' cap and no sequence column, and pIntento is 0, so no stored sequence is read.
                ' The read lands in the branch that selects this register's OPEN closures. This
                ' test uses the requested name, not the configured rows.
                If pTable.ToUpper = "Caja_Cierre".ToUpper Then

                    Sincronizacion_ServerToLocal_Tabla(pTable, "", 0, "", 0, pTablaCampos)

                End If

                Return True

            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Tablas.MSG_Error, "Sinc_ServerToLocal_DataAuto")
            _MsgError = _Q_Tablas.MSG_Error
            Return False


        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets both the date and the sequence for one register and table. It uses the same
    ''' update-then-insert step as Sinc_ServerToLocal_ActualizaFecha, so after a True return the row
    ''' exists with both values whether or not it existed before.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_ActualizaFecha(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFecha As Date, pConsecutivo As Long) As Boolean


        Try

            Dim _Q_Modify As New TUpdate(_Conexion)
            Dim _Q_Insert As New TInsert(_Conexion)

            _Q_Modify.Table = "PV_Sincroniza_Tablas_Caja"

            _Q_Modify.SetValue("Tabla_Fec_Sincroniza", New TValue(pFecha))
            _Q_Modify.SetValue("Tabla_Consecutivo", New TValue(pConsecutivo))

            _Q_Modify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Q_Modify.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            _Q_Modify.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
            _Q_Modify.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTable))

            ' The UPDATE must succeed before the row count means anything. A failed UPDATE reports
            ' its own error and skips the insert.
            If _Q_Modify.Execute() Then

                If _Q_Modify.RowAfected = 0 Then

                    _Q_Insert.Table = "PV_Sincroniza_Tablas_Caja"

                    _Q_Insert.Into("Emp_id", New TValue(pEmp_id))
                    _Q_Insert.Into("Suc_id", New TValue(pSuc_id))
                    _Q_Insert.Into("Caja_id", New TValue(pCaja_id))
                    _Q_Insert.Into("Tabla_Nombre", New TValue(pTable))
                    _Q_Insert.Into("Tabla_Fec_Sincroniza", New TValue(pFecha))
                    _Q_Insert.Into("Tabla_Consecutivo", New TValue(pConsecutivo))

                    If Not _Q_Insert.Execute Then
                        WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Insert.MSG_Error, "Sincronizacion_ServerToLocal_ActualizaFecha")
                        _MsgError = _Q_Insert.MSG_Error
                        Return False
                    End If


                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Modify.MSG_Error, "Sincronizacion_ServerToLocal_ActualizaFecha")
                _MsgError = _Q_Modify.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sets only the sequence. When no progress row exists, the insert writes the date 1900-01-01,
    ''' the same value Sincronizacion_ServerToLocal_Tabla starts from, so that table still counts as
    ''' never synced by date. E.g. storing 5000 for a new table makes the next pass with pIntento 2
    ''' read rows above 5000 while still applying first-sync filters such as Articulo_Activo_Venta =
    ''' 1.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_ActualizaConsecutivo(pTable As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pConsecutivo As Long) As Boolean


        Try

            Dim _Q_Modify As New TUpdate(_Conexion)
            Dim _Q_Insert As New TInsert(_Conexion)

            _Q_Modify.Table = "PV_Sincroniza_Tablas_Caja"


            _Q_Modify.SetValue("Tabla_Consecutivo", New TValue(pConsecutivo))

            _Q_Modify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Q_Modify.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            _Q_Modify.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
            _Q_Modify.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTable))

            If _Q_Modify.Execute() Then

                ' Only a missing row is created here; an existing row keeps its stored
                ' Tabla_Fec_Sincroniza and only its sequence changes.
                If _Q_Modify.RowAfected = 0 Then

                    _Q_Insert.Table = "PV_Sincroniza_Tablas_Caja"

                    _Q_Insert.Into("Emp_id", New TValue(pEmp_id))
                    _Q_Insert.Into("Suc_id", New TValue(pSuc_id))
                    _Q_Insert.Into("Caja_id", New TValue(pCaja_id))
                    _Q_Insert.Into("Tabla_Nombre", New TValue(pTable))
                    _Q_Insert.Into("Tabla_Fec_Sincroniza", New TValue("1900-01-01"))
                    _Q_Insert.Into("Tabla_Consecutivo", New TValue(pConsecutivo))

                    If Not _Q_Insert.Execute Then
                        WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Insert.MSG_Error, "Sincronizacion_ServerToLocal_ActualizaConsecutivo")
                        _MsgError = _Q_Insert.MSG_Error
                        Return False
                    End If


                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Modify.MSG_Error, "Sincronizacion_ServerToLocal_ActualizaConsecutivo")
                _MsgError = _Q_Modify.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For every row of the synced Apartado table whose Apdo_Estado is "PE", fetches that
    ''' document's header and six detail parts by its five-part key. It merges each part into one of
    ''' seven accumulating tables and then adds all seven to _Data under fixed names. Rows in any
    ''' other state add nothing, but the seven tables are added anyway and stay empty when no row
    ''' qualified.
    ''' </summary>
    Private Sub Cargar_Apartados(pDatos As DataTable)

        Dim _Q_Apartado_Detalle As New DataTable
        Dim _Q_Apartado_Detalle_Descuento As New DataTable
        Dim _Q_Apartado_Detalle_Impuestos As New DataTable
        Dim _Q_Apartado_Detalle_Promocion As New DataTable
        Dim _Q_Apartado_Detalle_Series As New DataTable
        Dim _Q_Apartado_Detalle_Observacion As New DataTable
        Dim _Q_Apartado_Encabezado As New DataTable


        For Each row As DataRow In pDatos.Rows

            ' Only PE rows pull their parts. The key values are passed from the row as they are
            ' and converted to the helpers' Integer and Long parameters at the call.
            If row("Apdo_Estado") = "PE" Then

                Dim _Detalle As DataTable
                ' The new DataTable is replaced by the helper's result at once. What matters is
                ' the Nothing check below, because each helper returns Nothing both when the part
                ' has no rows and when its query fails.
                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    ' Merge adds this document's rows for the part to the accumulating table. A
                    ' document whose part came back empty or failed simply contributes nothing.
                    _Q_Apartado_Detalle.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle_Descuento(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Detalle_Descuento.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle_Impuestos(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Detalle_Impuestos.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle_Promocion(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Detalle_Promocion.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle_Series(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Detalle_Series.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Detalle_Observacion(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Detalle_Observacion.Merge(_Detalle)

                End If

                _Detalle = New DataTable
                _Detalle = Obtener_Apartado_Encabezado(row("Emp_Id"), row("TipoDoc_id"), row("Suc_Id"), row("Caja_Id"), row("Factura_Id"))
                If Not IsNothing(_Detalle) Then
                    _Q_Apartado_Encabezado.Merge(_Detalle)

                End If

            End If

        Next


        ' The names are set only after all merges, so the tables reach _Data under these fixed
        ' names whatever names the query results carried.
        _Q_Apartado_Detalle.TableName = "Apartado_Detalle"
        _Q_Apartado_Detalle_Descuento.TableName = "Apartado_Detalle_Descuento"
        _Q_Apartado_Detalle_Impuestos.TableName = "Apartado_Detalle_Impuestos"
        _Q_Apartado_Detalle_Promocion.TableName = "Apartado_Detalle_Promocion"
        _Q_Apartado_Detalle_Series.TableName = "Apartado_Detalle_Series"
        _Q_Apartado_Detalle_Observacion.TableName = "Apartado_Detalle_Observacion"
        _Q_Apartado_Encabezado.TableName = "Apartado_Encabezado"


        ' All seven are added even when empty, so a pass that returns Apartado rows always brings
        ' these seven tables alongside it. DataSet names must be unique, so a second Apartado read
        ' in the same pass would make these Adds throw and end the pass through the caller's
        ' Catch.
        _Data.Tables.Add(_Q_Apartado_Detalle)
        _Data.Tables.Add(_Q_Apartado_Detalle_Descuento)
        _Data.Tables.Add(_Q_Apartado_Detalle_Impuestos)
        _Data.Tables.Add(_Q_Apartado_Detalle_Promocion)
        _Data.Tables.Add(_Q_Apartado_Detalle_Series)
        _Data.Tables.Add(_Q_Apartado_Detalle_Observacion)
        _Data.Tables.Add(_Q_Apartado_Encabezado)

    End Sub
    ''' <summary>
    ''' Reads one document's header from Apartado_Encabezado by Emp_Id, TipoDoc_id, Suc_Id, Caja_Id
    ''' and Factura_Id. Returns the query's own table when it has rows. When the table is empty it
    ''' returns Nothing with MSG_Error set to "No hay datos"; when the read fails it returns Nothing
    ''' with the query error set and logged. The six sibling helpers below follow this exact pattern
    ''' on their own table and columns.
    ''' </summary>
    Private Function Obtener_Apartado_Encabezado(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Tipo_Id"))
            _Q_Encabezado.Selected(New TField("A", "SubDoc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Bodega_Id"))
            _Q_Encabezado.Selected(New TField("A", "Cliente_Id"))
            _Q_Encabezado.Selected(New TField("A", "Usuario_Id"))
            _Q_Encabezado.Selected(New TField("A", "Vendedor_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Fecha"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Articulos"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Cliente"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Puntos"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Costo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Costo_Dolar"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Exento"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Exento_Bruto"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Gravado"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Gravado_Bruto"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Subtotal"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Descuento"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Descuento_Gravado"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Descuento_Exento"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Impuesto"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Total"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Saldo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            _Q_Encabezado.Selected(New TField("A", "Factura_AcumMonedero"))
            _Q_Encabezado.Selected(New TField("A", "MonederoTarj_id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Online"))
            _Q_Encabezado.Selected(New TField("A", "Operacion_id"))
            _Q_Encabezado.Selected(New TField("A", "Cierre_id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Efectivo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Tarjeta"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Cheque"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Monedero"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_NotaCredito"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Cupon"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Puntos"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Redondeo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Cedi"))
            _Q_Encabezado.Selected(New TField("A", "PreFactura_id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_FP_Apartado"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Apartado_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Gasto"))
            _Q_Encabezado.Selected(New TField("A", "CF_Tarjeta_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Cambio_Efectivo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Origen"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Vendedor"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Usuario"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Unidad_Simbolo"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Numero"))
            _Q_Encabezado.Selected(New TField("A", "Serie_id"))
            _Q_Encabezado.Selected(New TField("A", "Resolucion_id"))
            _Q_Encabezado.Selected(New TField("A", "Resolucion_Fecha"))
            _Q_Encabezado.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            _Q_Encabezado.Selected(New TField("A", "Resolucion_Doc_Final"))
            _Q_Encabezado.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            _Q_Encabezado.Selected(New TField("A", "Identificacion_Id"))
            _Q_Encabezado.Selected(New TField("A", "Identificacion_Nombre"))
            _Q_Encabezado.Selected(New TField("A", "Identificacion_Direccion"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Estado"))
            _Q_Encabezado.Selected(New TField("A", "Marca_Comercial_Id"))
            _Q_Encabezado.From(New TFrom("Apartado_Encabezado", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                ' Empty and failed reads both return Nothing. Cargar_Apartados cannot tell them
                ' apart and skips the part either way.
                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    ' An empty result is not logged, only written to MSG_Error. A document without
                    ' observations, for example, leaves "No hay datos" there after a pass that
                    ' returns True.
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Encabezado")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the document's rows from Apartado_Detalle_Descuento, with Detalle_Id and Articulo_Id
    ''' among the selected columns, on the same key and Nothing rules as
    ''' Obtener_Apartado_Encabezado.
    ''' </summary>
    Private Function Obtener_Apartado_Detalle_Descuento(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Id"))
            _Q_Encabezado.Selected(New TField("A", "Articulo_Id"))
            _Q_Encabezado.Selected(New TField("A", "Descuento_id"))
            _Q_Encabezado.Selected(New TField("A", "Descuento_Nombre"))
            _Q_Encabezado.Selected(New TField("A", "Descuento_Monto"))
            _Q_Encabezado.Selected(New TField("A", "Descuento_Porcentaje"))
            _Q_Encabezado.Selected(New TField("A", "Descuento_Origen"))

            _Q_Encabezado.From(New TFrom("Apartado_Detalle_Descuento", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle_Descuento")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the document's rows from Apartado_Detalle_Impuestos on the same key and Nothing rules
    ''' as Obtener_Apartado_Encabezado.
    ''' </summary>
    Private Function Obtener_Apartado_Detalle_Impuestos(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Id"))
            _Q_Encabezado.Selected(New TField("A", "Articulo_Id"))
            _Q_Encabezado.Selected(New TField("A", "Impuesto_Id"))
            _Q_Encabezado.Selected(New TField("A", "Impuesto_Porc"))
            _Q_Encabezado.Selected(New TField("A", "Impuesto_Cant"))
            _Q_Encabezado.Selected(New TField("A", "Impuesto_Precio"))

            _Q_Encabezado.From(New TFrom("Apartado_Detalle_Impuestos", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle_Impuestos")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the document's rows from Apartado_Detalle_Promocion on the same key and Nothing rules
    ''' as Obtener_Apartado_Encabezado.
    ''' </summary>
    Private Function Obtener_Apartado_Detalle_Promocion(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Id"))
            _Q_Encabezado.Selected(New TField("A", "Articulo_Id"))
            _Q_Encabezado.Selected(New TField("A", "Promocion_Tipo"))
            _Q_Encabezado.Selected(New TField("A", "Promocion_Id"))
            _Q_Encabezado.Selected(New TField("A", "Promocion_Nombre"))
            _Q_Encabezado.Selected(New TField("A", "Promocion_Precio"))

            _Q_Encabezado.From(New TFrom("Apartado_Detalle_Promocion", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle_Promocion")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    Private Function Obtener_Apartado_Detalle_Series(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Id"))
            _Q_Encabezado.Selected(New TField("A", "Articulo_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Serie"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Fecha"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_DiasGarantia"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Devuelto"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Fecha_Dev"))

            ' Reads Apartado_Detalle_Serie, in the singular, while Cargar_Apartados stores the
            ' merged result as Apartado_Detalle_Series.
            _Q_Encabezado.From(New TFrom("Apartado_Detalle_Serie", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle_Series")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the document's lines from Apartado_Detalle on the same key and Nothing rules as
    ''' Obtener_Apartado_Encabezado; it is the widest of the part reads.
    ''' </summary>
    Private Function Obtener_Apartado_Detalle(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Id"))
            _Q_Encabezado.Selected(New TField("A", "Articulo_Id"))
            _Q_Encabezado.Selected(New TField("A", "Bodega_Id"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Fecha"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Cantidad"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Saldo"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Costo_Unitario"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Tipo_Cambio"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Descuento_Monto"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Descuento_Porc"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Puntaje"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Total"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_AcumMonedero"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_PorcMonedero"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Regalo"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Tiene_Serie"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Gasto_Monto"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Articulo_Nombre"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Unidad_Simbolo"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Peso_Total"))
            _Q_Encabezado.Selected(New TField("A", "Detalle_Precio_Original"))

            _Q_Encabezado.From(New TFrom("Apartado_Detalle", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the document's rows from Apartado_Detalle_Observacion on the same key and Nothing
    ''' rules as Obtener_Apartado_Encabezado.
    ''' </summary>
    Private Function Obtener_Apartado_Detalle_Observacion(pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

        Try

            Dim _Encab As New DataTable
            Dim _Q_Encabezado As New TQuery(_Conexion)

            _Q_Encabezado.Selected(New TField("A", "Consecutivo"))
            _Q_Encabezado.Selected(New TField("A", "Emp_Id"))
            _Q_Encabezado.Selected(New TField("A", "TipoDoc_id"))
            _Q_Encabezado.Selected(New TField("A", "Suc_Id"))
            _Q_Encabezado.Selected(New TField("A", "Caja_Id"))
            _Q_Encabezado.Selected(New TField("A", "Factura_Id"))
            _Q_Encabezado.Selected(New TField("A", "Observ_Id"))
            _Q_Encabezado.Selected(New TField("A", "FacObs_Valor"))
            _Q_Encabezado.Selected(New TField("A", "FacObs_Fec_Actualizacion"))
            _Q_Encabezado.Selected(New TField("A", "GrupoObs_Id"))
            _Q_Encabezado.Selected(New TField("A", "Observ_Custom_Id"))
            _Q_Encabezado.Selected(New TField("A", "FacObs_Nombre"))

            _Q_Encabezado.From(New TFrom("Apartado_Detalle_Observacion", "A", True))

            _Q_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Q_Encabezado.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
            _Q_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Q_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            _Q_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))


            If _Q_Encabezado.Open Then

                If _Q_Encabezado.Data.Rows.Count > 0 Then

                    _Encab = _Q_Encabezado.Data
                    Return _Encab

                Else
                    _MsgError = "No hay datos"
                    Return Nothing

                End If

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Q_Encabezado.MSG_Error, "Obtener_Apartado_Detalle_Observacion")
                _MsgError = _Q_Encabezado.MSG_Error
                Return Nothing

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads one table for the register held in the fields. It finds where this register left off,
    ''' builds a query whose shape depends on pTable, applies the configured filters and the batch
    ''' cap, and adds a count, the rows or a one-row placeholder to _Data under pTable's name.
    ''' Branch names match exactly and unknown names fall to a generic select. A query that fails to
    ''' open is only logged and written to MSG_Error; an exception goes up to the caller.
    ''' </summary>
    Private Sub Sincronizacion_ServerToLocal_Tabla(pTable As String, pFiltros As String, pMaximo As Integer, pNombre_Consecutivo As String, pIntento As Integer, pTablaCampos As String)


        ' Branch parameters are only loaded when a Cliente_Mayoreo key shows up in the filter
        ' list.
        Dim _Params As New Welvavex.Parametros.TParametrosSucursal(_Conexion)


        Dim _Q_Datos As New TQuery(_Conexion)

        ' Tabla_Filtros is a comma-separated list of column names, and the pieces are not trimmed.
        ' "Emp_Id, Suc_Id" therefore yields " Suc_Id", which matches no key name and is treated as
        ' a date column. An empty string still splits into one empty piece, but the Trim check
        ' further down skips the loop.
        Dim _PiecesFiltros() As String = pFiltros.Split(",")
        Dim _Filtro As String

        ' 1900/01/01 stands for never synced. It stays when there is no progress row, when the
        ' progress query fails to open, or during the initial load, and every later "= 1900/01/01"
        ' test switches on the first-sync narrowing.
        Dim _FechaUltimaSinc As Date = CDate("1900/01/01")
        ' The sequence starts at 0, so without a stored value a batched read takes rows whose
        ' sequence is above 0.
        Dim _Consecutivo As Int64 = 0

        ' _Q_Datos first reads this register's progress row for the table; the same object is
        ' cleared and rebuilt as the data query afterwards.
        _Q_Datos.Clear()
        _Q_Datos.Selected(New TField("A", "Tabla_Fec_Sincroniza"))
        _Q_Datos.Selected(New TField("A", "Tabla_Consecutivo"))
        _Q_Datos.From(New TFrom("PV_Sincroniza_Tablas_Caja", "A", True))
        _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
        _Q_Datos.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
        _Q_Datos.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Caja_id))
        _Q_Datos.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTable))

        ' A progress query that fails to open is neither logged nor reported; the read simply
        ' continues with the defaults, as on a first sync.
        If _Q_Datos.Open Then

            If _Q_Datos.RowCount > 0 Then

                ' The initial load keeps 1900/01/01: every table goes as on a first sync.
                If _Inicial = False Then _FechaUltimaSinc = _Q_Datos.Data.Rows(0).Item("Tabla_Fec_Sincroniza")

                ' Only later attempts read the stored sequence. pIntento 1 always starts the
                ' sequence filter at 0, while e.g. pIntento 2 with a stored 5000 continues after
                ' 5000.
                If pIntento > 1 Then
                    _Consecutivo = _Q_Datos.Data.Rows(0).Item("Tabla_Consecutivo")
                End If

            End If

        End If

        ' A LEFT JOIN of Articulo as B on company and item. It is added only by branches that
        ' narrow a first sync to items with Articulo_Activo_Venta = 1. Their WHERE on B then also
        ' drops rows whose item has no match in Articulo, since the joined columns are NULL there.
        Dim _J_ListaPrecios As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
        With _J_ListaPrecios
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
        End With

        _Q_Datos.Clear()

        ' The branch tests compare names case-sensitively, except for Caja_Cierre. A table
        ' configured as "articulo" would therefore fall to the generic Else and get no item
        ' narrowing.
        If pTable = "Articulo" Then

            ' pTablaCampos goes in as one field expression, so it can carry a whole column list.
            ' The extra Fecha_Ult_Sinc column repeats the starting date on every returned row.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            ' A first sync only brings items active for sale. Later syncs bring changed items
            ' whatever their state, limited only by the Tabla_Filtros conditions.
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "Articulo_Equivalente" Then

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If


        ElseIf pTable = "Articulo_x_Proveedor" Then


            ' Guard query: discounts linked to a supplier that end on or after this moment
            ' yesterday. If it opens and finds none, the table is skipped and nothing is added to
            ' _Data. If it fails to open, the normal read goes ahead. E.g. at 10:00 a discount
            ' ending yesterday at 12:00 counts; one that ended two days ago does not.
            _Q_Datos.Clear()
            _Q_Datos.Selected(New TAsterisco("A"))
            _Q_Datos.From(New TFrom("Descuento_Venta", "A", True))
            _Q_Datos.From(New TFrom("Descuento_Venta_Proveedor", "B", True))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            _Q_Datos.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))


            If _Q_Datos.Open Then
                If _Q_Datos.RowCount = 0 Then
                    Exit Sub

                End If
            End If

            _Q_Datos.Clear()
            ' The read itself is a distinct select of the configured fields, narrowed on a first
            ' sync to active items like the other item tables.
            _Q_Datos.Distinct = True
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "Articulo_x_Sucursal" Then

            ' Articulo_x_Bodega joins on company, branch and item. The WHERE on AxB.Bodega_id
            ' below keeps only rows that have a matching row for this register's warehouse, so the
            ' LEFT JOIN acts as a required match.
            Dim _J_Bodega As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
            With _J_Bodega
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("AxB", "Suc_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))
            End With

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If
            _Q_Datos.From(_J_Bodega)
            _Q_Datos.Where(New TField("AxB", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Bodega_id))

        ElseIf pTable.ToUpper = "Caja_Cierre".ToUpper Then

            ' All columns of this register's closures in state "OPEN". There is no Fecha_Ult_Sinc
            ' column and no date narrowing beyond any Tabla_Filtros conditions, so every pass
            ' returns the currently open closures whatever the stored progress.
            _Q_Datos.Selected(New TAsterisco())
            _Q_Datos.From(New TFrom("Caja_Cierre", "A", True))
            _Q_Datos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            _Q_Datos.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Caja_id))
            _Q_Datos.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))

        ElseIf pTable = "Descuento_Venta" Then

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            ' The pairing with Descuento_Venta_Sucursal keeps only discounts assigned to this
            ' branch. A first sync further keeps only discounts ending on or after this moment
            ' yesterday.
            _Q_Datos.From(New TFrom("Descuento_Venta_Sucursal", "B", True))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If


        ElseIf pTable = "Descuento_Venta_Articulo" Then

            ' The branch join uses alias C because B is taken by the Articulo join. On a first
            ' sync each row also needs an active item and a parent discount, joined as D, ending
            ' on or after this moment yesterday. The C conditions below keep only discounts
            ' assigned to this branch.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "C", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("C", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))

            End If
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        ElseIf pTable = "Descuento_Venta_Articulo_Excluido" Then

            ' The remaining Descuento_Venta_* children share one shape: branch assignment through
            ' Descuento_Venta_Sucursal as B, and on a first sync the parent discount D must end on
            ' or after this moment yesterday. Unlike Descuento_Venta_Articulo they add no item
            ' filter.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then

                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Categoria" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Cliente" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Departamento" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Marca_Comercial" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Proveedor" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Descuento_Venta_Tarjetas" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Descuento As New TJoin(TTipoJoin.Left, "Descuento_Venta", "D", True)
                With _J_Descuento
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                End With
                _Q_Datos.From(_J_Descuento)
                _Q_Datos.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If


        ElseIf pTable = "Impuesto_Articulo" Then

            ' Tax rows per item: only the first sync is narrowed, to items active for sale.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "Marca_Comercial_x_Sucursal" Then

            ' Company comes from the linked Marca_Comercial row and branch from this table's own
            ' Suc_Id, with no first-sync narrowing.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Marca_Comercial", "B", True))
            _Q_Datos.Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("B", "Marca_Comercial_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))


        ElseIf pTable = "Monedero_Plan_Articulos" Then

            ' Same first-sync item narrowing as Impuesto_Articulo.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "Promocion_Cupon" Then

            ' The join conditions are repeated in the WHERE. Together with the branch conditions
            ' on B, only coupons assigned to this branch come back. A first sync also requires
            ' Promocion_Fecha_Final on or after this moment yesterday.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Cupon_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Cupon_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Cupon_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Promocion_Cupon_Articulo" Then

            ' Built like Descuento_Venta_Articulo: branch alias C, and on a first sync an active
            ' item plus a parent coupon D whose end date is on or after this moment yesterday.
            Dim _J_Cupon_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Cupon_Sucursal", "C", True)
            With _J_Cupon_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("C", "Promocion_Cupon_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

                Dim _J_Cupon As New TJoin(TTipoJoin.Left, "Promocion_Cupon", "D", True)
                With _J_Cupon
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("D", "Promocion_Cupon_Id"))
                End With
                _Q_Datos.From(_J_Cupon)
                _Q_Datos.Where(New TField("D", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If
            _Q_Datos.From(_J_Cupon_Sucursal)
            _Q_Datos.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))


        ElseIf pTable = "Promocion_Cupon_Cliente" Then


            ' Coupon clients and coupon client types use branch alias B and, on a first sync, the
            ' same parent-coupon end-date test through D.
            Dim _J_Cupon_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Cupon_Sucursal", "B", True)
            With _J_Cupon_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Cupon_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Cupon_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then

                Dim _J_Cupon As New TJoin(TTipoJoin.Left, "Promocion_Cupon", "D", True)
                With _J_Cupon
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("D", "Promocion_Cupon_Id"))
                End With
                _Q_Datos.From(_J_Cupon)
                _Q_Datos.Where(New TField("D", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Promocion_Cupon_Tipo_Cliente" Then

            Dim _J_Cupon_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Cupon_Sucursal", "B", True)
            With _J_Cupon_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Cupon_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Cupon_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                Dim _J_Cupon As New TJoin(TTipoJoin.Left, "Promocion_Cupon", "D", True)
                With _J_Cupon
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("D", "Promocion_Cupon_Id"))
                End With
                _Q_Datos.From(_J_Cupon)
                _Q_Datos.Where(New TField("D", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If

        ElseIf pTable = "Promocion_Diaria" Then

            ' Daily promotions assigned to this branch; a first sync keeps only those ending on or
            ' after this moment yesterday.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Diaria_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
            End If


        ElseIf pTable = "Promocion_Volumen" Then


            ' A first sync narrows volume promotions by Promocion_Activa = 1 rather than by an end
            ' date.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Volumen_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "Promocion_Activa"), OperadoresFiltros.Igual, New TValue(1))
            End If


        ElseIf pTable = "Promocion_Volumen_Rango" Then

            ' Rango, Cliente and Tipo_Cliente only get the branch assignment filter, with no
            ' first-sync narrowing. A first sync can therefore bring child rows of volume
            ' promotions that the parent read left out as inactive.
            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Volumen_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        ElseIf pTable = "Promocion_Volumen_Cliente" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Volumen_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        ElseIf pTable = "Promocion_Volumen_Tipo_Cliente" Then

            Dim _J_Sucursal As New TJoin(TTipoJoin.Left, "Promocion_Volumen_Sucursal", "B", True)
            With _J_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            End With
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(_J_Sucursal)
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        ElseIf pTable = "Promocion_Volumen_Articulo" Then

            ' Paired with the branch assignment and with Articulo. Only items active for sale are
            ' kept on every pass, not just the first.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Promocion_Volumen_Sucursal", "B", True))
            _Q_Datos.From(New TFrom("Articulo", "C", True))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("B", "Promocion_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            _Q_Datos.Where(New TField("C", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))


        ElseIf pTable = "PV_Lista_Precios_Encabezado" Then

            ' A first sync keeps only active lists whose ListaP_Hasta is on or after this moment
            ' yesterday.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.Where(New TField("A", "ListaP_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
                _Q_Datos.Where(New TField("A", "ListaP_Activa"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "PV_Lista_Precios_Detalle" Then

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            ' On a first sync, detail rows need an active item (B) and a header (D) passing the
            ' same active and still-valid tests as the header read, so they match the headers a
            ' first sync brought.
            If _FechaUltimaSinc = CDate("1900/01/01") Then
                _Q_Datos.From(_J_ListaPrecios)
                _Q_Datos.Where(New TField("B", "Articulo_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

                Dim _J_Encab As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Encabezado", "D", True)
                With _J_Encab
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TField("D", "ListaP_Id"))
                End With
                _Q_Datos.From(_J_Encab)
                _Q_Datos.Where(New TField("D", "ListaP_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(DateAndTime.Now.AddDays(-1)))
                _Q_Datos.Where(New TField("D", "ListaP_Activa"), OperadoresFiltros.Igual, New TValue(1))
            End If

        ElseIf pTable = "Seg_Menu_Opciones_x_Usuario" Then

            ' Limited to users linked to this branch in Seg_Sucursal_x_Usuario and to Modulo_Id 2.
            ' This select adds no Fecha_Ult_Sinc column, and neither do the other three
            ' Seg_Menu/Seg_Usuario_x_Rol branches.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            _Q_Datos.From(New TFrom("Seg_Usuario", "C", True))
            _Q_Datos.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            _Q_Datos.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            _Q_Datos.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))

        ElseIf pTable = "Seg_Menu_x_Usuario" Then

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            _Q_Datos.From(New TFrom("Seg_Usuario", "C", True))
            _Q_Datos.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            _Q_Datos.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            _Q_Datos.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))
            ' Unlike the options table above, Seg_Menu_x_Usuario also leaves out disabled and
            ' deleted accounts.
            _Q_Datos.Where(New TField("C", "Usuario_Cuenta_Deshabilitada"), OperadoresFiltros.Igual, New TValue(False))
            _Q_Datos.Where(New TField("C", "Usuario_Eliminado"), OperadoresFiltros.Igual, New TValue(False))


        ElseIf pTable = "Seg_Menu_x_Rol" Then

            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            ' Seg_Menu_x_Rol has no branch filter; every role's Modulo_Id 2 menu rows come back.
            _Q_Datos.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))

        ElseIf pTable = "Seg_Usuario_x_Rol" Then

            ' "distinct " is prefixed to the field-list text. Without it, a role with three
            ' Modulo_Id 2 rows in Seg_Menu_x_Rol would repeat each of its user-role rows three
            ' times.
            _Q_Datos.Selected(New TField("distinct " & pTablaCampos))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Seg_Menu_x_Rol", "B", True))
            _Q_Datos.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))
            _Q_Datos.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))


        ElseIf pTable = "Seg_Usuario" Then

            ' Users linked to this branch through Seg_Sucursal_x_Usuario.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            _Q_Datos.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))


        ElseIf pTable = "Seg_Sucursal_x_Usuario" Then

            ' This branch's user links, kept only where the user exists in Seg_Usuario.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Seg_Usuario", "B", True))
            _Q_Datos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))
            _Q_Datos.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

        ElseIf pTable = "Vendedor" Then

            ' Vendedor and Video_Programa keep rows assigned to this branch through their
            ' _x_Sucursal tables.
            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Vendedor_x_Sucursal", "B", True))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("B", "Vendedor_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        ElseIf pTable = "Video_Programa" Then


            _Q_Datos.Selected(New TField(pTablaCampos))
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))
            _Q_Datos.From(New TFrom("Video_Programa_x_Sucursal", "B", True))
            _Q_Datos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Q_Datos.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TField("B", "Programa_Id"))
            _Q_Datos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_id))
            _Q_Datos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_id))

        Else


            ' An empty pTablaCampos selects all columns. Any configured table not named above
            ' lands here, narrowed only by its Tabla_Filtros list.
            If pTablaCampos = "" Then
                _Q_Datos.Selected(New TAsterisco())
            Else
                _Q_Datos.Selected(New TField(pTablaCampos))
            End If
            _Q_Datos.Selected(New TValue(_FechaUltimaSinc, "Fecha_Ult_Sinc"))
            _Q_Datos.From(New TFrom(pTable, "A", True))

        End If

        ' Each piece names a column of A. Known key names are matched ignoring case and compared
        ' with this register's values. Any other name is taken as a change-date column that must
        ' be later than the starting date. E.g. "Emp_Id,Suc_Id,X" on a table last synced at T
        ' gives A.Emp_Id = company, A.Suc_Id = branch and A.X > T.
        If pFiltros.Trim <> "" Then

            For Each _Filtro In _PiecesFiltros

                If _Filtro.ToUpper = "EMP_ID" Then
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(_Emp_id))
                ElseIf _Filtro.ToUpper = "SUC_ID" Then
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(_Suc_id))
                ElseIf _Filtro.ToUpper = "CAJA_ID" Then
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(_Caja_id))
                ElseIf _Filtro.ToUpper = "BODEGA_ID" Then
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(_Bodega_id))
                ElseIf _Filtro.ToUpper = "MODULO_ID" Then
                    ' MODULO_ID is compared with 2, the same value the security branches above
                    ' use.
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(2))
                ElseIf _Filtro.ToUpper = "CLIENTE_MAYOREO" Then

                    ' Branch parameters are reloaded each time this key appears. A
                    ' Tipo_Venta_Permitida of "2" adds no condition; any other value must equal
                    ' the column.
                    _Params.Load(_Emp_id, _Suc_id)
                    If _Params.Param.Tipo_Venta_Permitida <> "2" Then
                        _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(_Params.Param.Tipo_Venta_Permitida))
                    End If

                ElseIf _Filtro.ToUpper = "VENDEDOR_ACTIVO" Then
                    ' Vendedor_Activo keeps only rows with the flag True.
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(True))
                ElseIf _Filtro.ToUpper = "CADENA_ID" Then
                    ' Cadena_Id comes from this branch's catalog record, looked up by company and
                    ' branch through ListKey.
                    Dim oSuc As New WELVAVEX.Catalogos.TSucursal(_Conexion)
                    oSuc.Col.Emp_Id = _Emp_id
                    oSuc.Col.Suc_Id = _Suc_id
                    oSuc.ListKey()
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Igual, New TValue(oSuc.Col.Cadena_Id))
                Else
                    ' The comparison is strictly greater. On a first sync from 1900/01/01 it keeps
                    ' every row dated later; rows with NULL in that column fail it and never come
                    ' back.
                    _Q_Datos.Where(New TField("A", _Filtro), OperadoresFiltros.Mayor, New TValue(_FechaUltimaSinc))
                End If

            Next
        End If

        ' Batching applies only when Tabla_Maximo is above 0 and a sequence column is named;
        ' otherwise all matching rows come in one read. E.g. Tabla_Maximo 1000 with a stored 5000
        ' and pIntento 2 gives at most 1000 rows above 5000, lowest first. Storing the highest
        ' value returned through Sincronizacion_ServerToLocal_ActualizaConsecutivo lets the next
        ' attempt continue from there.
        If pMaximo > 0 Then

            If pNombre_Consecutivo <> "" Then

                _Q_Datos.Where(New TField("A", pNombre_Consecutivo), OperadoresFiltros.Mayor, New TValue(_Consecutivo))
                ' A count covers every pending row, so it takes neither the cap nor the order.
                If _ObtenerCantidad = False Then
                    _Q_Datos.Top = pMaximo
                    _Q_Datos.OrdenBy("A", pNombre_Consecutivo)
                End If

            End If

        End If

        ' With pObtenerCantidad the table's name carries one row, Cantidad: how many rows this
        ' pass would send.
        If _ObtenerCantidad = True Then
            ' The finished data query becomes subquery Q of a COUNT(*) read, so the count sees
            ' every join, filter and sequence condition built above. E.g. 2350 pending rows give
            ' Cantidad 2350.
            Dim _Q_Cantidad As New TQuery(_Conexion)
            _Q_Cantidad.Selected(New TCount(New TAsterisco(), "Cantidad"))
            _Q_Cantidad.From(New TFrom(_Q_Datos, "Q"))
            If _Q_Cantidad.Open Then
                _Q_Cantidad.Data.TableName = pTable
                _Data.Tables.Add(_Q_Cantidad.Data)
            Else
                _MsgError = _Q_Cantidad.MSG_Error
                WELVAVEX.MENSAJES.Save_Msg(Me, _MsgError & " (" & pTable & ")", "Sincronizacion_ServerToLocal_Tabla")
            End If
            ' Leaving here means a count run never adds rows, never calls Cargar_Apartados and
            ' never builds the placeholder.
            Exit Sub
        End If

        If _Q_Datos.Open Then

            ' Only a non-empty result is added. The query's own DataTable is renamed to pTable and
            ' added as it is.
            If _Q_Datos.RowCount > 0 Then
                _Q_Datos.Data.TableName = pTable
                _Data.Tables.Add(_Q_Datos.Data)

                Select Case pTable.ToUpper

                    Case "Apartado".ToUpper

                        ' Cargar_Apartados works on the table just added under pTable's name. This
                        ' Select Case compares in upper case, so a configured "apartado" would
                        ' trigger it even though the query branches above compare exactly.
                        Cargar_Apartados(_Data.Tables(pTable))

                End Select


            Else

                ' An empty first-sync result on a table whose sequence column is "consecutivo", in
                ' any case, still yields a table with one placeholder row. This also holds for
                ' every empty table during the initial load, since its date stays 1900/01/01.
                ' Empty results in any other case add no table at all. And evaluates both sides.
                If _FechaUltimaSinc = CDate("1900/01/01") And pNombre_Consecutivo.ToLower = "consecutivo" Then

                    Dim _TableDummy As New DataTable

                    _TableDummy.TableName = pTable
                    ' The placeholder's columns are typed here: Consecutivo Int32, Fecha_Ult_Sinc
                    ' String, OnlyDelete Boolean. The 1 assigned to OnlyDelete below is converted
                    ' to True by the column.
                    _TableDummy.Columns.Add("Consecutivo", Type.GetType("System.Int32"))
                    _TableDummy.Columns.Add("Fecha_Ult_Sinc", Type.GetType("System.String"))
                    _TableDummy.Columns.Add("OnlyDelete", Type.GetType("System.Boolean"))

                    Dim _Row As DataRow = _TableDummy.NewRow

                    _Row("Consecutivo") = 0
                    _Row("Fecha_Ult_Sinc") = "19000101"
                    _Row("OnlyDelete") = 1

                    _TableDummy.Rows.Add(_Row)

                    _Data.Tables.Add(_TableDummy)

                End If

            End If

        Else
            ' A failed data read adds nothing for this table. Its error goes to MSG_Error and the
            ' log with the table name, and the calling pass goes on and can still return True.
            _MsgError = _Q_Datos.MSG_Error
            WELVAVEX.MENSAJES.Save_Msg(Me, _MsgError & " (" & pTable & ")", "Sincronizacion_ServerToLocal_Tabla")

        End If


    End Sub


End Class
