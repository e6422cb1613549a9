' Keeps an insurer's log of sent articles in two tables: a header row in
' Aseguradora_Bitacora_Encabezado and its line rows in Aseguradora_Bitacora_Detalle, both built
' through the data-access query builders. The current record lives in _Cols. Callers fill it and
' call Insert or Modify, or set its key fields and call ListKey, which reads one header into it
' with Record_Load and then its lines into _Cols.Detalle with Determinar_Detalle. Insert and
' Modify run inside a transaction on the shared connection and roll it back on any failure. The
' five public operations never throw; they return False and leave the reason in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

''' <summary>
''' Clase para representar la bitácora de la aseguradora a la cual fueron enviados artículos
''' </summary>
Public Class TBitacoraAseguradora
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: key fields, header values and, in Detalle, a DataSet of line rows. Every
    ''' operation below reads or writes it, and Col exposes it.
    ''' </summary>
    Private _Cols As TRegBitacoraAseguradora
    ''' <summary>
    ''' Set only by Crear_Estructuras_Tablas, which also adds it to _Data as an empty table named
    ''' Detalle.
    ''' </summary>
    Private _Detalle As DataTable

    ''' <summary>
    ''' Inicia una instancia del objeto TBitacoraAseguradora
    ''' </summary>
    ''' <param name="pConexion">Conexión actual</param>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so Insert, ListKey and the rest can read _Cols without a prior assignment
        ' through Col.
        _Cols = New TRegBitacoraAseguradora
    End Sub

    ''' <summary>
    ''' Propiedad para trabajar con el manejador de tablas
    ''' </summary>
    ''' <value>Devuelve o establece el 
    ''' manejador de tablas</value>
    ''' <returns>Un valor de tipo 
    ''' TRegBitacoraAseguradora</returns>
    Public Property Col() As TRegBitacoraAseguradora
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegBitacoraAseguradora)
            ' Replacing the record also replaces its Detalle DataSet, which is where Insert and
            ' Modify read the line rows from.
            Me._Cols = value
        End Set
    End Property

#Region "Operaciones básicas"
    ''' <summary>
    ''' Inserta la bitacora de la aseguradora
    ''' </summary>
    ''' <returns>Booleano indicando si la tarea fue satisfactoria</returns>
    Public Overrides Function Insert() As Boolean
        Try

            ' Header and lines share this transaction, so a failed line insert also undoes the
            ' header already written.
            _Transaccion.BeginTransaction()

            ' The header goes first because Insertar_Encabezado assigns _Cols.Bitacora_Id, which
            ' every line row then carries.
            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            ' With no rows in the first Detalle table, the loop inserts nothing and the header is
            ' committed alone.
            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Both helpers leave their reason in _MsgError before returning False, and it is
            ' rethrown as this message. For a line failure this is the only log entry, since
            ' Insertar_Detalle does not call Save_Msg.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Acutaliza la bitacora de la aseguradora
    ''' </summary>
    ''' <returns>Boolean que representa el estado de la actualización si fue realizada o no</returns>
    Public Overrides Function Modify() As Boolean
        ' A transaction is opened here, so a failure undoes every update made before it.
        Try
            ' One TUpdate serves the header and then each line; it is cleared before each line's
            ' table, value and filters are set.
            Dim _Modify As New TUpdate(_Transaccion.Conexion)
            Dim odr As DataRow

            _Transaccion.BeginTransaction()

            _Modify.Table = "Aseguradora_Bitacora_Encabezado"
            ' Only the state and the reply time change on the header. The reply time is taken from
            ' this machine's clock at the moment of the update.
            _Modify.SetValue("Aseguradora_Bitacora_Estado", New TValue(_Cols.Bitacora_Estado))
            _Modify.SetValue("Aseguradora_Bitacora_Fecha_Respuesta", New TValue(Now))

            ' The header is matched by company, branch, register and log id. Unlike Remove, the
            ' request id is not part of the filter.
            _Modify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Modify.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Modify.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            _Modify.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))

            If _Modify.Execute Then
                ' Lines are updated only when the DataSet holds a table named Detalle, as
                ' Determinar_Detalle leaves it after ListKey; the rows are then read from the
                ' first table. If Detalle itself is Nothing, reading Tables throws and the catch
                ' below rolls back.
                If _Cols.Detalle.Tables.Contains("Detalle") Then

                    For Each odr In _Cols.Detalle.Tables(0).Rows
                        _Modify.Clear()

                        _Modify.Table = "Aseguradora_Bitacora_Detalle"
                        ' Only the approval flag of each line is written; price, quantity and
                        ' total stay as they were inserted.
                        _Modify.SetValue("Detalle_Aprobado", New TValue(odr("Detalle_Aprobado")))

                        _Modify.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                        _Modify.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        _Modify.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                        _Modify.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
                        ' Lines are matched by Detalle_Id, so an article that appears twice in one
                        ' log keeps the approval of each of its lines.
                        _Modify.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(odr("Detalle_Id")))

                        ' A line that fails throws, so the catch below rolls back the header
                        ' change as well.
                        If Not _Modify.Execute Then
                            Throw New Exception("No se ha podido actualizar la bitácora de la solicitud.")
                        End If

                    Next

                End If
            Else
                ' A failed header update ends here without touching any line, and the header's own
                ' error is recorded.
                Save_Msg(Me, _Modify.MSG_Error, "Update")
                _MsgError = _Modify.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina la bitacora de la aseguradora
    ''' </summary>
    ''' <returns>Boolean que indica si la eliminación se realizo o no</returns>
    Public Overrides Function Remove() As Boolean
        Try
            ' Unlike Insert and Modify, no transaction is begun here; the delete runs on the
            ' connection as it is.
            Dim _Remove As New TDelete(_Transaccion.Conexion)

            ' Only the header table is targeted; this method sends no delete to
            ' Aseguradora_Bitacora_Detalle.
            _Remove.Table = "Aseguradora_Bitacora_Encabezado"

            _Remove.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Remove.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Remove.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            _Remove.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
            ' All five key fields must match, so _Cols needs both the log id and the request id
            ' set, for example by a prior ListKey.
            _Remove.Where(New TField("Aseguradora_Bitacora_Solicitud_id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))

            If _Remove.Execute Then
                Return True
            Else
                Save_Msg(Me, _Remove.MSG_Error, "Remove")
                _MsgError = _Remove.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Toma la bitacora de la aseguradora 
    ''' </summary>
    ''' <returns>Boolean que indica si se pudo tomar o no la bitacora</returns>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Emp_id"))
            _Query.Selected(New TField("A", "Suc_Id"))
            _Query.Selected(New TField("A", "Caja_id"))
            _Query.Selected(New TField("A", "Bitacora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Solicitud_id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Afiliado"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Pariente"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Poliza"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Estado"))
            _Query.Selected(New TField("A", "Usuario_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha_Envio"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha_Respuesta"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Modulo_Origen"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Aseguradora_Nombre"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Afiliado_Nombre"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Parentezco_Nombre"))

            _Query.From(New TFrom("Aseguradora_Bitacora_Encabezado", "A", True))

            ' Company, branch and register always narrow the lookup; the fourth filter is picked
            ' below.
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))

            ' A request id of 0 switches the lookup to the log id.
            If _Cols.Aseguradora_Bitacora_Solicitud_id = 0 Then
                _Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
            Else
                _Query.Where(New TField("A", "Aseguradora_Bitacora_Solicitud_id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))
            End If

            If _Query.Open Then
                ' When several headers share the request id, only the first row returned is loaded
                ' into _Cols.
                If _Query.RowCount > 0 Then
                    _Eof = False

                    ' Record_Load reads _Data.Tables(0), so the query result must be the first
                    ' table in _Data; Clear is called before it is added.
                    Clear()
                    _Data.Tables.Add(_Query.Data)
                    ' Record_Load copies both the log id and the request id from the row.
                    ' Determinar_Detalle therefore filters the lines by both, even when the lookup
                    ' used only one of them.
                    Record_Load()

                    ' Determinar_Detalle either returns False or throws on its own errors; in both
                    ' cases the catch below returns False with the message.
                    If Not Determinar_Detalle() Then
                        Throw New Exception(_MsgError)
                    End If

                    Return True
                Else
                    ' _Eof True and the text No hay datos tell a miss apart from a query failure,
                    ' which returns False without changing _Eof.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista las bitacoras de las aseguradoras
    ''' </summary>
    ''' <param name="Param">Parámetros de la lista</param>
    ''' <returns>Boolean que indica si la lista fue realizada o no</returns>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            ' Unlike ListKey, this list reads Consecutivo_Id and omits the module and name
            ' columns.
            _Query.Selected(New TField("A", "Consecutivo_Id"))
            _Query.Selected(New TField("A", "Emp_id"))
            _Query.Selected(New TField("A", "Suc_Id"))
            _Query.Selected(New TField("A", "Caja_id"))
            _Query.Selected(New TField("A", "Bitacora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Solicitud_id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Afiliado"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Pariente"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Poliza"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Estado"))
            _Query.Selected(New TField("A", "Usuario_Id"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha_Envio"))
            _Query.Selected(New TField("A", "Aseguradora_Bitacora_Fecha_Respuesta"))

            _Query.From(New TFrom("Aseguradora_Bitacora_Encabezado", "A", True))

            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            ' Every header for one request in the given company, branch and register is returned,
            ' whatever its log id.
            _Query.Where(New TField("A", "Aseguradora_Bitacora_Solicitud_id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))

            If _Query.Open Then
                ' An empty result still returns True; _Eof is the only sign that no header
                ' matched.
                _Eof = (_Query.RowCount <= 0)

                Clear()
                _Data.Tables.Add(_Query.Data)

                _MsgError = ""
                ' _Cols.Initialize runs after the rows are stored in _Data, and no Record_Load
                ' follows, so Col is not filled from the list.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Adicionales"

    ''' <summary>
    ''' Turns any exception from building the Detalle table into False, with the message in
    ''' _MsgError.
    ''' </summary>
    Private Function Crear_Estructuras() As Boolean
        Try
            Crear_Estructuras_Tablas()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Sub Crear_Estructuras_Tablas()

        _Detalle = New DataTable
        _Detalle.TableName = "Detalle"
        ' If _Data already holds a table named Detalle, this Add throws a duplicate-name
        ' exception, which Crear_Estructuras catches.
        _Data.Tables.Add(_Detalle)

        _Detalle.Columns.Add(New DataColumn("Emp_Id", GetType(System.Int32)))
        _Detalle.Columns.Add(New DataColumn("Suc_Id", GetType(System.Int32)))
        _Detalle.Columns.Add(New DataColumn("Caja_Id", GetType(System.Int32)))
        ' Bitacora_Id and the request id are Int64 here, matching the CLng reads in Record_Load.
        ' Detalle_Id is Int32, like the counter that Insertar_Detalle writes.
        _Detalle.Columns.Add(New DataColumn("Bitacora_Id", GetType(System.Int64)))
        _Detalle.Columns.Add(New DataColumn("Aseguradora_Id", GetType(System.Int32)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Id", GetType(System.Int32)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Bitacora_Fecha", GetType(System.DateTime)))
        _Detalle.Columns.Add(New DataColumn("Aseguradora_Bitacora_Solicitud_id", GetType(System.Int64)))
        _Detalle.Columns.Add(New DataColumn("Articulo_Id", GetType(System.String)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Precio", GetType(System.Double)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Cantidad", GetType(System.Double)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Cantidad_Caja", GetType(System.Double)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Uso_Continuo", GetType(System.Boolean)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Total", GetType(System.Double)))
        _Detalle.Columns.Add(New DataColumn("Detalle_Aprobado", GetType(System.Boolean)))

    End Sub

#Region "Determinación de datos"

    ''' <summary>
    ''' Determina los detalles de la bitácora
    ''' </summary>
    ''' <returns>Boolean que indica si los datos se han determinado o no</returns>
    Protected Function Determinar_Detalle() As Boolean
        ' There is no Try block here. An exception from the query reaches the caller, while a
        ' failed Open returns False with the message set.
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Selected(New TField("A", "Emp_id"))
        _Query.Selected(New TField("A", "Suc_Id"))
        _Query.Selected(New TField("A", "Caja_id"))
        _Query.Selected(New TField("A", "Bitacora_Id"))
        _Query.Selected(New TField("A", "Aseguradora_Id"))
        _Query.Selected(New TField("A", "Aseguradora_Bitacora_Solicitud_id"))
        _Query.Selected(New TField("A", "Detalle_Id"))
        _Query.Selected(New TField("A", "Detalle_Bitacora_Fecha"))
        _Query.Selected(New TField("A", "Articulo_Id"))
        _Query.Selected(New TField("A", "Detalle_Precio"))
        _Query.Selected(New TField("A", "Detalle_Cantidad"))
        _Query.Selected(New TField("A", "Detalle_Cantidad_Caja"))
        _Query.Selected(New TField("A", "Detalle_Uso_Continuo"))
        _Query.Selected(New TField("A", "Detalle_Total"))
        _Query.Selected(New TField("A", "Detalle_Aprobado"))

        _Query.From(New TFrom("Aseguradora_Bitacora_Detalle", "A", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
        _Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
        ' Lines are selected with the same five keys that Record_Load has just set. A call made
        ' outside ListKey filters by whatever _Cols holds.
        _Query.Where(New TField("A", "Aseguradora_Bitacora_Solicitud_id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))

        If _Query.Open Then
            ' The DataSet is created on first use and emptied on later calls, so on success it
            ' ends with exactly one table.
            If _Cols.Detalle Is Nothing Then
                _Cols.Detalle = New DataSet
            End If
            _Cols.Detalle.Tables.Clear()

            ' The table is renamed Detalle because Modify only updates lines when a table with
            ' that name exists.
            _Query.Data.TableName = "Detalle"
            _Cols.Detalle.Tables.Add(_Query.Data)

            Return True
        Else
            Save_Msg(Me, _Query.MSG_Error, "Determinar_Detalle")
            _MsgError = _Query.MSG_Error
            Return False
        End If
    End Function

#End Region

#Region "Inserciones"

    ''' <summary>
    ''' Inserta encabezado de la bitacora de la aseguradora
    ''' </summary>
    ''' <returns>Boolean que indica si la inserción se realizo o no</returns>
    Protected Function Insertar_Encabezado() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            ' The new id is computed inside the transaction that Insert opened and stays in
            ' _Cols.Bitacora_Id for Insertar_Detalle. If GetNext_Identity throws, the catch below
            ' turns it into False.
            _Cols.Bitacora_Id = GetNext_Identity()

            _Insert.Table = "Aseguradora_Bitacora_Encabezado"

            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Insert.Into("Caja_id", New TValue(_Cols.Caja_id))
            _Insert.Into("Bitacora_Id", New TValue(_Cols.Bitacora_Id))
            _Insert.Into("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
            _Insert.Into("Aseguradora_Bitacora_Solicitud_id", New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))
            ' Every header value comes from _Cols as the caller set it, including the send and
            ' reply dates; nothing is defaulted here.
            _Insert.Into("Aseguradora_Bitacora_Fecha", New TValue(_Cols.Bitacora_Fecha))
            _Insert.Into("Aseguradora_Bitacora_Afiliado", New TValue(_Cols.Bitacora_Afiliado))
            _Insert.Into("Aseguradora_Bitacora_Pariente", New TValue(_Cols.Bitacora_Pariente))
            _Insert.Into("Aseguradora_Bitacora_Poliza", New TValue(_Cols.Bitacora_Poliza))
            _Insert.Into("Aseguradora_Bitacora_Estado", New TValue(_Cols.Bitacora_Estado))
            _Insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _Insert.Into("Aseguradora_Bitacora_Fecha_Envio", New TValue(_Cols.Bitacora_Fecha_Envio))
            _Insert.Into("Aseguradora_Bitacora_Fecha_Respuesta", New TValue(_Cols.Bitacora_Fecha_Respuesta))
            _Insert.Into("Aseguradora_Bitacora_Modulo_Origen", New TValue(_Cols.Modulo_Origen))
            _Insert.Into("Aseguradora_Bitacora_Aseguradora_Nombre", New TValue(_Cols.Aseguradora_Bitacora_Aseguradora_Nombre))
            _Insert.Into("Aseguradora_Bitacora_Afiliado_Nombre", New TValue(_Cols.Aseguradora_Bitacora_Afiliado_Nombre))
            _Insert.Into("Aseguradora_Bitacora_Parentezco_Nombre", New TValue(_Cols.Aseguradora_Bitacora_Parentezco_Nombre))

            If _Insert.Execute() Then
                Return True
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insertar_Encabezado")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserta detalle de la bitacora de la aseguradora
    ''' </summary>
    ''' <returns>Boolean que indica si la inserción se realizo o no</returns>
    Protected Function Insertar_Detalle() As Boolean
        Try
            Dim dr As DataRow
            ' Line numbers are assigned from 1 in row order, ignoring any Detalle_Id in the source
            ' rows; for example, three rows get 1, 2 and 3.
            Dim _Item As Integer = 0
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' Rows are read from the first table of _Cols.Detalle whatever its name. If Detalle is
            ' Nothing or has no table, the exception becomes False with a Detalle prefix.
            For Each dr In _Cols.Detalle.Tables(0).Rows

                _Insert.Clear()
                _Item += 1

                _Insert.Table = "Aseguradora_Bitacora_Detalle"

                ' The key columns come from _Cols rather than from the row, so every line carries
                ' the header's newly assigned Bitacora_Id.
                _Insert.Into("Emp_Id", New TValue(_Cols.Emp_id))
                _Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                _Insert.Into("Caja_Id", New TValue(_Cols.Caja_id))
                _Insert.Into("Bitacora_Id", New TValue(_Cols.Bitacora_Id))
                _Insert.Into("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
                _Insert.Into("Aseguradora_Bitacora_Solicitud_id", New TValue(_Cols.Aseguradora_Bitacora_Solicitud_id))
                _Insert.Into("Detalle_Id", New TValue(_Item))
                _Insert.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                _Insert.Into("Detalle_Precio", New TValue(dr("Detalle_Precio")))
                _Insert.Into("Detalle_Cantidad", New TValue(dr("Detalle_Cantidad")))
                _Insert.Into("Detalle_Cantidad_Caja", New TValue(dr("Detalle_Cantidad_Caja")))
                _Insert.Into("Detalle_Uso_Continuo", New TValue(dr("Detalle_Uso_Continuo")))
                _Insert.Into("Detalle_Total", New TValue(dr("Detalle_Total")))
                _Insert.Into("Detalle_Aprobado", New TValue(dr("Detalle_Aprobado")))

                If Not _Insert.Execute Then
                    ' The message keeps the generated SQL text beside the error; Insert is the one
                    ' that logs it.
                    _MsgError = "Detalle " & _Insert.MSG_Error & " " & _Insert.SQL
                    Return False
                End If

            Next
            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Funciones internas"

    ''' <summary>
    ''' Carga el registro en la Col
    ''' de acuerdo con el DataSet
    ''' </summary>
    Protected Overloads Overrides Sub Record_Load()

        ' Only the first row of _Data.Tables(0) is read, so that row must exist; ListKey makes
        ' sure of this by checking RowCount first.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            ' Each conversion throws on a DBNull column; for example, a header with no reply date
            ' fails CDate. In ListKey that exception is caught and the method returns False.
            _Cols.Emp_id = CInt(.Item("Emp_id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.Caja_id = CInt(.Item("Caja_id"))
            _Cols.Bitacora_Id = CLng(.Item("Bitacora_Id"))
            _Cols.Aseguradora_Id = CLng(.Item("Aseguradora_Id"))
            _Cols.Aseguradora_Bitacora_Solicitud_id = CLng(.Item("Aseguradora_Bitacora_Solicitud_id"))
            _Cols.Bitacora_Fecha = CDate(.Item("Aseguradora_Bitacora_Fecha"))
            _Cols.Bitacora_Afiliado = CLng(.Item("Aseguradora_Bitacora_Afiliado"))
            _Cols.Bitacora_Pariente = CLng(.Item("Aseguradora_Bitacora_Pariente"))
            _Cols.Bitacora_Poliza = CLng(.Item("Aseguradora_Bitacora_Poliza"))
            _Cols.Bitacora_Estado = CStr(.Item("Aseguradora_Bitacora_Estado"))
            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            _Cols.Bitacora_Fecha_Envio = CDate(.Item("Aseguradora_Bitacora_Fecha_Envio"))
            _Cols.Bitacora_Fecha_Respuesta = CDate(.Item("Aseguradora_Bitacora_Fecha_Respuesta"))
            _Cols.Modulo_Origen = CStr(.Item("Aseguradora_Bitacora_Modulo_Origen"))
            _Cols.Aseguradora_Bitacora_Aseguradora_Nombre = CStr(.Item("Aseguradora_Bitacora_Aseguradora_Nombre"))
            _Cols.Aseguradora_Bitacora_Afiliado_Nombre = CStr(.Item("Aseguradora_Bitacora_Afiliado_Nombre"))
            _Cols.Aseguradora_Bitacora_Parentezco_Nombre = CStr(.Item("Aseguradora_Bitacora_Parentezco_Nombre"))

        End With

    End Sub

    ''' <summary>
    ''' Devuelve el consecutivo de números unicos
    ''' </summary>
    ''' <returns>Un número consecutivo de números únicos</returns>
    Protected Overloads Overrides Function GetNext_Identity() As Long
        ' The next log id is MAX(Bitacora_Id) + 1 over the company only, not per branch or
        ' register. For example, a highest id of 41 gives 42. With no rows, MAX yields NULL and 1
        ' is returned. A failed query throws its error.
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
        _Query.From(New TFrom("Aseguradora_Bitacora_Encabezado", "A", True))
        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If _Query.Open Then
            ' MAX without GROUP BY yields one row even when no header matches, so Rows(0) exists
            ' whenever Open succeeds.
            If IsDBNull(_Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The 1 is added late-bound to the Object value read from the row, and CLng then
                ' converts the sum.
                Return CLng(_Query.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Throw New Exception(_Query.MSG_Error)
        End If
    End Function

#End Region

End Class
