' Loads, edits and applies one price calculation, made of a header row in Calculo_Encabezado and
' one row per article in Calculo_Detalle_Precios, for a company and branch. ListKey reads both
' into _Data as the tables "Encabezado" and "Detalle". The caller edits those tables, and Modify
' writes back the header's two editable columns and every detail row. Aplicar runs Modify and the
' stored procedure Inv_Calculo_Precios_Aplicar in a single transaction by switching off Modify's
' own transaction handling through _Iniciar_Transaccion. List and Lista return header summaries
' for a date range, and Insert and Remove return True without touching the database.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion

Public Class TCalculoPreciosExt : Inherits TManagerTable

    ''' <summary>
    ''' Holds the key Emp_id, Suc_id and Calculo_id. Every query, update and the stored procedure in
    ''' this class filter on it, so the caller must set it before ListKey. Modificar_Encabezado
    ''' overwrites it from the loaded header row, and List, Lista and Record_Load reset it through
    ''' Initialize.
    ''' </summary>
    Private _Cols As New TRegCalculoPrecios
    ''' <summary>
    ''' When True, Modify begins, commits and rolls back its own transaction. Aplicar sets it to
    ''' False for the length of its call, so Modify joins the outer transaction and does not commit
    ''' halfway; the Finally block in Aplicar sets it back to True.
    ''' </summary>
    Private _Iniciar_Transaccion As Boolean = True

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCalculoPrecios
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegCalculoPrecios)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True and writes nothing, so a caller cannot tell a real insert from this one.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writes the header first and the detail rows second, because Modificar_Encabezado loads the
    ''' key into _Cols that Modificar_Detalle uses in its WHERE clauses. It needs the "Encabezado"
    ''' and "Detalle" tables that ListKey puts in _Data. A False from either step is turned into an
    ''' exception, so both failures reach the single rollback path.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            If _Iniciar_Transaccion Then _Transaccion.BeginTransaction()
            If Not Me.Modificar_Encabezado Then Throw New Exception(_MsgError)
            If Not Me.Modificar_Detalle Then Throw New Exception(_MsgError)
            If _Iniciar_Transaccion Then _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The message is logged and also kept in _MsgError, so the caller can show why Modify
            ' returned False.
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If _Iniciar_Transaccion Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like Insert, returns True without deleting anything.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads the header selected by the three key values in _Cols and then its detail rows. On
    ''' success _Data holds exactly two tables: "Encabezado" at index 0 and "Detalle" at index 1. A
    ''' missing header returns False with a message, not an exception.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("Emp_Id"))
            Sql.Selected(New TField("Suc_Id"))
            Sql.Selected(New TField("Calculo_Id"))
            Sql.Selected(New TField("Orden_Id"))
            Sql.Selected(New TField("Calculo_Tipo"))
            Sql.Selected(New TField("Calculo_TC_Actual"))
            Sql.Selected(New TField("Calculo_Estado"))
            Sql.Selected(New TField("Calculo_Fecha_Autoriza"))

            Sql.Selected(New TField("Calculo_TC_Actual"))
            Sql.Selected(New TField("Calculo_TC_Proyectado"))
            Sql.Selected(New TField("Calculo_Por_MargenSobreCosto"))

            Sql.From(New TFrom("Calculo_Encabezado", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' _MsgError is cleared here because Consultar_Detalle_Precios returns Nothing
                    ' both when it finds no rows and when it fails. A non-empty message after the
                    ' call is the only sign of failure.
                    _MsgError = ""
                    Dim Detalle As DataTable = Consultar_Detalle_Precios()
                    ' A Nothing result with no message means there were no detail rows. An empty,
                    ' column-less "Detalle" table takes its place, so Modificar_Detalle later
                    ' loops zero times and does not fail looking for the table.
                    If Detalle Is Nothing Then
                        If _MsgError <> "" Then Return False
                        Detalle = New DataTable("Detalle")
                    End If
                    ' _Data is cleared only after both queries have succeeded, so a failed ListKey
                    ' leaves previously loaded tables in place.
                    Me.Clear()
                    Sql.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Sql.Data)
                    _Data.Tables.Add(Detalle)
                    Return True
                Else
                    ' The header query worked but no header matches the key.
                    _MsgError = "El Calculo no existe"
                    Return False
                End If
            Else
                ' The header query itself failed, and the query object's own error text is logged
                ' and returned.
                Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists only headers in state "AU" whose Calculo_Fecha_Autoriza falls within Param.FechaDesde
    ''' to Param.FechaHasta, both ends included, newest Calculo_Id first. _Eof is True when no row
    ''' matches. _Cols is reset, so ListKey needs a key set again after this call.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Calculo_Id", "Id"))
            Sql.Selected(New TField("A", "Orden_Id", "Orden"))
            Sql.Selected(New TField("A", "Calculo_Tipo", "Tipo"))
            Sql.Selected(New TField("A", "Calculo_Fecha_Autoriza", "Fecha"))

            Sql.From(New TFrom("Calculo_Encabezado", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Sql.Where(New TField("A", "Calculo_Estado"), OperadoresFiltros.Igual, New TValue("AU"))
            Sql.Where(New TField("A", "Calculo_Fecha_Autoriza"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Sql.Where(New TField("A", "Calculo_Fecha_Autoriza"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            Sql.OrdenBy("A", "Calculo_Id", TipoOrden.Descendente)
            If Sql.Open Then
                ' Computed before Clear so that an empty result still leaves an empty table in
                ' _Data, with _Eof telling the caller there is nothing to show.
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the calculation in a single transaction: saves the edited header and detail through
    ''' Modify, then runs the stored procedure. If the procedure fails, the edits from Modify are
    ''' rolled back with it, and the reverse also holds.
    ''' </summary>
    Public Function Aplicar(ByVal pUsuario_id As Long) As Boolean
        Try
            Me._Iniciar_Transaccion = False
            ' The transaction is opened here, after the flag is cleared, so Modify skips its own
            ' BeginTransaction, Commit and RollBack.
            _Transaccion.BeginTransaction()

            If Not Me.Modify Then Throw New Exception(_MsgError)
            ' Runs after Modify because Modify's header step sets the _Cols key that the stored
            ' procedure receives.
            If Not Me.Aplicar_Calculo_Precios(pUsuario_id) Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        Finally
            ' Runs on success and on failure, so a later plain Modify call manages its own
            ' transaction again.
            Me._Iniciar_Transaccion = True
        End Try
    End Function

    ''' <summary>
    ''' Same query as List, except that the state filter comes from pEstado and is not fixed to
    ''' "AU". The date range, descending order, _Eof and the _Cols reset work the same way.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter, ByVal pEstado As String) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Calculo_Id", "Id"))
            Sql.Selected(New TField("A", "Orden_Id", "Orden"))
            Sql.Selected(New TField("A", "Calculo_Tipo", "Tipo"))
            Sql.Selected(New TField("A", "Calculo_Fecha_Autoriza", "Fecha"))

            Sql.From(New TFrom("Calculo_Encabezado", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Sql.Where(New TField("A", "Calculo_Estado"), OperadoresFiltros.Igual, New TValue(pEstado))
            Sql.Where(New TField("A", "Calculo_Fecha_Autoriza"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Sql.Where(New TField("A", "Calculo_Fecha_Autoriza"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            Sql.OrdenBy("A", "Calculo_Id", TipoOrden.Descendente)
            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols: the key, the article fields,
    ''' and nine values for each of the six price levels. Every column named here must exist in that
    ''' row, or the indexer throws. An empty table throws on Rows(0).
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Fila As DataRow
        Me._Cols.Initialize()
        Fila = Me._Data.Tables(0).Rows(0)

        'ES NECESARIO ESPECIFICAR UNA POR UNA LAS COLUMNAS??
        Me._Cols.Emp_id = Fila("Emp_id")
        Me._Cols.Suc_id = Fila("Suc_id")
        Me._Cols.Calculo_id = Fila("Calculo_id")
        ' Detalle_id and the columns after it are detail-level fields, so this row must come from
        ' a table that carries detail columns.
        Me._Cols.Detalle_id = Fila("Detalle_id")

        Me._Cols.Articulo_id = Fila("Articulo_id")
        Me._Cols.Impuesto_Porc = Fila("Impuesto_Porc")
        Me._Cols.Fecha = Fila("Detalle_Fecha")
        Me._Cols.Fob = Fila("Detalle_Fob")
        Me._Cols.Fob_Local = Fila("Detalle_Fob_Local")

        '1
        Me._Cols.Margen1 = Fila("Detalle_Margen1")
        Me._Cols.Precio_Bruto1 = Fila("Detalle_Precio_Bruto1")
        Me._Cols.Impuesto1 = Fila("Detalle_Impuesto1")
        Me._Cols.Precio_Neto1 = Fila("Detalle_Precio_Neto1")
        Me._Cols.Redondeo1 = Fila("Detalle_Redondeo1")
        Me._Cols.Precio_Red1 = Fila("Detalle_Precio_Red1")
        Me._Cols.Impuesto_Final1 = Fila("Detalle_Impuesto_Final1")
        Me._Cols.Precio_Final1 = Fila("Detalle_Precio_Final1")
        Me._Cols.Margen_Final1 = Fila("Detalle_Margen_Final1")

        '2
        Me._Cols.Margen2 = Fila("Detalle_Margen2")
        Me._Cols.Precio_Bruto2 = Fila("Detalle_Precio_Bruto2")
        Me._Cols.Impuesto2 = Fila("Detalle_Impuesto2")
        Me._Cols.Precio_Neto2 = Fila("Detalle_Precio_Neto2")
        Me._Cols.Redondeo2 = Fila("Detalle_Redondeo2")
        Me._Cols.Precio_Red2 = Fila("Detalle_Precio_Red2")
        Me._Cols.Impuesto_Final2 = Fila("Detalle_Impuesto_Final2")
        Me._Cols.Precio_Final2 = Fila("Detalle_Precio_Final2")
        Me._Cols.Margen_Final2 = Fila("Detalle_Margen_Final2")

        '3
        Me._Cols.Margen3 = Fila("Detalle_Margen3")
        Me._Cols.Precio_Bruto3 = Fila("Detalle_Precio_Bruto3")
        Me._Cols.Impuesto3 = Fila("Detalle_Impuesto3")
        Me._Cols.Precio_Neto3 = Fila("Detalle_Precio_Neto3")
        Me._Cols.Redondeo3 = Fila("Detalle_Redondeo3")
        Me._Cols.Precio_Red3 = Fila("Detalle_Precio_Red3")
        Me._Cols.Impuesto_Final3 = Fila("Detalle_Impuesto_Final3")
        Me._Cols.Precio_Final3 = Fila("Detalle_Precio_Final3")
        Me._Cols.Margen_Final3 = Fila("Detalle_Margen_Final3")

        '4
        Me._Cols.Margen4 = Fila("Detalle_Margen4")
        Me._Cols.Precio_Bruto4 = Fila("Detalle_Precio_Bruto4")
        Me._Cols.Impuesto4 = Fila("Detalle_Impuesto4")
        Me._Cols.Precio_Neto4 = Fila("Detalle_Precio_Neto4")
        Me._Cols.Redondeo4 = Fila("Detalle_Redondeo4")
        Me._Cols.Precio_Red4 = Fila("Detalle_Precio_Red4")
        Me._Cols.Impuesto_Final4 = Fila("Detalle_Impuesto_Final4")
        Me._Cols.Precio_Final4 = Fila("Detalle_Precio_Final4")
        Me._Cols.Margen_Final4 = Fila("Detalle_Margen_Final4")

        '5
        Me._Cols.Margen5 = Fila("Detalle_Margen5")
        Me._Cols.Precio_Bruto5 = Fila("Detalle_Precio_Bruto5")
        Me._Cols.Impuesto5 = Fila("Detalle_Impuesto5")
        Me._Cols.Precio_Neto5 = Fila("Detalle_Precio_Neto5")
        Me._Cols.Redondeo5 = Fila("Detalle_Redondeo5")
        Me._Cols.Precio_Red5 = Fila("Detalle_Precio_Red5")
        Me._Cols.Impuesto_Final5 = Fila("Detalle_Impuesto_Final5")
        Me._Cols.Precio_Final5 = Fila("Detalle_Precio_Final5")
        Me._Cols.Margen_Final5 = Fila("Detalle_Margen_Final5")

        '6
        Me._Cols.Margen6 = Fila("Detalle_Margen6")
        Me._Cols.Precio_Bruto6 = Fila("Detalle_Precio_Bruto6")
        Me._Cols.Impuesto6 = Fila("Detalle_Impuesto6")
        Me._Cols.Precio_Neto6 = Fila("Detalle_Precio_Neto6")
        Me._Cols.Redondeo6 = Fila("Detalle_Redondeo6")
        Me._Cols.Precio_Red6 = Fila("Detalle_Precio_Red6")
        Me._Cols.Impuesto_Final6 = Fila("Detalle_Impuesto_Final6")
        Me._Cols.Precio_Final6 = Fila("Detalle_Precio_Final6")
        Me._Cols.Margen_Final6 = Fila("Detalle_Margen_Final6")

        Fila = Nothing
    End Sub

    ''' <summary>
    ''' Returns the constant 1. No method in this class reads it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Updates only Calculo_TC_Proyectado and Calculo_Por_MargenSobreCosto on the header matching
    ''' the key of the first "Encabezado" row. The other header columns loaded by ListKey are
    ''' read-only here. As a side effect it sets the _Cols key that Modificar_Detalle and
    ''' Aplicar_Calculo_Precios rely on.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            Dim Fila As DataRow

            ' Throws if _Data has no "Encabezado" table or the table is empty. The exception is
            ' caught below and returned as False with its message.
            Fila = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_id = Fila("Emp_Id")
            _Cols.Suc_id = Fila("Suc_Id")
            _Cols.Calculo_id = Fila("Calculo_Id")

            Sql.Table = "Calculo_Encabezado"

            Sql.SetValue("Calculo_TC_Proyectado", New TValue(Fila("Calculo_TC_Proyectado")))
            Sql.SetValue("Calculo_Por_MargenSobreCosto", New TValue(Fila("Calculo_Por_MargenSobreCosto")))

            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))

            If Sql.Execute() Then
                Return True
            Else
                Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modificar_Encabezado")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one UPDATE on Calculo_Detalle_Precios for each row of the "Detalle" table. Each row is
    ''' matched by the header key in _Cols plus its own Detalle_id. A single TUpdate object is
    ''' reused for all rows. An empty table performs no updates and returns True.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            Dim Fila As DataRow = Nothing

            For Each Fila In _Data.Tables("Detalle").Rows()
                Sql.Table = "Calculo_Detalle_Precios"

                Sql.SetValue("Articulo_id", New TValue(Fila("Articulo_id")))
                Sql.SetValue("Impuesto_Porc", New TValue(Fila("Impuesto_Porc")))
                Sql.SetValue("Detalle_Fecha", New TValue(Fila("Detalle_Fecha")))
                Sql.SetValue("Detalle_Fob", New TValue(Fila("Detalle_Fob")))
                Sql.SetValue("Detalle_Fob_Local", New TValue(Fila("Detalle_Fob_Local")))

                Sql.SetValue("Detalle_Margen1", New TValue(Fila("Detalle_Margen1")))
                Sql.SetValue("Detalle_Precio_Bruto1", New TValue(Fila("Detalle_Precio_Bruto1")))
                Sql.SetValue("Detalle_Impuesto1", New TValue(Fila("Detalle_Impuesto1")))
                Sql.SetValue("Detalle_Precio_Neto1", New TValue(Fila("Detalle_Precio_Neto1")))
                Sql.SetValue("Detalle_Redondeo1", New TValue(Fila("Detalle_Redondeo1")))
                Sql.SetValue("Detalle_Precio_Red1", New TValue(Fila("Detalle_Precio_Red1")))
                Sql.SetValue("Detalle_Impuesto_Final1", New TValue(Fila("Detalle_Impuesto_Final1")))
                Sql.SetValue("Detalle_Precio_Final1", New TValue(Fila("Detalle_Precio_Final1")))
                Sql.SetValue("Detalle_Margen_Final1", New TValue(Fila("Detalle_Margen_Final1")))

                Sql.SetValue("Detalle_Margen2", New TValue(Fila("Detalle_Margen2")))
                Sql.SetValue("Detalle_Precio_Bruto2", New TValue(Fila("Detalle_Precio_Bruto2")))
                Sql.SetValue("Detalle_Impuesto2", New TValue(Fila("Detalle_Impuesto2")))
                Sql.SetValue("Detalle_Precio_Neto2", New TValue(Fila("Detalle_Precio_Neto2")))
                Sql.SetValue("Detalle_Redondeo2", New TValue(Fila("Detalle_Redondeo2")))
                Sql.SetValue("Detalle_Precio_Red2", New TValue(Fila("Detalle_Precio_Red2")))
                Sql.SetValue("Detalle_Impuesto_Final2", New TValue(Fila("Detalle_Impuesto_Final2")))
                Sql.SetValue("Detalle_Precio_Final2", New TValue(Fila("Detalle_Precio_Final2")))
                Sql.SetValue("Detalle_Margen_Final2", New TValue(Fila("Detalle_Margen_Final2")))

                Sql.SetValue("Detalle_Margen3", New TValue(Fila("Detalle_Margen3")))
                Sql.SetValue("Detalle_Precio_Bruto3", New TValue(Fila("Detalle_Precio_Bruto3")))
                Sql.SetValue("Detalle_Impuesto3", New TValue(Fila("Detalle_Impuesto3")))
                Sql.SetValue("Detalle_Precio_Neto3", New TValue(Fila("Detalle_Precio_Neto3")))
                Sql.SetValue("Detalle_Redondeo3", New TValue(Fila("Detalle_Redondeo3")))
                Sql.SetValue("Detalle_Precio_Red3", New TValue(Fila("Detalle_Precio_Red3")))
                Sql.SetValue("Detalle_Impuesto_Final3", New TValue(Fila("Detalle_Impuesto_Final3")))
                Sql.SetValue("Detalle_Precio_Final3", New TValue(Fila("Detalle_Precio_Final3")))
                Sql.SetValue("Detalle_Margen_Final3", New TValue(Fila("Detalle_Margen_Final3")))

                Sql.SetValue("Detalle_Margen4", New TValue(Fila("Detalle_Margen4")))
                Sql.SetValue("Detalle_Precio_Bruto4", New TValue(Fila("Detalle_Precio_Bruto4")))
                Sql.SetValue("Detalle_Impuesto4", New TValue(Fila("Detalle_Impuesto4")))
                Sql.SetValue("Detalle_Precio_Neto4", New TValue(Fila("Detalle_Precio_Neto4")))
                Sql.SetValue("Detalle_Redondeo4", New TValue(Fila("Detalle_Redondeo4")))
                Sql.SetValue("Detalle_Precio_Red4", New TValue(Fila("Detalle_Precio_Red4")))
                Sql.SetValue("Detalle_Impuesto_Final4", New TValue(Fila("Detalle_Impuesto_Final4")))
                Sql.SetValue("Detalle_Precio_Final4", New TValue(Fila("Detalle_Precio_Final4")))
                Sql.SetValue("Detalle_Margen_Final4", New TValue(Fila("Detalle_Margen_Final4")))

                Sql.SetValue("Detalle_Margen5", New TValue(Fila("Detalle_Margen5")))
                Sql.SetValue("Detalle_Precio_Bruto5", New TValue(Fila("Detalle_Precio_Bruto5")))
                Sql.SetValue("Detalle_Impuesto5", New TValue(Fila("Detalle_Impuesto5")))
                Sql.SetValue("Detalle_Precio_Neto5", New TValue(Fila("Detalle_Precio_Neto5")))
                Sql.SetValue("Detalle_Redondeo5", New TValue(Fila("Detalle_Redondeo5")))
                Sql.SetValue("Detalle_Precio_Red5", New TValue(Fila("Detalle_Precio_Red5")))
                Sql.SetValue("Detalle_Impuesto_Final5", New TValue(Fila("Detalle_Impuesto_Final5")))
                Sql.SetValue("Detalle_Precio_Final5", New TValue(Fila("Detalle_Precio_Final5")))
                Sql.SetValue("Detalle_Margen_Final5", New TValue(Fila("Detalle_Margen_Final5")))

                Sql.SetValue("Detalle_Margen6", New TValue(Fila("Detalle_Margen6")))
                Sql.SetValue("Detalle_Precio_Bruto6", New TValue(Fila("Detalle_Precio_Bruto6")))
                Sql.SetValue("Detalle_Impuesto6", New TValue(Fila("Detalle_Impuesto6")))
                Sql.SetValue("Detalle_Precio_Neto6", New TValue(Fila("Detalle_Precio_Neto6")))
                Sql.SetValue("Detalle_Redondeo6", New TValue(Fila("Detalle_Redondeo6")))
                Sql.SetValue("Detalle_Precio_Red6", New TValue(Fila("Detalle_Precio_Red6")))
                Sql.SetValue("Detalle_Impuesto_Final6", New TValue(Fila("Detalle_Impuesto_Final6")))
                Sql.SetValue("Detalle_Precio_Final6", New TValue(Fila("Detalle_Precio_Final6")))
                Sql.SetValue("Detalle_Margen_Final6", New TValue(Fila("Detalle_Margen_Final6")))

                ' Saves the current branch prices as they appear in the loaded row. Those
                ' AxS_PrecioN columns are the tax-included values computed in
                ' Consultar_Detalle_Precios. For example, AxS_Precio1 = 100 with Impuesto_Porc =
                ' 13 arrives as 113 and is stored as Detalle_Precio_Actual1.
                Sql.SetValue("Detalle_Precio_Actual1", New TValue(Fila("AxS_Precio1")))
                Sql.SetValue("Detalle_Precio_Actual2", New TValue(Fila("AxS_Precio2")))
                Sql.SetValue("Detalle_Precio_Actual3", New TValue(Fila("AxS_Precio3")))
                Sql.SetValue("Detalle_Precio_Actual4", New TValue(Fila("AxS_Precio4")))
                Sql.SetValue("Detalle_Precio_Actual5", New TValue(Fila("AxS_Precio5")))
                Sql.SetValue("Detalle_Precio_Actual6", New TValue(Fila("AxS_Precio6")))


                Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                Sql.Where(New TField("Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
                ' Detalle_id comes from the row, while the other three keys come from _Cols, which
                ' Modificar_Encabezado set just before.
                Sql.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(Fila("Detalle_id")))
                If Sql.Execute() Then
                    ' Clears the shared TUpdate after each successful row, so the next row's
                    ' values and filters start empty.
                    Sql.Clear()
                Else
                    Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modificar_Detalle")
                    _MsgError = Sql.MSG_Error
                    ' The first failing row ends the loop. Rows already updated stay written until
                    ' Modify's or Aplicar's rollback undoes them.
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail rows of the calculation named by _Cols, with the article name and six
    ''' tax-included current prices. It returns Nothing both when no row matches and when the query
    ''' fails; only the failure sets _MsgError, and ListKey relies on that difference.
    ''' </summary>
    Private Function Consultar_Detalle_Precios() As DataTable
        Dim Dt As DataTable = Nothing
        Try
            ' Each expression computes AxS_PrecioN * (1 + Impuesto_Porc / 100) and keeps the alias
            ' AxS_PrecioN. The base price comes from Articulo_x_Sucursal, but the rate comes from
            ' the detail row A. Example: price 50 and rate 15 give 50 * 1.15 = 57.5.
            Dim Expresion1 As New TExpOperation(New TField("C", "AxS_Precio1"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio1")
            Dim Expresion2 As New TExpOperation(New TField("C", "AxS_Precio2"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio2")
            Dim Expresion3 As New TExpOperation(New TField("C", "AxS_Precio3"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio3")
            Dim Expresion4 As New TExpOperation(New TField("C", "AxS_Precio4"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio4")
            Dim Expresion5 As New TExpOperation(New TField("C", "AxS_Precio5"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio5")
            Dim Expresion6 As New TExpOperation(New TField("C", "AxS_Precio6"), OperacionExp.Mult, New TExpOperation(New TValue(1), OperacionExp.Suma, New TExpOperation(New TField("A", "Impuesto_Porc"), OperacionExp.Div, New TValue(100))), "AxS_Precio6")

            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Detalle_id"))
            Sql.Selected(New TField("A", "Articulo_id"))
            Sql.Selected(New TField("B", "Articulo_Nombre"))
            Sql.Selected(New TField("A", "Impuesto_Porc"))
            Sql.Selected(New TField("A", "Detalle_Fecha"))
            Sql.Selected(New TField("A", "Detalle_Fob"))
            Sql.Selected(New TField("A", "Detalle_Fob_Local"))
            Sql.Selected(New TField("A", "Detalle_Margen1"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto1"))
            Sql.Selected(New TField("A", "Detalle_Impuesto1"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto1"))
            Sql.Selected(New TField("A", "Detalle_Redondeo1"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red1"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final1"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final1"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final1"))
            Sql.Selected(New TField("A", "Detalle_Margen2"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto2"))
            Sql.Selected(New TField("A", "Detalle_Impuesto2"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto2"))
            Sql.Selected(New TField("A", "Detalle_Redondeo2"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red2"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final2"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final2"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final2"))
            Sql.Selected(New TField("A", "Detalle_Margen3"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto3"))
            Sql.Selected(New TField("A", "Detalle_Impuesto3"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto3"))
            Sql.Selected(New TField("A", "Detalle_Redondeo3"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red3"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final3"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final3"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final3"))
            Sql.Selected(New TField("A", "Detalle_Margen4"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto4"))
            Sql.Selected(New TField("A", "Detalle_Impuesto4"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto4"))
            Sql.Selected(New TField("A", "Detalle_Redondeo4"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red4"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final4"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final4"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final4"))
            Sql.Selected(New TField("A", "Detalle_Margen5"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto5"))
            Sql.Selected(New TField("A", "Detalle_Impuesto5"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto5"))
            Sql.Selected(New TField("A", "Detalle_Redondeo5"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red5"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final5"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final5"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final5"))
            Sql.Selected(New TField("A", "Detalle_Margen6"))
            Sql.Selected(New TField("A", "Detalle_Precio_Bruto6"))
            Sql.Selected(New TField("A", "Detalle_Impuesto6"))
            Sql.Selected(New TField("A", "Detalle_Precio_Neto6"))
            Sql.Selected(New TField("A", "Detalle_Redondeo6"))
            Sql.Selected(New TField("A", "Detalle_Precio_Red6"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Final6"))
            Sql.Selected(New TField("A", "Detalle_Precio_Final6"))
            Sql.Selected(New TField("A", "Detalle_Margen_Final6"))
            Sql.Selected(New TField("A", "Detalle_Costo_Unitario"))
            Sql.Selected(Expresion1)
            Sql.Selected(Expresion2)
            Sql.Selected(Expresion3)
            Sql.Selected(Expresion4)
            Sql.Selected(Expresion5)
            Sql.Selected(Expresion6)

            ' The three tables are joined only through the WHERE conditions below: B on company
            ' and article, C on company, article and branch. A detail row whose article is missing
            ' from either table does not appear in the result.
            Sql.From(New TFrom("Calculo_Detalle_Precios", "A", True))
            Sql.From(New TFrom("Articulo_Info", "B", True))
            Sql.From(New TFrom("Articulo_x_Sucursal", "C", True))

            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Sql.Where(New TField("A", "Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
            ' Rows with Detalle_id 0 or lower are excluded from the result.
            Sql.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Sql.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            Sql.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Sql.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            Sql.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Only articles whose branch record has AxS_Precio_Fijo = 0 are returned. Other
            ' articles never reach the "Detalle" table, so Modificar_Detalle does not update their
            ' detail rows.
            Sql.Where(New TField("C", "AxS_Precio_Fijo"), OperadoresFiltros.Igual, New TValue(0))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' Dt is assigned only when rows exist. Otherwise Nothing is returned, which
                    ' ListKey replaces with an empty table.
                    Dt = Sql.Data
                    Dt.TableName = "Detalle"
                End If
            Else
                Mensajes.Metodos.Save_Msg(Me, Sql.MSG_Error, "Consultar_Detalle_Precios")
                _MsgError = Sql.MSG_Error
            End If
            Return Dt
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Dt
        End Try
    End Function

    ''' <summary>
    ''' Runs Inv_Calculo_Precios_Aplicar with four input parameters, added in the order company,
    ''' branch, calculation and user. On the shared connection it is called only from Aplicar, so it
    ''' runs inside Aplicar's open transaction and is committed or rolled back together with
    ''' Modify's updates.
    ''' </summary>
    Private Function Aplicar_Calculo_Precios(ByVal pUsuario_id As Long) As Boolean
        Try
            Dim Sp As New TStoreProcedure(_Transaccion.Conexion)
            Sp.SpName = "Inv_Calculo_Precios_Aplicar"
            Sp.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            Sp.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            Sp.Param(New TValue(_Cols.Calculo_id), TTipoParamSP.Input)
            Sp.Param(New TValue(pUsuario_id), TTipoParamSP.Input)

            ' A failed execution is reported through Sp.MSG_Error, not an exception. Aplicar turns
            ' the resulting False into an exception to trigger its rollback.
            If Sp.Execute Then
                Return True
            Else
                Mensajes.Metodos.Save_Msg(Me, Sp.MSG_Error, "Aplicar_Calculo_Precios")
                _MsgError = Sp.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
