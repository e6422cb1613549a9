' Persists returns of goods to a supplier across four tables: a header, detail lines, lot lines
' and per-line taxes. It also provides read queries for listing, loading, printing and scanning.
' Most reads and writes are keyed by the Emp_Id, Suc_Id, Bodega_Id and Devolucion_Id held in the
' shared _Cols record, so callers fill those before calling. Insert writes the header and then its
' children in one transaction. Modify, Modify_Aplicar and Remove first read the stored status and
' refuse when it is "AP" or the header is gone, then replace or delete children in one
' transaction. Record_Load fills _Cols from a header row and then queries the detail, tax and lot
' data sets.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Data manager for one supplier return. It overrides Insert, Modify, Remove, ListKey, List,
''' Record_Load and GetNext_Identity from TManagerTable and adds Aplicar, Modify_Aplicar, Imprimir,
''' Scaneo and refrescarExistencias. Shared state lives in _Cols plus _Transaccion, _Data, _MsgError
''' and _Eof, which are used here but declared outside this class.
''' </summary>
Public Class TDevolucionProveedor
    Inherits TManagerTable

    ''' <summary>
    ''' Company parameters loaded by Cargar_Moneda and read for Moneda_Local and Moneda_Dolar when
    ''' the dollar total is computed. It stays Nothing until the first Cargar_Moneda call.
    ''' </summary>
    Private _ParamEmpresa As TRegParamEmpresa
    ''' <summary>
    ''' Exchange-rate helper, rebuilt on every Cargar_Moneda call. Its Col.Monto is both passed to
    ''' Aplica_Cambio and stored as Devolucion_Tipo_Cambio, so a header write saves the same rate it
    ''' converted with.
    ''' </summary>
    Private _Moneda_Tipo_Cambio As TMonedaCambio

    ''' <summary>
    ''' The current return. Its key fields select rows in most queries and writes, and its Detalle,
    ''' Lotes and Impuestos data sets carry the child rows. It is reused across calls, so values
    ''' from an earlier operation stay until Initialize or a load overwrites them.
    ''' </summary>
    Private _Cols As New TRegDevolucionProveedor

    ''' <summary>
    ''' Only forwards the connection to the base class; _Cols is already built by its field
    ''' initializer.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Gives callers the shared record. Setting it replaces the record from which every later
    ''' operation reads its keys and child rows.
    ''' </summary>
    Public Property Col As TRegDevolucionProveedor
        Get
            Return _Cols
        End Get
        Set(value As TRegDevolucionProveedor)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new return. All four inserts share one transaction, so a failure in any step
    ''' undoes the header and any children already written. Each helper signals failure by returning
    ''' False with _MsgError set, and the Throw routes that into the single Catch path.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            '* Inicia la Transaccion
            _Transaccion.BeginTransaction()

            '*** Inserta el Encabezado
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)

            '*** Inserta el Detalle
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
            
            '*** Inserta el Detalle Lote
            If Not Insertar_Detalle_Lotes() Then Throw New Exception(_MsgError)

            '*** Inserta el Impuesto
            If Not Insertar_Impuestos() Then Throw New Exception(_MsgError)

            '* Confirma la transaccion
            _Transaccion.Commit()

            ' Reached only after Commit; _Cols.Devolucion_Id now holds the number assigned by
            ' Insertar_Encabezado.
            Return True

        Catch ex As Exception
            '* Devuelve el estado de la trasaccion
            Call Save_Msg(Me, ex.Message, ex.Source)
            ' The exception text is kept for the caller; for a helper failure it is the same text
            ' the helper put in _MsgError.
            _MsgError = ex.Message
            ' Rolled back without a guard, whereas Modify and Remove check Iniciada; here
            ' BeginTransaction is the first statement in the Try.
            _Transaccion.RollBack()

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing return by rewriting the header and replacing all detail, lot and tax
    ''' rows. The status check runs before the transaction, so a return already applied ("AP") or no
    ''' longer present is refused without a transaction being opened.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        ' Records whether BeginTransaction ran, so the Catch rolls back only a transaction this
        ' call opened. A refusal from ValidaEstadoDevolucion leaves it False.
        Dim Iniciada As Boolean = False
        Try
            Dim MsgMod As String
            ' An empty string means the return may be changed; any other value is the user-facing
            ' reason. For example, status AP on return 5 yields "La Devolución 5 ya fue aplicada
            ' por otro usuario.".
            MsgMod = ValidaEstadoDevolucion()
            If MsgMod <> "" Then
                Throw New Exception(MsgMod)
            Else
                '* Inicia la Transaccion
                _Transaccion.BeginTransaction()
                Iniciada = True

                '*** Modificar el Encabezado
                If Not Modificar_Encabezado() Then Throw New Exception(_MsgError)

                '*** Modificar el Detalle
                If Not Modificar_Detalle() Then Throw New Exception(_MsgError)

                '*** Modificar el Detalle Lote
                If Not Modificar_Detalle_Lote() Then Throw New Exception(_MsgError)

                '*** Modificar el Impuesto
                If Not Modificar_Impuestos() Then Throw New Exception(_MsgError)

                '* Confirma la transaccion
                _Transaccion.Commit()
            End If
                ' Reached only when validation passed and Commit ran, since every other path
                ' throws into the Catch.
                Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If Iniciada Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Variant of Modify for the apply flow. It runs the same status check and header and detail
    ''' rewrite, but lots come from _Cols.Lotes through Modificar_Detalle_Lote_Aplicar instead of
    ''' the DataMatrix table, and tax rows are left untouched. It does not change Devolucion_Estado;
    ''' Aplicar is a separate call.
    ''' </summary>
    Public Function Modify_Aplicar() As Boolean
        Dim Iniciada As Boolean = False
        Try
            Dim MsgMod As String
            ' Same guard as Modify: an applied or deleted return is refused before any write.
            MsgMod = ValidaEstadoDevolucion()
            If MsgMod <> "" Then
                Throw New Exception(MsgMod)
            Else
                '* Inicia la Transaccion
                _Transaccion.BeginTransaction()
                ' Set right after BeginTransaction so the Catch rolls back only a transaction
                ' opened here.
                Iniciada = True

                '*** Modificar el Encabezado
                If Not Modificar_Encabezado() Then Throw New Exception(_MsgError)

                '*** Modificar el Detalle
                If Not Modificar_Detalle() Then Throw New Exception(_MsgError)

                '*** Modificar el Detalle Lote
                If Not Modificar_Detalle_Lote_Aplicar() Then Throw New Exception(_MsgError)

                '* Confirma la transaccion
                _Transaccion.Commit()
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If Iniciada Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a return and all its child rows in one transaction, after the same status check as
    ''' Modify. Lots, detail and taxes go before the header, the reverse of Insert's order, so the
    ''' header row remains until the last step.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Iniciada As Boolean = False
        Try
            Dim MsgMod As String
            ' An applied return cannot be deleted; ValidaEstadoDevolucion yields the message that
            ' is thrown here.
            MsgMod = ValidaEstadoDevolucion()
            If MsgMod <> "" Then
                Throw New Exception(MsgMod)
            Else
                '* Inicia la Transaccion
                _Transaccion.BeginTransaction()
                Iniciada = True

                '*** Borrar el Detalle Lote
                If Not Borrar_Detalle_Lotes() Then Throw New Exception(_MsgError)

                '*** Borrar el Detalle
                If Not Borrar_Detalle() Then Throw New Exception(_MsgError)

                '*** Borrar el Impuesto
                If Not Borrar_Impuestos() Then Throw New Exception(_MsgError)

                '*** Borrar el Encabezado
                If Not Borrar_Encabezado() Then Throw New Exception(_MsgError)

                '* Confirma la transaccion
                _Transaccion.Commit()
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            If Iniciada Then _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one return by its four keys into _Data and, through Record_Load, into _Cols together
    ''' with its detail, tax and lot data sets. It returns False both on query failure and when
    ''' nothing matches; only the no-match case sets _Eof and resets _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            '* Consulta 
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            ' The selected columns are exactly those Record_Load reads by name. A field added to
            ' Record_Load must also be selected here, or the Row lookup throws.
            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Devolucion_Id"))
                .Selected(New TField("A", "Proveedor_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Devolucion_Fecha"))
                .Selected(New TField("A", "Devolucion_Usuario_Aplica"))
                .Selected(New TField("A", "Devolucion_Fecha_Aplica"))
                .Selected(New TField("A", "Devolucion_Observacion"))
                .Selected(New TField("A", "Devolucion_Estado"))
                .Selected(New TField("A", "Devolucion_Subtotal_Exento"))
                .Selected(New TField("A", "Devolucion_Subtotal_Gravado"))
                .Selected(New TField("A", "Devolucion_Desc_Exento"))
                .Selected(New TField("A", "Devolucion_Desc_Gravado"))
                .Selected(New TField("A", "Devolucion_Impuesto"))
                .Selected(New TField("A", "Devolucion_Total"))
                .Selected(New TField("A", "Devolucion_Total_Dolar"))
                .Selected(New TField("A", "Devolucion_Tipo_Cambio"))
                .Selected(New TField("A", "Devolucion_Subtotal_Exento_Proveedor"))
                .Selected(New TField("A", "Devolucion_Subtotal_Gravado_Proveedor"))
                .From(New TFrom("Inv_Dev_Proveedor_Encabezado", "A", True))
                ' The four key fields of _Cols are the whole filter; Record_Load reads only the
                ' first row returned.
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))
            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "ListKey")
                _MsgError = Q1.MSG_Error
                Return False
            Else
                If Q1.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so the header table becomes Tables(0), the index
                    ' Record_Load reads.
                    Call Clear()
                    _Data.Tables.Add(Q1.Data)
                    Call Record_Load()
                    Return True
                Else
                    ' On no match, _Cols is reset so the caller does not keep working with the
                    ' previously loaded return's values.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists returns of one company, branch and warehouse that have the given status and a date
    ''' between FechaDesde and FechaHasta, both bounds inclusive, each joined to its supplier's
    ''' name. An empty result still counts as success: True is returned with _Eof True and an empty
    ''' table.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            '* Consulta 
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                ' Id, Nombre and Fecha are the column names callers read from the list table.
                .Selected(New TField("A", "Devolucion_Id", "Id"))
                .Selected(New TField("B", "Prov_Nombre", "Nombre"))
                .Selected(New TField("B", "Prov_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Devolucion_Fecha", "Fecha"))
                .From(New TFrom("Inv_Dev_Proveedor_Encabezado", "A", True))
                .From(New TFrom("Proveedor", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("A", "Bodega_Id"), , New TValue(Param.Bodega))
                .Where(New TField("A", "Devolucion_Estado"), , New TValue(Param.Estado))
                .Where(New TField("A", "Devolucion_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                .Where(New TField("A", "Devolucion_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ' The supplier join matches on both Emp_Id and Prov_Id, so supplier ids are looked
                ' up within the return's company. A return whose supplier row is missing does not
                ' appear.
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Prov_Id"), , New TField("A", "Proveedor_Id"))

            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            Else
                ' _Eof marks an empty result while the method still returns True.
                _Eof = (Q1.RowCount <= 0)

                Call Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                ' List does not load a single record, so _Cols is reset rather than left holding a
                ' previous return.
                _Cols.Initialize()

                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the return by running stored procedure INV_Dev_Proveedor_Aplicar with the four keys
    ''' and the applying user from _Cols.Usuario_Aplica; the changes it makes are defined in the
    ''' database. No transaction is begun in this method. Parameters are added without names, in
    ''' this order, so the order must match the procedure.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)
            With SP
                .SpName = "INV_Dev_Proveedor_Aplicar"
                .Param(New TValue(_Cols.Emp_Id))
                .Param(New TValue(_Cols.Suc_Id))
                .Param(New TValue(_Cols.Bodega_Id))
                .Param(New TValue(_Cols.Devolucion_Id))
                .Param(New TValue(_Cols.Usuario_Aplica))
                If Not .Execute Then
                    Call Save_Msg(Me, SP.MSG_Error, "Aplicar")
                    _MsgError = SP.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the print data: one row per detail line with nonzero quantity, carrying header,
    ''' company, branch, warehouse, supplier, article and applying-user columns. The rows are added
    ''' to _Data as table "Devolucion". _Data is not cleared first, so the table sits next to
    ''' whatever _Data already holds.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try
            '* JOIN
            Dim Join_SU As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "U", True)
            With Join_SU
                .Where(New TField("U", "Usuario_Id"), , New TField("DE", "Devolucion_Usuario_Aplica"))
            End With

            ' Status shown as text: "GU" becomes "GUARDADO", and any other value falls to the
            ' default "APLICADO", so "AP" prints as APLICADO. The expression keeps the column name
            ' Devolucion_Estado.
            Dim TCASE As New TCase(New TField("DE", "Devolucion_Estado"), New TValue("APLICADO"), "Devolucion_Estado")
            With TCASE
                .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            End With

            '*** Datos Encabezado
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("DE", "Emp_Id"))
                .Selected(New TField("E", "Emp_Nombre"))
                .Selected(New TField("DE", "Suc_Id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("DE", "Bodega_Id"))
                .Selected(New TField("B", "Bodega_Nombre"))
                .Selected(New TField("DE", "Devolucion_Id"))
                .Selected(New TField("P", "Prov_Id"))
                .Selected(New TField("P", "Prov_Nombre"))
                .Selected(TCASE)
                .Selected(New TField("DE", "Devolucion_Fecha"))
                .Selected(New TField("DE", "Devolucion_Observacion"))
                .Selected(New TField("DE", "Devolucion_Total"))
                .Selected(New TField("DD", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("DD", "Detalle_Cantidad"))
                .Selected(New TField("DD", "Detalle_Descuento"))
                .Selected(New TField("DD", "Detalle_Impuesto"))
                ' The supplier cost column is printed under the name Detalle_Costo.
                .Selected(New TField("DD", "Detalle_Costo_Bruto_Proveedor", "Detalle_Costo"))
                .Selected(New TField("DD", "Detalle_Total"))
                ' A null user name becomes an empty string under the alias Usuario_Aplica.
                .Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Usuario_Aplica"))
                .Selected(New TField("DE", "Devolucion_Fecha_Aplica", "Fecha_Aplica"))
                .From(New TFrom("Empresa", "E", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Proveedor", "P", True))
                .From(New TFrom("Bodega", "B", True))
                .From(New TFrom("Articulo", "A", True))
                .From(New TFrom("Inv_Dev_Proveedor_Detalle", "DD", True))
                .From(New TFrom("Inv_Dev_Proveedor_Encabezado", "DE", True))
                .From(Join_SU)
                .Where(New TField("DE", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("DE", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("DE", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("DE", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                .Where(New TField("DD", "Emp_Id"), , New TField("DE", "Emp_Id"))
                .Where(New TField("DD", "Suc_Id"), , New TField("DE", "Suc_Id"))
                .Where(New TField("DD", "Bodega_Id"), , New TField("DE", "Bodega_Id"))
                .Where(New TField("DD", "Devolucion_Id"), , New TField("DE", "Devolucion_Id"))
                ' Lines with quantity 0 are left off the printout.
                .Where(New TField("DD", "Detalle_Cantidad"), OperadoresFiltros.Diferente, New TValue(0))

                .Where(New TField("E", "Emp_Id"), , New TField("DE", "Emp_Id"))
                .Where(New TField("S", "Emp_Id"), , New TField("DE", "Emp_Id"))
                .Where(New TField("S", "Suc_Id"), , New TField("DE", "Suc_Id"))
                .Where(New TField("P", "Emp_Id"), , New TField("DE", "Emp_Id"))
                .Where(New TField("P", "Prov_Id"), , New TField("DE", "Proveedor_Id"))
                .Where(New TField("B", "Emp_Id"), , New TField("DE", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), , New TField("DE", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), , New TField("DE", "Bodega_Id"))
                ' The article is matched within the detail's company; a line whose article is
                ' missing from Articulo drops out of the result.
                .Where(New TField("A", "Emp_Id"), , New TField("DD", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), , New TField("DD", "Articulo_Id"))


                If .Open Then
                    ' Naming the table "Devolucion" lets the report side find it by name inside
                    ' _Data.
                    .Data.TableName = "Devolucion"
                    _Data.Tables.Add(.Data)
                Else
                    Call Save_Msg(Me, .MSG_Error, "Imprimir")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-queries detail and lot rows from the database into Col, replacing whatever rows the
    ''' caller held in those data sets and bringing fresh stock figures in Detalle_Existencia. Only
    ''' a failed detail query makes it return False; a failed lot query leaves Col.Lotes as Nothing
    ''' and still returns True.
    ''' </summary>
    Public Function refrescarExistencias() As Boolean

        '***
        '*** Consultar Detalle
        '***
        Col.Detalle = Consultar_Detalle()

        '***
        '*** Consultar Detalle Lote
        '***
        Col.Lotes = Consultar_Detalle_Lotes()

        If IsNothing(Col.Detalle) Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Looks up one article among the Boleta_Local_Detalle_Hist rows for the return's Boleta_Id and
    ''' adds the matches to _Data as table "Detalle". A query with zero matches still returns True,
    ''' so callers must check the row count to learn whether the article is on that Boleta.
    ''' </summary>
    Public Function Scaneo(ByVal pArticulo As String) As Boolean
        Try

            '* Consulta
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Num_Factura"))
                .Selected(New TField("A", "Detalle_Porc_Descuento"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(New TField("A", "Detalle_Cantidad_Entrada"))
                .From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                ' Articulo_Info only filters: no column is taken from it, but an article missing
                ' there returns no rows.
                .From(New TFrom("Articulo_Info", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), , New TValue(_Cols.Boleta_Id))
                .Where(New TField("A", "Articulo_Id"), , New TValue(pArticulo))
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "Scaneo")
                _MsgError = Q1.MSG_Error
                Return False
            Else
                ' _Data is not cleared first; the table is added next to whatever _Data already
                ' holds.
                Q1.Data.TableName = "Detalle"
                _Data.Tables.Add(Q1.Data)
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols, then loads the detail, tax and lot data
    ''' sets using the keys just copied. It needs a header table with at least one row at index 0,
    ''' and a DBNull in any copied column makes its CType throw. Each child query returns Nothing on
    ''' failure without stopping the load, so header fields can be filled while a data set is
    ''' missing.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        ' Reset first so fields not copied below do not carry over from a previous return.
        _Cols.Initialize()

        Row = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = CType(Row("Emp_Id"), Integer)
        _Cols.Suc_Id = CType(Row("Suc_Id"), Integer)
        _Cols.Bodega_Id = CType(Row("Bodega_Id"), Integer)
        ' Devolucion_Id is read as Long while the other keys are Integer.
        _Cols.Devolucion_Id = CType(Row("Devolucion_Id"), Long)
        _Cols.Proveedor_Id = CType(Row("Proveedor_Id"), Integer)
        _Cols.Boleta_Id = CType(Row("Boleta_Id"), Integer)
        _Cols.Usuario_Id = CType(Row("Usuario_Id"), Integer)
        _Cols.Fecha = CType(Row("Devolucion_Fecha"), Date)
        _Cols.Usuario_Aplica = CType(Row("Devolucion_Usuario_Aplica"), Integer)
        _Cols.Fecha_Aplica = CType(Row("Devolucion_Fecha_Aplica"), Date)
        _Cols.Observacion = CType(Row("Devolucion_Observacion"), String)
        _Cols.Estado = CType(Row("Devolucion_Estado"), String)

        _Cols.Subtotal_Exento = CType(Row("Devolucion_Subtotal_Exento"), Double)
        _Cols.Subtotal_Gravado = CType(Row("Devolucion_Subtotal_Gravado"), Double)
        _Cols.Subtotal_Exento_Proveedor = CType(Row("Devolucion_Subtotal_Exento_Proveedor"), Double)
        _Cols.Subtotal_Gravado_Proveedor = CType(Row("Devolucion_Subtotal_Gravado_Proveedor"), Double)

        _Cols.Desc_Exento = CType(Row("Devolucion_Desc_Exento"), Double)
        _Cols.Desc_Gravado = CType(Row("Devolucion_Desc_Gravado"), Double)

        _Cols.Impuesto = CType(Row("Devolucion_Impuesto"), Double)
        _Cols.Total = CType(Row("Devolucion_Total"), Double)
        _Cols.Total_Dolar = CType(Row("Devolucion_Total_Dolar"), Double)
        _Cols.Tipo_Cambio = CType(Row("Devolucion_Tipo_Cambio"), Double)

        '***
        '*** Consultar Detalle
        '***
        _Cols.Detalle = Consultar_Detalle()

        '***
        '*** Consultar Impuestos
        '***
        _Cols.Impuestos = Consultar_Impuestos()

        '***
        '*** Consultar Detalle Lotes
        '***
        _Cols.Lotes = Consultar_Detalle_Lotes()

        Row = Nothing
    End Sub

    ''' <summary>
    ''' Next number is MAX(Devolucion_Id) + 1 within one Emp_Id, Suc_Id and Bodega_Id, so each
    ''' company, branch and warehouse has its own sequence. For example, with stored ids 1, 2 and 7
    ''' the next is 8. With no rows, MAX is NULL and this returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        '*** Consulta el Maximo
        Dim MaxQ As New TQuery(_Transaccion.Conexion)
        With MaxQ
            .Selected(New TMax(New TField("A", "Devolucion_Id"), "Maximo"))
            .From(New TFrom("Inv_Dev_Proveedor_Encabezado", "A", True))
            .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
        End With

        '*** Asigna el Maximo
        If MaxQ.Open Then
            ' MAX over zero rows still yields one row whose value is DBNull, which is why row 0 is
            ' read without a count check.
            If IsDBNull(MaxQ.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The cell is an Object, so + 1 is resolved at run time before CLng converts; a
                ' stored maximum of 41 gives 42.
                Return CLng(MaxQ.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            ' A failed query throws instead of returning a number; Insertar_Encabezado's Catch
            ' turns that into False with the message.
            Throw New Exception(MaxQ.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Assigns the new Devolucion_Id into _Cols before writing, so Insertar_Detalle,
    ''' Insertar_Detalle_Lotes and Insertar_Impuestos, which run next, file their rows under the
    ''' same number. If a later step fails, _Cols.Devolucion_Id still holds the number that was
    ''' tried.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            _Cols.Devolucion_Id = GetNext_Identity()

            ' Loads the company currencies and the exchange rate needed for
            ' Devolucion_Total_Dolar. The rate is looked up for Now, not for _Cols.Fecha.
            Cargar_Moneda()

            Dim QINS As New TInsert(_Transaccion.Conexion)
            With QINS
                .Table = "Inv_Dev_Proveedor_Encabezado"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Devolucion_Id", New TValue(_Cols.Devolucion_Id))
                .Into("Proveedor_Id", New TValue(_Cols.Proveedor_Id))
                .Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Devolucion_Fecha", New TValue(_Cols.Fecha))
                ' Applying user and date are written as the caller set them; Record_Load later
                ' reads them back as Integer and Date.
                .Into("Devolucion_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
                .Into("Devolucion_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
                .Into("Devolucion_Observacion", New TValue(_Cols.Observacion))
                ' Status is written as supplied. ValidaEstadoDevolucion later treats "AP" as
                ' applied, and Imprimir prints "GU" as GUARDADO.
                .Into("Devolucion_Estado", New TValue(_Cols.Estado))
                .Into("Devolucion_Subtotal_Exento", New TValue(_Cols.Subtotal_Exento))
                .Into("Devolucion_Subtotal_Gravado", New TValue(_Cols.Subtotal_Gravado))
                .Into("Devolucion_Subtotal_Exento_Proveedor", New TValue(_Cols.Subtotal_Exento_Proveedor))
                .Into("Devolucion_Subtotal_Gravado_Proveedor", New TValue(_Cols.Subtotal_Gravado_Proveedor))
                .Into("Devolucion_Desc_Exento", New TValue(_Cols.Desc_Exento))
                .Into("Devolucion_Desc_Gravado", New TValue(_Cols.Desc_Gravado))
                .Into("Devolucion_Impuesto", New TValue(_Cols.Impuesto))
                .Into("Devolucion_Total", New TValue(_Cols.Total))
                ' The dollar total comes from Aplica_Cambio given the company, the local and
                ' dollar currency codes, a literal 1.0, the loaded rate Col.Monto and _Cols.Total;
                ' the conversion rule itself lives inside Aplica_Cambio.
                .Into("Devolucion_Total_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _
                                                                     _ParamEmpresa.Moneda_Local, _
                                                                     _ParamEmpresa.Moneda_Dolar, _
                                                                     1.0R, _
                                                                     _Moneda_Tipo_Cambio.Col.Monto, _
                                                                     _Cols.Total)))
                ' The same rate used in the conversion above is stored beside the converted total.
                .Into("Devolucion_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                If Not .Execute Then
                    Call Save_Msg(Me, .MSG_Error, "Insertar_Encabezado")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Inv_Dev_Proveedor_Detalle row per row of _Cols.Detalle.Tables(0), numbering
    ''' Detalle_Id in row order: three rows get 1, 2 and 3 whatever Detalle_Id the source rows
    ''' carry. Each source column must exist under these exact names, or the Row lookup throws and
    ''' the Catch returns False.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim Row As DataRow = Nothing

            ' One TInsert serves all rows; Clear after each successful Execute resets it before
            ' the next row's Into calls.
            Dim QINS As New TInsert(_Transaccion.Conexion)

            Dim Consecutivo As Integer = 1

            '*** Detalle
            For Each Row In _Cols.Detalle.Tables(0).Rows
                With QINS
                    .Table = "Inv_Dev_Proveedor_Detalle"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    .Into("Devolucion_Id", New TValue(_Cols.Devolucion_Id))

                    .Into("Detalle_Id", New TValue(Consecutivo))
                    .Into("Detalle_Factura", New TValue(Row("Detalle_Factura")))
                    .Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                    .Into("Articulo_Nombre", New TValue(Row("Articulo_Nombre")))
                    .Into("Detalle_Cantidad", New TValue(Row("Detalle_Cantidad")))
                    .Into("Detalle_Costo_Bruto", New TValue(Row("Detalle_Costo_Bruto")))
                    .Into("Detalle_Porc_Descuento", New TValue(Row("Detalle_Porc_Descuento")))
                    .Into("Detalle_Descuento", New TValue(Row("Detalle_Descuento")))
                    .Into("Detalle_Costo_Neto", New TValue(Row("Detalle_Costo_Neto")))
                    .Into("Detalle_Porc_Impuesto", New TValue(Row("Detalle_Porc_Impuesto")))
                    .Into("Detalle_Impuesto", New TValue(Row("Detalle_Impuesto")))
                    .Into("Detalle_Subtotal", New TValue(Row("Detalle_Subtotal")))
                    .Into("Detalle_Total", New TValue(Row("Detalle_Total")))
                    .Into("Detalle_Costo_Bruto_Proveedor", New TValue(Row("Detalle_Costo_Bruto_Proveedor")))

                    If .Execute() Then
                        ' The counter advances only after a successful insert. On failure the
                        ' method returns at once, and the caller's transaction undoes the earlier
                        ' rows.
                        Consecutivo = Consecutivo + 1
                        .Clear()
                    Else
                        Call Save_Msg(Me, .MSG_Error, "Insertar_Detalle")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            Next

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes lot rows from _Cols.Lotes, whose columns Articulo_Id, Lote, Cantidad and
    ''' Fecha_Vencimiento match the aliases of Consultar_Detalle_Lotes. A Lotes of Nothing means no
    ''' lots and counts as success.
    ''' </summary>
    Private Function Insertar_Detalle_Lotes_Aplicar() As Boolean
        Try
            Dim XRow As DataRow = Nothing

            Dim QINS As New TInsert(_Transaccion.Conexion)

            If Not IsNothing(_Cols.Lotes) Then

                '*** Detalle Lotes
                For Each XRow In _Cols.Lotes.Tables(0).Rows

                    Dim Vencimiento As Object = ""

                    ' The expiry is parsed and rewritten as a short date string in the current
                    ' culture, so the column receives text rather than a Date. A value that does
                    ' not parse, or a DBNull that CStr cannot convert, throws, and the Catch
                    ' returns False.
                    Vencimiento = Date.Parse(CStr(XRow("Fecha_Vencimiento"))).ToShortDateString

                    With QINS
                        .Table = "Inv_Dev_Proveedor_Detalle_Lote"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        .Into("Devolucion_Id", New TValue(_Cols.Devolucion_Id))
                        .Into("Articulo_Id", New TValue(XRow("Articulo_Id")))
                        .Into("Lote_Numero", New TValue(XRow("Lote")))
                        .Into("Lote_Cantidad", New TValue(XRow("Cantidad")))
                        .Into("Lote_Fecha_Vencimiento", New TValue(Vencimiento))
                        .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                        ' Fecha_Actualizacion is stamped with the local time of this insert.
                        .Into("Fecha_Actualizacion", New TValue(Now))

                        If .Execute() Then
                            .Clear()
                        Else
                            Call Save_Msg(Me, .MSG_Error, "Insertar_Detalle_Lotes")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                Next

            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes lot rows for a save or update from the table named "DataMatrix" inside _Cols.Detalle.
    ''' The name lookup yields Nothing when no such table exists; then no lots are written and True
    ''' is returned. If _Cols.Detalle itself is Nothing, the lookup throws and the method returns
    ''' False.
    ''' </summary>
    Private Function Insertar_Detalle_Lotes() As Boolean
        Try
            Dim Row As DataRow = Nothing
            Dim QINS As New TInsert(_Transaccion.Conexion)

            If Not IsNothing(_Cols.Detalle.Tables("DataMatrix")) Then

                '*** Detalle
                Dim Vencimiento As Date = Now

                For Each Row In _Cols.Detalle.Tables("DataMatrix").Rows

                    ' CDate fails on DBNull, so every DataMatrix row needs an expiry value. Unlike
                    ' the _Aplicar variant, the value is stored as a Date.
                    Vencimiento = CDate(Row("Fecha_Vencimiento"))

                    With QINS
                        .Table = "Inv_Dev_Proveedor_Detalle_Lote"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        .Into("Devolucion_Id", New TValue(_Cols.Devolucion_Id))
                        .Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                        .Into("Lote_Numero", New TValue(Row("Lote")))
                        .Into("Lote_Cantidad", New TValue(Row("Cantidad")))
                        .Into("Lote_Fecha_Vencimiento", New TValue(Vencimiento))
                        .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                        .Into("Fecha_Actualizacion", New TValue(Now))

                        If .Execute() Then
                            .Clear()
                        Else
                            Call Save_Msg(Me, .MSG_Error, "Insertar_Detalle_Lotes")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With

                Next

            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes tax rows from the table "Impuestos" inside _Cols.Detalle, not from the
    ''' _Cols.Impuestos data set that Record_Load fills. When that table is absent nothing is
    ''' written and the result is True.
    ''' </summary>
    Private Function Insertar_Impuestos() As Boolean
        Try
            Dim Row As DataRow = Nothing

            Dim QINS As New TInsert(_Transaccion.Conexion)

            Dim Consecutivo As Integer = 1

            If _Cols.Detalle.Tables.Contains("Impuestos") Then

                '*** Detalle
                For Each Row In _Cols.Detalle.Tables("Impuestos").Rows

                    With QINS
                        .Table = "Inv_Dev_Proveedor_Detalle_Imp"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        .Into("Devolucion_Id", New TValue(_Cols.Devolucion_Id))

                        ' This Detalle_Id is the method's own counter over tax rows, not the
                        ' detail line's number: two tax rows for the same article get 1 and 2, and
                        ' only Articulo_Id ties them to the article.
                        .Into("Detalle_Id", New TValue(Consecutivo))
                        .Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                        .Into("Impuesto_Id", New TValue(Row("Impuesto_Id")))
                        .Into("Detalle_Cantidad", New TValue(Row("Detalle_Cantidad")))
                        .Into("Detalle_CostoConDesc", New TValue(Row("Detalle_CostoConDesc")))
                        .Into("Detalle_Impuesto_Porc", New TValue(Row("Detalle_Impuesto_Porc")))
                        .Into("Detalle_Impuesto_Monto", New TValue(Row("Detalle_Impuesto_Monto")))
                        If .Execute() Then
                            Consecutivo = Consecutivo + 1
                            .Clear()
                        Else
                            Call Save_Msg(Me, .MSG_Error, "Insertar_Impuestos")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                Next

            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable header columns of the row matched by the four keys. Proveedor_Id,
    ''' Boleta_Id, Devolucion_Estado, Devolucion_Usuario_Aplica and Devolucion_Fecha_Aplica are not
    ''' touched, so a status change never goes through this method.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim UPD As New TUpdate(_Transaccion.Conexion)

            ' The rate is reloaded at the time of this update, so Total_Dolar and Tipo_Cambio are
            ' recomputed with the current rate, replacing the values saved at insert.
            Cargar_Moneda()

            With UPD
                .Table = "Inv_Dev_Proveedor_Encabezado"
                ' A Usuario_Id of 0 or less keeps the stored user instead of overwriting it.
                If _Cols.Usuario_Id > 0 Then
                    .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
                End If
                .SetValue("Devolucion_Fecha", New TValue(_Cols.Fecha))
                .SetValue("Devolucion_Observacion", New TValue(_Cols.Observacion))
                .SetValue("Devolucion_Subtotal_Exento", New TValue(_Cols.Subtotal_Exento))
                .SetValue("Devolucion_Subtotal_Gravado", New TValue(_Cols.Subtotal_Gravado))
                .SetValue("Devolucion_Desc_Exento", New TValue(_Cols.Desc_Exento))
                .SetValue("Devolucion_Desc_Gravado", New TValue(_Cols.Desc_Gravado))
                .SetValue("Devolucion_Impuesto", New TValue(_Cols.Impuesto))
                .SetValue("Devolucion_Total", New TValue(_Cols.Total))
                .SetValue("Devolucion_Total_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _
                                                                      _ParamEmpresa.Moneda_Local, _
                                                                      _ParamEmpresa.Moneda_Dolar, _
                                                                      1.0R, _
                                                                      _Moneda_Tipo_Cambio.Col.Monto, _
                                                                      _Cols.Total)))
                .SetValue("Devolucion_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                .SetValue("Devolucion_Subtotal_Exento_Proveedor", New TValue(_Cols.Subtotal_Exento_Proveedor))
                .SetValue("Devolucion_Subtotal_Gravado_Proveedor", New TValue(_Cols.Subtotal_Gravado_Proveedor))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Modificar_Encabezado")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces all detail lines: delete by the four keys, then insert from _Cols.Detalle, so
    ''' Detalle_Id values are renumbered from 1 on every save. A failure in either step returns
    ''' False, and the caller rolls back both.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If Borrar_Detalle() Then
                Return (Insertar_Detalle())
            Else
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same replace pattern for lots, sourced from the DataMatrix table of _Cols.Detalle. If that
    ''' table is absent, the stored lots are deleted and none are written.
    ''' </summary>
    Private Function Modificar_Detalle_Lote() As Boolean
        Try
            If Borrar_Detalle_Lotes() Then
                Return (Insertar_Detalle_Lotes())
            Else
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replace pattern for lots sourced from _Cols.Lotes. With Lotes set to Nothing, the stored lot
    ''' rows are removed and none are added.
    ''' </summary>
    Private Function Modificar_Detalle_Lote_Aplicar() As Boolean
        Try
            If Borrar_Detalle_Lotes() Then
                Return (Insertar_Detalle_Lotes_Aplicar())
            Else
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replace pattern for tax rows from the "Impuestos" table of _Cols.Detalle. An absent table
    ''' means every stored tax row of the return is removed.
    ''' </summary>
    Private Function Modificar_Impuestos() As Boolean
        Try
            If Borrar_Impuestos() Then
                Return (Insertar_Impuestos())
            Else
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the header row matched by the four keys; Remove calls it last, after the child rows
    ''' are gone.
    ''' </summary>
    Private Function Borrar_Encabezado() As Boolean
        Try
            Dim DLT As New TDelete(_Transaccion.Conexion)
            With DLT
                .Table = "Inv_Dev_Proveedor_Encabezado"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Borrar_Encabezado")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every detail line of this return. It serves Remove and the first half of
    ''' Modificar_Detalle.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim DLT As New TDelete(_Transaccion.Conexion)
            With DLT
                .Table = "Inv_Dev_Proveedor_Detalle"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Borrar_Detalle")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every lot row of this return. It is shared by Remove and both lot replace paths.
    ''' </summary>
    Private Function Borrar_Detalle_Lotes() As Boolean
        Try
            Dim DLT As New TDelete(_Transaccion.Conexion)
            With DLT
                .Table = "Inv_Dev_Proveedor_Detalle_Lote"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Borrar_Detalle_Lote")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every tax row of this return. It is shared by Remove and Modificar_Impuestos.
    ''' </summary>
    Private Function Borrar_Impuestos() As Boolean
        Try
            Dim DLT As New TDelete(_Transaccion.Conexion)
            With DLT
                .Table = "Inv_Dev_Proveedor_Detalle_Imp"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Borrar_Impuestos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the company parameters and a fresh exchange-rate object for _Cols.Emp_Id, then
    ''' requests the dollar currency's rate at Now. Both header writers call it right before reading
    ''' _ParamEmpresa and _Moneda_Tipo_Cambio.Col.Monto. If Params.Load fails, _ParamEmpresa keeps
    ''' its earlier value, which is Nothing on a fresh instance; the Moneda_Dolar access then throws
    ''' and the calling header method reports it through its Catch.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Dim Params = New TParametrosEmpresa(_Transaccion.Conexion)
        If Params.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = Params.Param
        End If

        '* Obtiene el tipo de cambio
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)

        ' The call's return value is discarded; callers afterward read the rate from
        ' _Moneda_Tipo_Cambio.Col.Monto.
        Call _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
    End Function

    ''' <summary>
    ''' Reads stored detail lines together with current warehouse stock and article settings,
    ''' wrapped in a new DataSet named "Detalle". That DataSet's first table is what
    ''' Insertar_Detalle reads back on the next save. Returns Nothing on failure with _MsgError set.
    ''' </summary>
    Private Function Consultar_Detalle() As DataSet
        Try
            '* Consulta
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Devolucion_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Detalle_Factura"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))

                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(New TField("A", "Detalle_Porc_Descuento"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Costo_Neto"))
                .Selected(New TField("A", "Detalle_Porc_Impuesto"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Subtotal"))
                .Selected(New TField("A", "Detalle_Total"))

                ' Stock comes from Articulo_X_Bodega for the same company, branch and warehouse,
                ' so it reflects the moment of the query rather than the moment of the return.
                .Selected(New TField("C", "AxB_Existencia", "Detalle_Existencia"))

                .Selected(New TField("B", "Articulo_Decimales"))
                .Selected(New TField("B", "Articulo_Vence"))
                .Selected(New TField("B", "Articulo_Dias_Vence"))
                .Selected(New TField("B", "Articulo_Codigo_Principal"))
                .Selected(New TField("B", "Articulo_Aplica_Lote", "Aplica_Lote"))
                .Selected(New TField("A", "Detalle_Costo_Bruto_Proveedor"))
                .From(New TFrom("Inv_Dev_Proveedor_Detalle", "A", True))
                .From(New TFrom("Articulo_X_Bodega", "C", True))
                .From(New TFrom("Articulo_Info", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))

                ' Inner joins: a line whose article has no Articulo_X_Bodega row in this
                ' warehouse, or no Articulo_Info row, is not returned.
                .Where(New TField("A", "Emp_id"), , New TField("C", "Emp_id"))
                .Where(New TField("A", "Suc_id"), , New TField("C", "Suc_id"))
                .Where(New TField("A", "Bodega_id"), , New TField("C", "Bodega_id"))
                .Where(New TField("A", "Articulo_id"), , New TField("C", "Articulo_id"))

                .Where(New TField("B", "Emp_Id"), , New TField("C", "Emp_id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("C", "Articulo_id"))
            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "Consultar_Detalle")
                _MsgError = Q1.MSG_Error

                Return Nothing
            Else
                Dim NewDataSet As New DataSet("Detalle")
                NewDataSet.Tables.Add(Q1.Data)

                Return NewDataSet
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads stored lot rows with current lot stock (Axl_Existencia as Detalle_Existencia). The
    ''' aliases Cantidad, Lote and Fecha_Vencimiento are the names Insertar_Detalle_Lotes_Aplicar
    ''' reads, so this result can be written straight back through _Cols.Lotes. The result is
    ''' wrapped in a DataSet named "DetalleLotes"; Nothing is returned on failure.
    ''' </summary>
    Private Function Consultar_Detalle_Lotes() As DataSet
        Try
            '* Consulta
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Devolucion_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
                .Selected(New TField("C", "Axl_Existencia", "Detalle_Existencia"))
                .Selected(New TField("B", "Articulo_Decimales"))
                .Selected(New TField("C", "Lote_Numero", "Lote"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
                .Selected(New TField("B", "Articulo_Vence", "Vence"))
                .From(New TFrom("Inv_Dev_Proveedor_Detalle_Lote", "A", True))
                .From(New TFrom("Articulo_x_Bodega_x_Lote", "C", True))
                .From(New TFrom("Articulo_Info", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))
                .Where(New TField("A", "Emp_id"), , New TField("C", "Emp_id"))
                .Where(New TField("A", "Suc_id"), , New TField("C", "Suc_id"))
                .Where(New TField("A", "Bodega_id"), , New TField("C", "Bodega_id"))
                .Where(New TField("A", "Articulo_id"), , New TField("C", "Articulo_id"))
                .Where(New TField("B", "Emp_Id"), , New TField("C", "Emp_id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("C", "Articulo_id"))
                ' Lots are also matched by number, so a stored lot whose number has no
                ' Articulo_x_Bodega_x_Lote row in this warehouse drops out of the result.
                .Where(New TField("A", "Lote_Numero"), , New TField("C", "Lote_Numero"))
            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "Consultar_Detalle")
                _MsgError = Q1.MSG_Error

                Return Nothing
            Else
                Dim NewDataSet As New DataSet("DetalleLotes")
                NewDataSet.Tables.Add(Q1.Data)

                Return NewDataSet
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the return's stored tax rows into a DataSet named "Impuestos", which Record_Load
    ''' places in _Cols.Impuestos. Returns Nothing on failure.
    ''' </summary>
    Private Function Consultar_Impuestos() As DataSet
        Try
            '* Consulta
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Devolucion_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Impuesto_Id"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_CostoConDesc"))
                .Selected(New TField("A", "Detalle_Impuesto_Porc"))
                .Selected(New TField("A", "Detalle_Impuesto_Monto"))
                .From(New TFrom("Inv_Dev_Proveedor_Detalle_Imp", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))
            End With

            If Not Q1.Open Then
                Call Save_Msg(Me, Q1.MSG_Error, "Consultar_Impuestos")
                _MsgError = Q1.MSG_Error

                Return Nothing
            Else
                Dim NewDataSet As New DataSet("Impuestos")
                NewDataSet.Tables.Add(Q1.Data)

                Return NewDataSet
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the current Devolucion_Estado from the database into pEstado. It returns False both
    ''' when the query fails and when no header matches, and in both cases pEstado keeps the value
    ''' it came in with.
    ''' </summary>
    Private Function ListDevolucionEstado(ByRef pEstado As String) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Devolucion_Estado"))
                .From(New TFrom("Inv_Dev_Proveedor_Encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Devolucion_Id"), , New TValue(_Cols.Devolucion_Id))
            End With

            If Not Q1.Open Then
                ' A query failure is logged but leaves _MsgError as it was; ValidaEstadoDevolucion
                ' supplies the message shown instead.
                Call Save_Msg(Me, Q1.MSG_Error, "ListDevolucionEstado")
                Return False
            Else
                If Q1.RowCount > 0 Then
                    pEstado = CType(Q1.Data.Rows(0)("Devolucion_Estado"), String)
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Guard for Modify, Modify_Aplicar and Remove. It returns "" when the stored header exists and
    ''' its status is not "AP", and otherwise returns the message to show. ListDevolucionEstado also
    ''' returns False when its query fails, so a failed read yields the "fue eliminada" message too.
    ''' Every exception becomes the return value, so this method itself does not throw.
    ''' </summary>
    Private Function ValidaEstadoDevolucion() As String
        Try
            Dim Estado As String = ""
            If ListDevolucionEstado(Estado) Then
                ' Only the exact status "AP" blocks the change; any other stored value allows it.
                If Estado = "AP" Then
                    Throw New Exception("La Devolución " & _Cols.Devolucion_Id & " ya fue aplicada por otro usuario.")
                End If
            Else
                Throw New Exception("La Devolución " & _Cols.Devolucion_Id & " fue eliminada por otro usuario.")
            End If
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
