' Loads, edits and applies a local price calculation slip for one company and branch. ListKey
' reads the slip's header from the history tables and fetches its price lines through
' Consultar_Detalle_Precios. It places them in _Data as the tables "Encabezado" and "Detalle",
' while List returns a date-filtered index of slips instead. Modify writes each row of "Detalle"
' back to Boleta_Local_Detalle_Precios, and Aplicar puts that write and the
' Inv_Calculo_Precios_Local_Aplicar stored procedure in one transaction. The Emp/Suc/Boleta values
' in _Cols are the shared key: callers set them before ListKey, and Modificar_Detalle_Precios
' reloads them from the header before the procedure reads them.
Option Strict Off
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Built on TManagerTable and uses its _Transaccion, _Data, _MsgError, _Eof and Clear members.
''' _Data is the result callers read after ListKey or List. Each public operation reports failure by
''' returning False, with the text left in _MsgError.
''' </summary>
Public Class TCalculoPreciosLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record for the slip in hand. ListKey and Consultar_Detalle_Precios filter by its
    ''' Emp_id, Suc_id and Boleta_id. Modificar_Detalle_Precios overwrites those three from the
    ''' loaded header. Aplicar_Calculo_Precios passes them to the stored procedure. List resets the
    ''' record, and Record_Load fills it from a data row.
    ''' </summary>
    Private _Cols As New TRegCalculoPreciosLocal
    ''' <summary>
    ''' When True, Modify opens, commits and rolls back its own transaction. Aplicar sets it to
    ''' False for the length of its call, so Modify runs inside Aplicar's transaction instead of
    ''' starting a second one. The Finally in Aplicar restores it to True.
    ''' </summary>
    Private _Iniciar_Transaccion As Boolean = True

    ''' <summary>
    ''' The connection is handed straight to the base class. Every query, update and procedure call
    ''' below is built on _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the working record. Setting it replaces the whole record, so a caller assigns
    ''' Emp_id, Suc_id and Boleta_id here before calling ListKey.
    ''' </summary>
    Public Property Col() As TRegCalculoPreciosLocal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCalculoPreciosLocal)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports success without touching the database; no rows are created through this class.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Saves the edited price lines held in _Data("Detalle") by way of Modificar_Detalle_Precios. A
    ''' successful ListKey must have run first, because the save reads both the "Encabezado" and
    ''' "Detalle" tables.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            ' The transaction is opened only when Modify owns it. Under Aplicar the flag is False,
            ' and the outer transaction is already open.
            If Me._Iniciar_Transaccion Then Me._Transaccion.BeginTransaction()

            ' A failed save is turned into an exception so that control reaches the Catch block
            ' and its rollback, with the message already in _MsgError.
            If Not Modificar_Detalle_Precios() Then Throw New Exception(_MsgError)

            If Me._Iniciar_Transaccion Then Me._Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' The error is logged and kept in _MsgError. When Modify was called from Aplicar,
            ' Aplicar logs the same text again after it rethrows.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            ' Rolls back only a transaction this method opened. Under Aplicar, the rollback is
            ' left to Aplicar's own Catch block.
            If Me._Iniciar_Transaccion Then Me._Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports success without deleting anything; this class removes no slips.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Return True

    End Function
    ''' <summary>
    ''' Loads one slip, identified by _Cols.Emp_id, Suc_id and Boleta_id, into _Data. The header
    ''' comes from the history tables and the price lines from Consultar_Detalle_Precios. Returns
    ''' False with "El Calculo no existe" when the history holds no matching rows.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim q As New TQuery(_Transaccion.Conexion)

            ' The join yields one row per detail line, and Distinct collapses lines that share the
            ' same exchange rate and net cost. For example, two lines with Detalle_Tipo_Cambio 1
            ' and Detalle_Costo_Neto 10 and 12 leave two header rows. All header rows carry the
            ' same Emp/Suc/Boleta values, because the filters fix them.
            q.Distinct = True
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Boleta_Id"))
            q.Selected(New TField("B", "Detalle_Tipo_Cambio"))
            q.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            q.Selected(New TField("B", "Detalle_Costo_Neto"))


            ' Header A and detail B are both read from the history tables, not from
            ' Boleta_Local_Detalle_Precios, which holds the price lines.
            q.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            q.From(New TFrom("Boleta_Local_Detalle_Hist", "B", True))

            q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            ' Header rows with Bodega_Id 0 are excluded. A slip that exists only with that value
            ' is reported as not found.
            q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(0))
            q.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))

            ' These four equalities join each detail row to its header on company, branch,
            ' warehouse and slip.
            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            q.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            q.Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            ' Detail rows with Detalle_Id 0 are left out. A slip whose only lines have that id
            ' yields no header rows and is reported as not found.
            q.Where(New TField("B", "Detalle_Id"), OperadoresFiltros.Diferente, New TValue(0))


            If q.Open Then

                If q.RowCount > 0 Then

                    ' _MsgError is cleared first because Consultar_Detalle_Precios returns Nothing
                    ' both on failure and when the slip has no price lines. A non-empty message
                    ' afterwards is what marks the failure case.
                    _MsgError = ""
                    Dim Detalle As DataTable = Consultar_Detalle_Precios()
                    ' When the lookup failed, this returns before Clear() runs, so _Data is left
                    ' untouched on that path. The replacement table created below has no columns
                    ' and no rows, so Modificar_Detalle_Precios loops zero times over it.
                    If Detalle Is Nothing Then
                        If _MsgError <> "" Then Return False
                        Detalle = New DataTable("Detalle")
                    End If
                    ' Clear() runs only after both queries have succeeded, just before the new
                    ' tables are added.
                    Clear()

                    ' Modificar_Detalle_Precios finds the header by this name and reads its keys
                    ' from Rows(0).
                    q.Data.TableName = "Encabezado"

                    ' Encabezado is added before Detalle, so after a successful ListKey the header
                    ' is table 0 and the price lines are table 1.
                    _Data.Tables.Add(q.Data)
                    ' For a slip without price lines, an empty "Detalle" table is added.
                    _Data.Tables.Add(Detalle)

                    Return True

                Else

                    ' The query ran but matched nothing, for example because the slip is absent
                    ' from the history or has only zero warehouse or detail ids.
                    _MsgError = "El Calculo no existe"
                    Return False

                End If

            Else
                ' The query failed to open. Its error is logged under "ListKey" and returned
                ' through _MsgError, and _Data keeps its previous contents.
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception raised while building or running the queries is also reported as
            ' False. Here too _Data is not cleared.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds an index of price calculation slips for Param.Empresa and Param.Sucursal, with a line
    ''' date between Param.FechaDesde and Param.FechaHasta. The result goes in _Data as its only
    ''' table, with columns Emp_Id, Suc_id, Id and Fecha.
    ''' </summary>
    Public Overloads Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim q As New TQuery(_Transaccion.Conexion)

            ' A row holds a slip and one line date. A slip whose lines carry two different
            ' Detalle_Fecha values in the range therefore appears twice, once for each date.
            q.Distinct = True

            q.Selected(New TField("A", "Emp_id", "Emp_Id"))
            q.Selected(New TField("A", "Suc_id", "Suc_id"))
            ' Boleta_id is renamed to Id and Detalle_Fecha to Fecha, so callers read those names
            ' from the list, not the table's own column names.
            q.Selected(New TField("A", "Boleta_id", "Id"))
            q.Selected(New TField("A", "Detalle_Fecha", "Fecha"))

            q.From(New TFrom("Boleta_Local_Detalle_Precios", "A", True))

            q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Rows with a zero slip id or zero detail id are excluded, as in ListKey.
            q.Where(New TField("A", "Boleta_id"), OperadoresFiltros.Diferente, New TValue(0))
            q.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Diferente, New TValue(0))
            ' Both range ends are inclusive. With FechaDesde equal to FechaHasta, only lines whose
            ' Detalle_Fecha equals that value are listed.
            q.Where(New TField("A", "Detalle_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            q.Where(New TField("A", "Detalle_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            ' Newest slip ids come first.
            q.OrdenBy("A", "Boleta_id", TipoOrden.Descendente)

            If q.Open Then

                ' An empty result is still a success: the method returns True with _Eof set and an
                ' empty table in _Data.
                _Eof = (q.RowCount <= 0)

                Clear()

                _Data.Tables.Add(q.Data)

                _MsgError = ""


                ' The working record is reset, so keys from a slip loaded earlier must be set
                ' again before the next ListKey.
                _Cols.Initialize()

                Return True

            Else
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Saves the edited price lines and then runs the apply procedure for the slip, both in one
    ''' transaction that this method opens. Either step failing rolls back both, and the method
    ''' returns False. pUsuario_id is passed to the procedure as its fourth argument.
    ''' </summary>
    Public Overloads Function Aplicar(ByVal pUsuario_id As Long) As Boolean
        Try

            ' Stops Modify from opening its own transaction, so the line updates and the procedure
            ' commit or roll back together.
            _Iniciar_Transaccion = False

            Me._Transaccion.BeginTransaction()

            ' Modify must run before the procedure: Modificar_Detalle_Precios copies Emp_id,
            ' Suc_id and Boleta_id from the loaded header into _Cols, and Aplicar_Calculo_Precios
            ' reads those values.
            If Not Modify() Then Throw New Exception(_MsgError)

            ' Runs on the same connection and inside the same open transaction as the updates
            ' above.
            If Not Aplicar_Calculo_Precios(pUsuario_id) Then Throw New Exception(_MsgError)

            Me._Transaccion.Commit()

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            ' Undoes the line updates as well when the procedure fails, since nothing was
            ' committed in between.
            Me._Transaccion.RollBack()
            Return False
        Finally
            ' Restores the default in both outcomes, so a later stand-alone Modify again manages
            ' its own transaction.
            _Iniciar_Transaccion = True
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols after resetting it. The row's columns
    ''' must use the names read below; a missing column or a DBNull value makes the CType
    ''' conversions throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CType(.Item("Emp_id"), Integer)
            _Cols.Suc_id = CType(.Item("Suc_id"), Integer)
            ' The slip id is read from a column named Calculo_id, not Boleta_id.
            _Cols.Boleta_id = CType(.Item("Calculo_id"), Integer)
            _Cols.Detalle_id = CType(.Item("Detalle_id"), Integer)
            _Cols.Articulo_id = CType(.Item("Articulo_id"), String)
            _Cols.Impuesto_Porc = CType(.Item("Impuesto_Porc"), Double)
            _Cols.Fecha = CType(.Item("Detalle_Fecha"), Date)
            ' Each of the six price levels reads the same nine values: margin, gross price, tax,
            ' net price, rounding mode, rounded price, final tax, final price and final margin.
            ' Rounding is the only one converted to Integer.
            _Cols.Margen1 = CType(.Item("Detalle_Margen1"), Double)
            _Cols.Precio_Bruto1 = CType(.Item("Detalle_Precio_Bruto1"), Double)
            _Cols.Impuesto1 = CType(.Item("Detalle_Impuesto1"), Double)
            _Cols.Precio_Neto1 = CType(.Item("Detalle_Precio_Neto1"), Double)
            _Cols.Redondeo1 = CType(.Item("Detalle_Redondeo1"), Integer)
            _Cols.Precio_Red1 = CType(.Item("Detalle_Precio_Red1"), Double)
            _Cols.Impuesto_Final1 = CType(.Item("Detalle_Impuesto_Final1"), Double)
            _Cols.Precio_Final1 = CType(.Item("Detalle_Precio_Final1"), Double)
            _Cols.Margen_Final1 = CType(.Item("Detalle_Margen_Final1"), Double)
            _Cols.Margen2 = CType(.Item("Detalle_Margen2"), Double)
            _Cols.Precio_Bruto2 = CType(.Item("Detalle_Precio_Bruto2"), Double)
            _Cols.Impuesto2 = CType(.Item("Detalle_Impuesto2"), Double)
            _Cols.Precio_Neto2 = CType(.Item("Detalle_Precio_Neto2"), Double)
            _Cols.Redondeo2 = CType(.Item("Detalle_Redondeo2"), Integer)
            _Cols.Precio_Red2 = CType(.Item("Detalle_Precio_Red2"), Double)
            _Cols.Impuesto_Final2 = CType(.Item("Detalle_Impuesto_Final2"), Double)
            _Cols.Precio_Final2 = CType(.Item("Detalle_Precio_Final2"), Double)
            _Cols.Margen_Final2 = CType(.Item("Detalle_Margen_Final2"), Double)
            _Cols.Margen3 = CType(.Item("Detalle_Margen3"), Double)
            _Cols.Precio_Bruto3 = CType(.Item("Detalle_Precio_Bruto3"), Double)
            _Cols.Impuesto3 = CType(.Item("Detalle_Impuesto3"), Double)
            _Cols.Precio_Neto3 = CType(.Item("Detalle_Precio_Neto3"), Double)
            _Cols.Redondeo3 = CType(.Item("Detalle_Redondeo3"), Integer)
            _Cols.Precio_Red3 = CType(.Item("Detalle_Precio_Red3"), Double)
            _Cols.Impuesto_Final3 = CType(.Item("Detalle_Impuesto_Final3"), Double)
            _Cols.Precio_Final3 = CType(.Item("Detalle_Precio_Final3"), Double)
            _Cols.Margen_Final3 = CType(.Item("Detalle_Margen_Final3"), Double)
            _Cols.Margen4 = CType(.Item("Detalle_Margen4"), Double)
            _Cols.Precio_Bruto4 = CType(.Item("Detalle_Precio_Bruto4"), Double)
            _Cols.Impuesto4 = CType(.Item("Detalle_Impuesto4"), Double)
            _Cols.Precio_Neto4 = CType(.Item("Detalle_Precio_Neto4"), Double)
            _Cols.Redondeo4 = CType(.Item("Detalle_Redondeo4"), Integer)
            _Cols.Precio_Red4 = CType(.Item("Detalle_Precio_Red4"), Double)
            _Cols.Impuesto_Final4 = CType(.Item("Detalle_Impuesto_Final4"), Double)
            _Cols.Precio_Final4 = CType(.Item("Detalle_Precio_Final4"), Double)
            _Cols.Margen_Final4 = CType(.Item("Detalle_Margen_Final4"), Double)
            _Cols.Margen5 = CType(.Item("Detalle_Margen5"), Double)
            _Cols.Precio_Bruto5 = CType(.Item("Detalle_Precio_Bruto5"), Double)
            _Cols.Impuesto5 = CType(.Item("Detalle_Impuesto5"), Double)
            _Cols.Precio_Neto5 = CType(.Item("Detalle_Precio_Neto5"), Double)
            _Cols.Redondeo5 = CType(.Item("Detalle_Redondeo5"), Integer)
            _Cols.Precio_Red5 = CType(.Item("Detalle_Precio_Red5"), Double)
            _Cols.Impuesto_Final5 = CType(.Item("Detalle_Impuesto_Final5"), Double)
            _Cols.Precio_Final5 = CType(.Item("Detalle_Precio_Final5"), Double)
            _Cols.Margen_Final5 = CType(.Item("Detalle_Margen_Final5"), Double)
            _Cols.Margen6 = CType(.Item("Detalle_Margen6"), Double)
            _Cols.Precio_Bruto6 = CType(.Item("Detalle_Precio_Bruto6"), Double)
            _Cols.Impuesto6 = CType(.Item("Detalle_Impuesto6"), Double)
            _Cols.Precio_Neto6 = CType(.Item("Detalle_Precio_Neto6"), Double)
            _Cols.Redondeo6 = CType(.Item("Detalle_Redondeo6"), Integer)
            _Cols.Precio_Red6 = CType(.Item("Detalle_Precio_Red6"), Double)
            _Cols.Impuesto_Final6 = CType(.Item("Detalle_Impuesto_Final6"), Double)
            _Cols.Precio_Final6 = CType(.Item("Detalle_Precio_Final6"), Double)
            _Cols.Margen_Final6 = CType(.Item("Detalle_Margen_Final6"), Double)
            ' The unit cost follows after the six level groups.
            _Cols.Costo_Unitario = CType(.Item("Detalle_Costo_Unitario"), Double)

            ' These are three sets of six external prices, Prop, Actual and Nuevo, numbered by
            ' level like the groups above.
            _Cols.Precio_Ext_Prop1 = CType(.Item("Detalle_Precio_Ext_Prop1"), Double)
            _Cols.Precio_Ext_Prop2 = CType(.Item("Detalle_Precio_Ext_Prop2"), Double)
            _Cols.Precio_Ext_Prop3 = CType(.Item("Detalle_Precio_Ext_Prop3"), Double)
            _Cols.Precio_Ext_Prop4 = CType(.Item("Detalle_Precio_Ext_Prop4"), Double)
            _Cols.Precio_Ext_Prop5 = CType(.Item("Detalle_Precio_Ext_Prop5"), Double)
            _Cols.Precio_Ext_Prop6 = CType(.Item("Detalle_Precio_Ext_Prop6"), Double)
            _Cols.Precio_Ext_Actual1 = CType(.Item("Detalle_Precio_Ext_Actual1"), Double)
            _Cols.Precio_Ext_Actual2 = CType(.Item("Detalle_Precio_Ext_Actual2"), Double)
            _Cols.Precio_Ext_Actual3 = CType(.Item("Detalle_Precio_Ext_Actual3"), Double)
            _Cols.Precio_Ext_Actual4 = CType(.Item("Detalle_Precio_Ext_Actual4"), Double)
            _Cols.Precio_Ext_Actual5 = CType(.Item("Detalle_Precio_Ext_Actual5"), Double)
            _Cols.Precio_Ext_Actual6 = CType(.Item("Detalle_Precio_Ext_Actual6"), Double)
            _Cols.Precio_Ext_Nuevo1 = CType(.Item("Detalle_Precio_Ext_Nuevo1"), Double)
            _Cols.Precio_Ext_Nuevo2 = CType(.Item("Detalle_Precio_Ext_Nuevo2"), Double)
            _Cols.Precio_Ext_Nuevo3 = CType(.Item("Detalle_Precio_Ext_Nuevo3"), Double)
            _Cols.Precio_Ext_Nuevo4 = CType(.Item("Detalle_Precio_Ext_Nuevo4"), Double)
            _Cols.Precio_Ext_Nuevo5 = CType(.Item("Detalle_Precio_Ext_Nuevo5"), Double)
            _Cols.Precio_Ext_Nuevo6 = CType(.Item("Detalle_Precio_Ext_Nuevo6"), Double)

        End With


    End Sub

    ''' <summary>
    ''' Returns the constant 1; no query is made for a next id.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


#Region " SP "

    ''' <summary>
    ''' Writes each row of _Data("Detalle") into Boleta_Local_Detalle_Precios, one UPDATE per line,
    ''' keyed by the header's company, branch and slip plus the row's Detalle_id. It stops at the
    ''' first failed update and returns False. Updates already run stay pending in the caller's
    ''' transaction, which the caller then rolls back.
    ''' </summary>
    Private Function Modificar_Detalle_Precios() As Boolean
        Try

            ' The keys come from the loaded header, not from whatever _Cols held before. A header
            ' table that is missing or has no rows throws here and is reported through the Catch
            ' block.
            _Cols.Emp_id = CType(_Data.Tables("Encabezado").Rows(0)("Emp_id"), Integer)
            _Cols.Suc_id = CType(_Data.Tables("Encabezado").Rows(0)("Suc_id"), Integer)
            _Cols.Boleta_id = CType(_Data.Tables("Encabezado").Rows(0)("Boleta_id"), Integer)


            ' One TUpdate is reused for every line. It is cleared after each successful execute,
            ' so values and filters from one row do not carry into the next.
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim Det As DataRow = Nothing

            ' A "Detalle" table with no rows, such as the one ListKey adds when the slip has no
            ' price lines, leads straight to the final return True with nothing written.
            For Each Det In _Data.Tables("Detalle").Rows

                ' The table name is assigned again on every pass, after the Clear at the end of
                ' the previous one.
                Update.Table = "Boleta_Local_Detalle_Precios"
                ' Only stored columns are written. Read-only columns from
                ' Consultar_Detalle_Precios, such as Articulo_Nombre, Detalle_Estado, the Original
                ' and AC prices and the AxS_* values, are not sent back.
                Update.SetValue("Articulo_id", New TValue(Det("Articulo_id")))
                Update.SetValue("Impuesto_Porc", New TValue(Det("Impuesto_Porc")))
                Update.SetValue("Detalle_Fecha", New TValue(Det("Detalle_Fecha")))
                ' The six level groups are written in the same nine-column layout that Record_Load
                ' reads. Detalle_Precio_Bruto and Detalle_Precio_Final hold the recomputed values
                ' from Consultar_Detalle_Precios unless the row was edited, so saving an unedited
                ' slip still replaces the stored prices with those values.
                Update.SetValue("Detalle_Margen1", New TValue(Det("Detalle_Margen1")))
                Update.SetValue("Detalle_Precio_Bruto1", New TValue(Det("Detalle_Precio_Bruto1")))
                Update.SetValue("Detalle_Impuesto1", New TValue(Det("Detalle_Impuesto1")))
                Update.SetValue("Detalle_Precio_Neto1", New TValue(Det("Detalle_Precio_Neto1")))
                Update.SetValue("Detalle_Redondeo1", New TValue(Det("Detalle_Redondeo1")))
                Update.SetValue("Detalle_Precio_Red1", New TValue(Det("Detalle_Precio_Red1")))
                Update.SetValue("Detalle_Impuesto_Final1", New TValue(Det("Detalle_Impuesto_Final1")))
                Update.SetValue("Detalle_Precio_Final1", New TValue(Det("Detalle_Precio_Final1")))
                Update.SetValue("Detalle_Margen_Final1", New TValue(Det("Detalle_Margen_Final1")))
                Update.SetValue("Detalle_Margen2", New TValue(Det("Detalle_Margen2")))
                Update.SetValue("Detalle_Precio_Bruto2", New TValue(Det("Detalle_Precio_Bruto2")))
                Update.SetValue("Detalle_Impuesto2", New TValue(Det("Detalle_Impuesto2")))
                Update.SetValue("Detalle_Precio_Neto2", New TValue(Det("Detalle_Precio_Neto2")))
                Update.SetValue("Detalle_Redondeo2", New TValue(Det("Detalle_Redondeo2")))
                Update.SetValue("Detalle_Precio_Red2", New TValue(Det("Detalle_Precio_Red2")))
                Update.SetValue("Detalle_Impuesto_Final2", New TValue(Det("Detalle_Impuesto_Final2")))
                Update.SetValue("Detalle_Precio_Final2", New TValue(Det("Detalle_Precio_Final2")))
                Update.SetValue("Detalle_Margen_Final2", New TValue(Det("Detalle_Margen_Final2")))
                Update.SetValue("Detalle_Margen3", New TValue(Det("Detalle_Margen3")))
                Update.SetValue("Detalle_Precio_Bruto3", New TValue(Det("Detalle_Precio_Bruto3")))
                Update.SetValue("Detalle_Impuesto3", New TValue(Det("Detalle_Impuesto3")))
                Update.SetValue("Detalle_Precio_Neto3", New TValue(Det("Detalle_Precio_Neto3")))
                Update.SetValue("Detalle_Redondeo3", New TValue(Det("Detalle_Redondeo3")))
                Update.SetValue("Detalle_Precio_Red3", New TValue(Det("Detalle_Precio_Red3")))
                Update.SetValue("Detalle_Impuesto_Final3", New TValue(Det("Detalle_Impuesto_Final3")))
                Update.SetValue("Detalle_Precio_Final3", New TValue(Det("Detalle_Precio_Final3")))
                Update.SetValue("Detalle_Margen_Final3", New TValue(Det("Detalle_Margen_Final3")))
                Update.SetValue("Detalle_Margen4", New TValue(Det("Detalle_Margen4")))
                Update.SetValue("Detalle_Precio_Bruto4", New TValue(Det("Detalle_Precio_Bruto4")))
                Update.SetValue("Detalle_Impuesto4", New TValue(Det("Detalle_Impuesto4")))
                Update.SetValue("Detalle_Precio_Neto4", New TValue(Det("Detalle_Precio_Neto4")))
                Update.SetValue("Detalle_Redondeo4", New TValue(Det("Detalle_Redondeo4")))
                Update.SetValue("Detalle_Precio_Red4", New TValue(Det("Detalle_Precio_Red4")))
                Update.SetValue("Detalle_Impuesto_Final4", New TValue(Det("Detalle_Impuesto_Final4")))
                Update.SetValue("Detalle_Precio_Final4", New TValue(Det("Detalle_Precio_Final4")))
                Update.SetValue("Detalle_Margen_Final4", New TValue(Det("Detalle_Margen_Final4")))
                Update.SetValue("Detalle_Margen5", New TValue(Det("Detalle_Margen5")))
                Update.SetValue("Detalle_Precio_Bruto5", New TValue(Det("Detalle_Precio_Bruto5")))
                Update.SetValue("Detalle_Impuesto5", New TValue(Det("Detalle_Impuesto5")))
                Update.SetValue("Detalle_Precio_Neto5", New TValue(Det("Detalle_Precio_Neto5")))
                Update.SetValue("Detalle_Redondeo5", New TValue(Det("Detalle_Redondeo5")))
                Update.SetValue("Detalle_Precio_Red5", New TValue(Det("Detalle_Precio_Red5")))
                Update.SetValue("Detalle_Impuesto_Final5", New TValue(Det("Detalle_Impuesto_Final5")))
                Update.SetValue("Detalle_Precio_Final5", New TValue(Det("Detalle_Precio_Final5")))
                Update.SetValue("Detalle_Margen_Final5", New TValue(Det("Detalle_Margen_Final5")))
                Update.SetValue("Detalle_Margen6", New TValue(Det("Detalle_Margen6")))
                Update.SetValue("Detalle_Precio_Bruto6", New TValue(Det("Detalle_Precio_Bruto6")))
                Update.SetValue("Detalle_Impuesto6", New TValue(Det("Detalle_Impuesto6")))
                Update.SetValue("Detalle_Precio_Neto6", New TValue(Det("Detalle_Precio_Neto6")))
                Update.SetValue("Detalle_Redondeo6", New TValue(Det("Detalle_Redondeo6")))
                Update.SetValue("Detalle_Precio_Red6", New TValue(Det("Detalle_Precio_Red6")))
                Update.SetValue("Detalle_Impuesto_Final6", New TValue(Det("Detalle_Impuesto_Final6")))
                Update.SetValue("Detalle_Precio_Final6", New TValue(Det("Detalle_Precio_Final6")))
                Update.SetValue("Detalle_Margen_Final6", New TValue(Det("Detalle_Margen_Final6")))
                ' The unit cost and the three sets of external prices follow, one column per
                ' level.
                Update.SetValue("Detalle_Costo_Unitario", New TValue(Det("Detalle_Costo_Unitario")))
                Update.SetValue("Detalle_Precio_Ext_Prop1", New TValue(Det("Detalle_Precio_Ext_Prop1")))
                Update.SetValue("Detalle_Precio_Ext_Prop2", New TValue(Det("Detalle_Precio_Ext_Prop2")))
                Update.SetValue("Detalle_Precio_Ext_Prop3", New TValue(Det("Detalle_Precio_Ext_Prop3")))
                Update.SetValue("Detalle_Precio_Ext_Prop4", New TValue(Det("Detalle_Precio_Ext_Prop4")))
                Update.SetValue("Detalle_Precio_Ext_Prop5", New TValue(Det("Detalle_Precio_Ext_Prop5")))
                Update.SetValue("Detalle_Precio_Ext_Prop6", New TValue(Det("Detalle_Precio_Ext_Prop6")))
                Update.SetValue("Detalle_Precio_Ext_Actual1", New TValue(Det("Detalle_Precio_Ext_Actual1")))
                Update.SetValue("Detalle_Precio_Ext_Actual2", New TValue(Det("Detalle_Precio_Ext_Actual2")))
                Update.SetValue("Detalle_Precio_Ext_Actual3", New TValue(Det("Detalle_Precio_Ext_Actual3")))
                Update.SetValue("Detalle_Precio_Ext_Actual4", New TValue(Det("Detalle_Precio_Ext_Actual4")))
                Update.SetValue("Detalle_Precio_Ext_Actual5", New TValue(Det("Detalle_Precio_Ext_Actual5")))
                Update.SetValue("Detalle_Precio_Ext_Actual6", New TValue(Det("Detalle_Precio_Ext_Actual6")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo1", New TValue(Det("Detalle_Precio_Ext_Nuevo1")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo2", New TValue(Det("Detalle_Precio_Ext_Nuevo2")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo3", New TValue(Det("Detalle_Precio_Ext_Nuevo3")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo4", New TValue(Det("Detalle_Precio_Ext_Nuevo4")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo5", New TValue(Det("Detalle_Precio_Ext_Nuevo5")))
                Update.SetValue("Detalle_Precio_Ext_Nuevo6", New TValue(Det("Detalle_Precio_Ext_Nuevo6")))


                ' Company, branch and slip come from the header read above and are the same for
                ' every row.
                Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                Update.Where(New TField("Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                ' Each row updates only its own line. A Detalle_id with no match in the table
                ' updates nothing, and the loop still continues if Execute reports success.
                Update.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(Det("Detalle_id")))

                If Update.Execute Then
                    ' Clearing only on success keeps the failed statement's state available up to
                    ' the early return below.
                    Update.Clear()
                Else
                    ' The first failing line ends the loop. Lines after it are not attempted, and
                    ' lines before it have already been sent on the caller's transaction.
                    MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modificar_Detalle_Precios")
                    _MsgError = Update.MSG_Error
                    Return False
                End If


            Next

            ' Reached after each row has been updated, or at once when the table is empty.
            Return True

        Catch ex As Exception
            ' A missing "Detalle" table, or a row lacking one of the named columns, lands here and
            ' returns False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the slip's price lines as a table named "Detalle", with article name and branch cost
    ''' data joined in. Gross and final prices are recomputed from a cost chosen by a company
    ''' setting. The result is Nothing in two cases: on failure, when _MsgError is set, and when no
    ''' lines match, when _MsgError is left as it was. ListKey relies on clearing the message first
    ''' to tell them apart.
    ''' </summary>
    Private Function Consultar_Detalle_Precios() As DataTable 'Return DataTable

        Dim rData As DataTable = Nothing
        Dim rEmp As New TRegParamEmpresa
        ' Company parameters are read on the same connection as the query.
        Dim Param As New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)

        Try

            Dim q As New TQuery(Me._Transaccion.Conexion)


            ' Failing to load the parameters for _Cols.Emp_id throws here. The Catch block then
            ' returns Nothing with the parameter error in _MsgError.
            If Not Param.Load(_Cols.Emp_id) Then Throw New Exception(Param.MSG_Error)

            rEmp = Param.Param

            ' When Forma_Precio_Ult_Costo is True, prices are based on AxS_Ultimo_Costo; otherwise
            ' the Else branch uses AxS_Costo_Actual. Both branches read the same tables and
            ' filters and differ only in the cost field and the extra AC columns.
            If rEmp.Forma_Precio_Ult_Costo Then

                q.Selected(New TField("A", "Detalle_id"))
                q.Selected(New TField("A", "Articulo_id"))
                q.Selected(New TField("A", "Detalle_Estado"))
                ' The article name is the only column taken from Articulo_Info.
                q.Selected(New TField("B", "Articulo_Nombre"))
                q.Selected(New TField("A", "Impuesto_Porc"))
                q.Selected(New TField("A", "Detalle_Fecha"))
                q.Selected(New TField("A", "Detalle_Margen1"))

                ' Computed as cost × (1 + margin / 100). With an AxS_Ultimo_Costo of 1000 and a
                ' Detalle_Margen1 of 25, this gives 1000 × 1.25 = 1250. A margin of 0 gives the
                ' cost itself, and −10 gives 900. The stored Detalle_Precio_Bruto1 is not
                ' selected; this expression takes its name.
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen1"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto1"))

                q.Selected(New TField("A", "Detalle_Impuesto1"))
                q.Selected(New TField("A", "Detalle_Precio_Neto1"))
                q.Selected(New TField("A", "Detalle_Redondeo1"))
                q.Selected(New TField("A", "Detalle_Precio_Red1"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final1"))
                ' The final price uses the same expression as the gross price, so both start out
                ' equal for each level.
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen1"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final1"))
                q.Selected(New TField("A", "Detalle_Margen_Final1"))
                ' The unadjusted cost is carried under a per-level Original name, apart from the
                ' computed prices.
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original1"))
                ' Levels 2 to 6 repeat the level-1 pattern, each with its own Detalle_Margen
                ' value.
                q.Selected(New TField("A", "Detalle_Margen2"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen2"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto2"))
                q.Selected(New TField("A", "Detalle_Impuesto2"))
                q.Selected(New TField("A", "Detalle_Precio_Neto2"))
                q.Selected(New TField("A", "Detalle_Redondeo2"))
                q.Selected(New TField("A", "Detalle_Precio_Red2"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final2"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen2"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final2"))
                q.Selected(New TField("A", "Detalle_Margen_Final2"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original2"))
                q.Selected(New TField("A", "Detalle_Margen3"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen3"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto3"))
                q.Selected(New TField("A", "Detalle_Impuesto3"))
                q.Selected(New TField("A", "Detalle_Precio_Neto3"))
                q.Selected(New TField("A", "Detalle_Redondeo3"))
                q.Selected(New TField("A", "Detalle_Precio_Red3"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final3"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen3"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final3"))
                q.Selected(New TField("A", "Detalle_Margen_Final3"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original3"))
                q.Selected(New TField("A", "Detalle_Margen4"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen4"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto4"))

                q.Selected(New TField("A", "Detalle_Impuesto4"))
                q.Selected(New TField("A", "Detalle_Precio_Neto4"))
                q.Selected(New TField("A", "Detalle_Redondeo4"))
                q.Selected(New TField("A", "Detalle_Precio_Red4"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final4"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen4"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final4"))
                q.Selected(New TField("A", "Detalle_Margen_Final4"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original4"))
                q.Selected(New TField("A", "Detalle_Margen5"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen5"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto5"))
                q.Selected(New TField("A", "Detalle_Impuesto5"))
                q.Selected(New TField("A", "Detalle_Precio_Neto5"))
                q.Selected(New TField("A", "Detalle_Redondeo5"))
                q.Selected(New TField("A", "Detalle_Precio_Red5"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final5"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen5"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final5"))
                q.Selected(New TField("A", "Detalle_Margen_Final5"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original5"))
                q.Selected(New TField("A", "Detalle_Margen6"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen6"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto6"))
                q.Selected(New TField("A", "Detalle_Impuesto6"))
                q.Selected(New TField("A", "Detalle_Precio_Neto6"))
                q.Selected(New TField("A", "Detalle_Redondeo6"))
                q.Selected(New TField("A", "Detalle_Precio_Red6"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final6"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Ultimo_Costo"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen6"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final6"))
                q.Selected(New TField("A", "Detalle_Margen_Final6"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo", "Detalle_Precio_Bruto_Original6"))
                ' Both branch costs are returned in both branches, whichever one drove the prices
                ' above.
                q.Selected(New TField("A", "Detalle_Costo_Unitario"))
                q.Selected(New TField("C", "AxS_Costo_Actual"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo"))
                ' The stored external prices are returned as they are, with no recomputation.
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop6"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual6"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo6"))
                ' The branch article's six current prices are returned for comparison and are not
                ' written back by Modificar_Detalle_Precios.
                q.Selected(New TField("C", "AxS_Precio1"))
                q.Selected(New TField("C", "AxS_Precio2"))
                q.Selected(New TField("C", "AxS_Precio3"))
                q.Selected(New TField("C", "AxS_Precio4"))
                q.Selected(New TField("C", "AxS_Precio5"))
                q.Selected(New TField("C", "AxS_Precio6"))

                ' A holds the price lines, B the article names and C the per-branch article costs
                ' and prices.
                q.From(New TFrom("Boleta_Local_Detalle_Precios", "A", True))
                q.From(New TFrom("Articulo_Info", "B", True))
                q.From(New TFrom("Articulo_x_Sucursal", "C", True))

                ' Restricts the result to the slip in _Cols and skips lines with Detalle_id 0.
                q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                q.Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                q.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Diferente, New TValue(0))

                ' These equalities work as inner joins: a line whose article has no Articulo_Info
                ' row for the company is dropped from the result.
                q.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                q.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

                ' A line is also dropped when its article has no Articulo_x_Sucursal row for the
                ' same company and branch, and such lines are then not saved by
                ' Modificar_Detalle_Precios.
                q.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                q.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                q.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            Else

                ' This branch is based on current cost. The column list matches the first branch
                ' apart from the cost field, plus one Detalle_Precio_AC column per level.
                q.Selected(New TField("A", "Detalle_id"))
                q.Selected(New TField("A", "Articulo_id"))
                q.Selected(New TField("A", "Detalle_Estado"))
                q.Selected(New TField("B", "Articulo_Nombre"))
                q.Selected(New TField("A", "Impuesto_Porc"))
                q.Selected(New TField("A", "Detalle_Fecha"))
                q.Selected(New TField("A", "Detalle_Margen1"))

                ' Same formula with AxS_Costo_Actual: a current cost of 80 with a Detalle_Margen1
                ' of 50 gives 80 × 1.5 = 120.
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen1"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto1"))

                q.Selected(New TField("A", "Detalle_Impuesto1"))
                q.Selected(New TField("A", "Detalle_Precio_Neto1"))
                q.Selected(New TField("A", "Detalle_Redondeo1"))
                q.Selected(New TField("A", "Detalle_Precio_Red1"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final1"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen1"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final1"))
                q.Selected(New TField("A", "Detalle_Margen_Final1"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original1"))

                ' The AC column repeats the gross-price expression. It exists only in this branch,
                ' so code reading Detalle_Precio_AC must allow for its absence when the company
                ' prices from last cost.
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen1"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC1"))

                q.Selected(New TField("A", "Detalle_Margen2"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen2"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto2"))

                q.Selected(New TField("A", "Detalle_Impuesto2"))
                q.Selected(New TField("A", "Detalle_Precio_Neto2"))
                q.Selected(New TField("A", "Detalle_Redondeo2"))
                q.Selected(New TField("A", "Detalle_Precio_Red2"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final2"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen2"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final2"))
                q.Selected(New TField("A", "Detalle_Margen_Final2"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original2"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen2"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC2"))

                q.Selected(New TField("A", "Detalle_Margen3"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen3"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto3"))

                q.Selected(New TField("A", "Detalle_Impuesto3"))
                q.Selected(New TField("A", "Detalle_Precio_Neto3"))
                q.Selected(New TField("A", "Detalle_Redondeo3"))
                q.Selected(New TField("A", "Detalle_Precio_Red3"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final3"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen3"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final3"))
                q.Selected(New TField("A", "Detalle_Margen_Final3"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original3"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen3"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC3"))

                q.Selected(New TField("A", "Detalle_Margen4"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen4"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto4"))

                q.Selected(New TField("A", "Detalle_Impuesto4"))
                q.Selected(New TField("A", "Detalle_Precio_Neto4"))
                q.Selected(New TField("A", "Detalle_Redondeo4"))
                q.Selected(New TField("A", "Detalle_Precio_Red4"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final4"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen4"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final4"))
                q.Selected(New TField("A", "Detalle_Margen_Final4"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original4"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen4"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC4"))

                q.Selected(New TField("A", "Detalle_Margen5"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen5"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto5"))

                q.Selected(New TField("A", "Detalle_Impuesto5"))
                q.Selected(New TField("A", "Detalle_Precio_Neto5"))
                q.Selected(New TField("A", "Detalle_Redondeo5"))
                q.Selected(New TField("A", "Detalle_Precio_Red5"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final5"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen5"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final5"))
                q.Selected(New TField("A", "Detalle_Margen_Final5"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original5"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen5"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC5"))

                q.Selected(New TField("A", "Detalle_Margen6"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen6"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Bruto6"))

                q.Selected(New TField("A", "Detalle_Impuesto6"))
                q.Selected(New TField("A", "Detalle_Precio_Neto6"))
                q.Selected(New TField("A", "Detalle_Redondeo6"))
                q.Selected(New TField("A", "Detalle_Precio_Red6"))
                q.Selected(New TField("A", "Detalle_Impuesto_Final6"))
                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen6"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_Final6"))
                q.Selected(New TField("A", "Detalle_Margen_Final6"))
                q.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Precio_Bruto_Original6"))

                q.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Mult,
                                            New TExpOperation(New TValue(1), OperacionExp.Suma,
                                            New TExpOperation(New TField("A", "Detalle_Margen6"), OperacionExp.Div, New TValue(100))),
                                            "Detalle_Precio_AC6"))

                ' Unit cost and both branch costs follow, in the same order as in the first
                ' branch.
                q.Selected(New TField("A", "Detalle_Costo_Unitario"))
                q.Selected(New TField("C", "AxS_Costo_Actual"))
                q.Selected(New TField("C", "AxS_Ultimo_Costo"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Prop6"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Actual6"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo1"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo2"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo3"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo4"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo5"))
                q.Selected(New TField("A", "Detalle_Precio_Ext_Nuevo6"))
                q.Selected(New TField("C", "AxS_Precio1"))
                q.Selected(New TField("C", "AxS_Precio2"))
                q.Selected(New TField("C", "AxS_Precio3"))
                q.Selected(New TField("C", "AxS_Precio4"))
                q.Selected(New TField("C", "AxS_Precio5"))
                q.Selected(New TField("C", "AxS_Precio6"))

                ' Tables, joins and filters are the same as in the first branch.
                q.From(New TFrom("Boleta_Local_Detalle_Precios", "A", True))
                q.From(New TFrom("Articulo_Info", "B", True))
                q.From(New TFrom("Articulo_x_Sucursal", "C", True))

                q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                q.Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                q.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Diferente, New TValue(0))

                q.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                q.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

                q.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                q.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                q.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            End If


            ' The query runs once, after either branch has built it.
            If q.Open Then

                ' With zero rows, rData stays Nothing and _MsgError is left untouched, which
                ' ListKey treats as a slip with no price lines.
                If q.RowCount > 0 Then
                    rData = q.Data
                    ' The name lets Modificar_Detalle_Precios find the table inside _Data.
                    rData.TableName = "Detalle"

                End If

            Else
                ' A failed open is logged under this method's name and returns Nothing with
                ' _MsgError set.
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Consultar_Detalle_Precios")
                _MsgError = q.MSG_Error
            End If

            ' Returns the table, or Nothing for either of the two cases above.
            Return rData

        Catch ex As Exception
            ' Exceptions, including a failed parameter load, also return Nothing with _MsgError
            ' set.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            Return rData
        End Try
    End Function


    ''' <summary>
    ''' Runs the Inv_Calculo_Precios_Local_Aplicar stored procedure for the slip in _Cols on behalf
    ''' of pUsuario_id. It is only called from Aplicar, after Modify has refreshed the keys and
    ''' inside Aplicar's transaction.
    ''' </summary>
    Private Function Aplicar_Calculo_Precios(ByVal pUsuario_id As Long) As Boolean

        Try

            ' The procedure is built on the transaction's connection, so its changes commit or
            ' roll back with the line updates.
            Dim SP As New TStoreProcedure(Me._Transaccion.Conexion)
            SP.SpName = "Inv_Calculo_Precios_Local_Aplicar"

            ' Parameters are added in this order: company, branch, slip and then user.
            SP.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Boleta_id), TTipoParamSP.Input)
            SP.Param(New TValue(pUsuario_id), TTipoParamSP.Input)

            ' A failed execute is logged under this method's name and returned as False, which
            ' makes Aplicar throw and roll back.
            If Not SP.Execute Then
                MENSAJES.Metodos.Save_Msg(Me, SP.MSG_Error, "Aplicar_Calculo_Precios")
                _MsgError = SP.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region


End Class
