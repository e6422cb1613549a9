' Reads and writes chain records in the Cadena table, along with each chain's accounting entry
' types in Cadena_Tipo_Asientos and its rows in Parametro_Cadena. It builds every statement with
' the query, insert, update, delete and stored-procedure builders on the inherited _Transaccion
' connection. _Cols is the shared record buffer: write methods take the key (Emp_Id, Cadena_Id)
' and the values from it, ListKey fills it through Record_Load, and several listing methods reset
' it. Listing methods replace _Data and set _Eof, and InsertTipoAsientos later walks
' _Data.Tables(0), so it expects the table that ListTipoAsientos loaded, as edited by the caller.
' Each public query or write method catches its own exceptions, logs them with Save_Msg, copies
' the text into _MsgError and returns False, Nothing or -1 instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TCadena
    Inherits TManagerTable

    ''' <summary>
    ''' Record buffer shared by all methods: Insert, Modify, Remove and the image and logo updates
    ''' read their key and values from it, and Record_Load overwrites it after a successful ListKey.
    ''' Setting Col replaces the whole object, so a reference a caller kept from before will not see
    ''' later loads.
    ''' </summary>
    Private _Cols As New TRegCadena
    ''' <summary>
    ''' Collects log entries during Remove: one for the chain delete and one for the parameter
    ''' delete. Both are persisted together by Guardar inside Remove's transaction.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    ''' <summary>
    ''' The base class keeps the connection and exposes it as _Transaccion, whose Conexion every
    ''' builder in this class is created on.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegCadena
        Get
            Return _Cols
        End Get
        Set(Value As TRegCadena)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigns the next per-company id, writes it back into _Cols.Cadena_Id so the caller can read
    ''' the new key after success, and inserts the editable columns plus an update stamp. For
    ''' example, if company 5's highest Cadena_Id is 7, the new row gets 8.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Obj As New TInsert(_Transaccion.Conexion)
        Dim Identity As Long
        Try

            ' This has to run before the Into calls, because the Cadena_Id column below is read
            ' from _Cols after this assignment. If this query fails it throws, and the outer Catch
            ' turns that into False.
            Identity = GetNext_Identity()

            _Cols.Cadena_Id = Identity  'Asignación del Id
            Obj.Table = "Cadena"
            Obj.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Obj.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Obj.Into("Cadena_Nombre", New TValue(_Cols.Nombre))
            Obj.Into("Cadena_gerente", New TValue(_Cols.Gerente))
            Obj.Into("Cadena_Telefono", New TValue(_Cols.Telefono))
            Obj.Into("Cadena_email", New TValue(_Cols.Email))
            Obj.Into("Cadena_observaciones", New TValue(_Cols.Observaciones))
            Obj.Into("Cadena_Fax", New TValue(_Cols.Fax))
            Obj.Into("Cadena_Razon_Social", New TValue(_Cols.Razon_Social))
            Obj.Into("Cadena_Cedula_Juridica", New TValue(_Cols.Cedula_Juridica))
            Obj.Into("Cadena_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))
            Obj.Into("Cadena_Direccion", New TValue(_Cols.Direccion))
            Obj.Into("Cadena_NumResolucion", New TValue(_Cols.Cadena_NumResolucion))
            Obj.Into("Cadena_FecResolucion", New TValue(_Cols.Cadena_FecResolucion))
            Obj.Into("Cadena_IVA_DL", New TValue(_Cols.Cadena_IVA_DL))
            Obj.Into("Cadena_Giro", New TValue(_Cols.Cadena_Giro))
            Obj.Into("Cadena_Registro", New TValue(_Cols.Cadena_Registro))
            Obj.Into("Cadena_Resguardo_Fact_Electronica", New TValue(_Cols.Cadena_Resguardo_Fact_Electronica))
            ' Now is the client machine's clock. Modify, Modify_ImagenFondoDisplay and the logo
            ' methods stamp with the server's GETDATE() instead.
            Obj.Into("Cadena_Fec_Actualizacion", New TValue(Now))
            ' A failed Execute does not throw. Its text is logged under the name "Insert" and
            ' copied into _MsgError for the caller.
            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "Insert")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Updates the descriptive and fiscal columns of the row matched by Emp_Id and Cadena_Id; the
    ''' key columns themselves are never in the SET list. The accounting columns that ListKey reads
    ''' (Cuenta_Conta_*, Tipo_Asiento_*, Descripcion_*, UtilizaCentroCosto) are written by no method
    ''' in this class, and the image and logo paths have their own update methods.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            Obj.Table = "Cadena"

            Obj.SetValue("Cadena_Nombre", New TValue(_Cols.Nombre))
            Obj.SetValue("Cadena_gerente", New TValue(_Cols.Gerente))
            Obj.SetValue("Cadena_Telefono", New TValue(_Cols.Telefono))
            Obj.SetValue("Cadena_email", New TValue(_Cols.Email))
            Obj.SetValue("Cadena_observaciones", New TValue(_Cols.Observaciones))
            Obj.SetValue("Cadena_Fax", New TValue(_Cols.Fax))
            Obj.SetValue("Cadena_Razon_Social", New TValue(_Cols.Razon_Social))
            Obj.SetValue("Cadena_Cedula_Juridica", New TValue(_Cols.Cedula_Juridica))
            Obj.SetValue("Cadena_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))
            Obj.SetValue("Cadena_Direccion", New TValue(_Cols.Direccion))
            Obj.SetValue("Cadena_NumResolucion", New TValue(_Cols.Cadena_NumResolucion))
            Obj.SetValue("Cadena_FecResolucion", New TValue(_Cols.Cadena_FecResolucion))
            Obj.SetValue("Cadena_IVA_DL", New TValue(_Cols.Cadena_IVA_DL))
            Obj.SetValue("Cadena_Giro", New TValue(_Cols.Cadena_Giro))
            Obj.SetValue("Cadena_Registro", New TValue(_Cols.Cadena_Registro))
            Obj.SetValue("Cadena_Resguardo_Fact_Electronica", New TValue(_Cols.Cadena_Resguardo_Fact_Electronica))

            ' GETDATE() is wrapped in TField, the type used elsewhere for column references,
            ' rather than TValue. That places it in the SQL text as a server-side expression
            ' instead of sending it as a value.
            Obj.SetValue("Cadena_Fec_Actualizacion", New TField("GETDATE()"))

            ' Both key parts are required, because GetNext_Identity numbers Cadena_Id separately
            ' within each Emp_Id. Filtering by Cadena_Id alone could therefore hit chains of
            ' several companies.
            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            ' Success depends on Execute alone, and RowAfected is not checked. InsertTipoAsientos
            ' shows that Execute also succeeds when no row matches.
            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "Modify")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the chain row by its composite key and records that SQL in the log. Then, inside a
    ''' transaction, it deletes the chain's Parametro_Cadena rows and saves the accumulated log
    ''' entries. A failure in that second stage rolls back, is logged, and returns False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' The concept stored with the log entries is the runtime type name of this object.
            _Bitacora.Concepto = Me.GetType.Name
            Dim Obj As New TDelete(_Transaccion.Conexion)

            Obj.Table = "Cadena"
            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then
                ' Obj.SQL is the statement just executed, so the log keeps the exact delete text
                ' together with the company id. The entry stays in _Bitacora until Guardar runs
                ' below.
                _Bitacora.Add("Cadena", Obj.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                Try
                    _Transaccion.BeginTransaction()

                    ' BorrarParametrosAsociados reports failure only through its return value and
                    ' _MsgError. Rethrowing that text sends it to the Catch below, which rolls
                    ' back and logs it.
                    If Not BorrarParametrosAsociados() Then Throw New Exception(_MsgError)

                    ' Guardar writes both pending entries at once: the "Cadena" one added above
                    ' and the "Parametro" one added by BorrarParametrosAsociados.
                    If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
                    _Transaccion.Commit()
                Catch ex As Exception
                    ' Rolls back the parameter delete and the log save. The method then reports
                    ' the error and returns False.
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
                    _MsgError = ex.Message.ToString()
                    Return False
                End Try

                ' Reaching this point means the chain row, its parameters and the log were all saved.
                Return True
            Else
                ' This branch means the chain delete itself failed; no transaction was started and
                ' nothing was logged to _Bitacora.
                Save_Msg(Me, Obj.MSG_Error, "Remove")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads exactly one chain by Emp_Id and Cadena_Id taken from _Cols, and copies it into _Cols
    ''' through Record_Load. The column list must contain every name Record_Load reads, so a field
    ''' added there must also be selected here.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)

            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Cadena_Id"))
            Obj.Selected(New TField("A", "Cadena_Nombre"))
            Obj.Selected(New TField("A", "Cadena_gerente"))
            Obj.Selected(New TField("A", "Cadena_Telefono"))
            Obj.Selected(New TField("A", "Cadena_email"))
            Obj.Selected(New TField("A", "Cadena_observaciones"))
            Obj.Selected(New TField("A", "Cadena_Fax"))
            Obj.Selected(New TField("A", "Cadena_Razon_Social"))
            Obj.Selected(New TField("A", "Cadena_Cedula_Juridica"))
            Obj.Selected(New TField("A", "Cadena_Nombre_Comercial"))
            Obj.Selected(New TField("A", "Cadena_Direccion"))
            Obj.Selected(New TField("A", "Cadena_Fec_Actualizacion"))
            ' The accounting columns from here down to UtilizaCentroCosto are only read in this
            ' class. They feed the matching _Cols fields in Record_Load.
            Obj.Selected(New TField("A", "Cadena_Cuenta_Conta_Red"))
            Obj.Selected(New TField("A", "Cadena_Cuenta_Conta_Nombre_Red"))
            Obj.Selected(New TField("A", "Cadena_Tipo_Asiento_Ventas"))
            Obj.Selected(New TField("A", "Cadena_Descripcion_Ventas"))
            Obj.Selected(New TField("A", "Cadena_Tipo_Asiento_Apartados"))
            Obj.Selected(New TField("A", "Cadena_Descripcion_Apartados"))
            Obj.Selected(New TField("A", "Cadena_Tipo_Asiento_Movimientos"))
            Obj.Selected(New TField("A", "Cadena_Descripcion_Movimientos"))
            Obj.Selected(New TField("A", "Cadena_UtilizaCentroCosto"))
            Obj.Selected(New TField("A", "Cadena_NumResolucion"))
            Obj.Selected(New TField("A", "Cadena_FecResolucion"))
            Obj.Selected(New TField("A", "Cadena_IVA_DL"))
            Obj.Selected(New TField("A", "Cadena_Giro"))
            Obj.Selected(New TField("A", "Cadena_Registro"))
            Obj.Selected(New TField("A", "Cadena_Resguardo_Fact_Electronica"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Logo_Path"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Logo_Pie_Path"))

            Obj.From(New TFrom("Cadena", "A", True))

            ' The key comes from _Cols, so callers set Col.Emp_Id and Col.Cadena_Id before
            ' calling.
            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Open Then
                If Obj.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so the new result must end up as the
                    ' only table. Without the Clear, an earlier table would stay at index 0.
                    Clear() 'LIMPIA LA COLECCION PARA PONER EL NUEVO RESULTADO
                    _Data.Tables.Add(Obj.Data)
                    Record_Load()
                    Return True
                Else
                    ' When nothing is found the method returns False with _Eof True and a blanked
                    ' _Cols. This path sets _MsgError but does not call Save_Msg, so a missing
                    ' chain is not logged as an error.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Obj.MSG_Error, "ListKey")
                _MsgError = Obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fills _Data with a grid-style listing of a company's chains, including logo paths, ordered
    ''' by name. Param.TipoFiltro narrows it by name or by id. It returns True even when no rows
    ''' match and reports that case through _Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Obj As New TQuery(_Transaccion.Conexion)

            ' The display aliases (Id, Nombre, Gerente, Teléfono, Path, Path_Pie) are the column
            ' names callers see in _Data.
            Obj.Selected(New TField("A", "Cadena_Id", "Id"))
            Obj.Selected(New TField("A", "Cadena_Nombre", "Nombre"))
            Obj.Selected(New TField("A", "Cadena_gerente", "Gerente"))
            Obj.Selected(New TField("A", "Cadena_Telefono", "Teléfono"))

            Obj.Selected(New TField("A", "Cadena_Imagen_Logo_Path", "Path"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Logo_Pie_Path", "Path_Pie"))

            Obj.From(New TFrom("Cadena", "A", True))

            ' The company filter is applied in every case. The optional filter below is added on
            ' top of it.
            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' TParam.Nombre adds a Parecido match on the name, built from Param.Nombre by
            ' TConjunto. TParam.Clave adds an exact match on Param.Id. Any other TipoFiltro leaves
            ' only the company filter, so every chain of that company is listed.
            If Param.TipoFiltro = TParam.Nombre Then
                Obj.Where(New TField("A", "Cadena_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Clave Then
                Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Obj.OrdenBy(New TField("A", "Cadena_Nombre"), TipoOrden.Ascendente)

            If Obj.Open Then
                ' An empty result is still a success. For example, RowCount 0 gives _Eof True
                ' while the method returns True with an empty table.
                _Eof = (Obj.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "List")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same filtered query as List, without the logo paths, and projects each row into a
    ''' new TRegCadena instead of filling _Data. _Data, _Eof and _Cols are left untouched. No match
    ''' gives an empty list, and any error gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCadena)
        Try
            Dim lista_ As New List(Of TRegCadena)

            Dim Obj As New TQuery(_Transaccion.Conexion)
            Obj.Selected(New TField("A", "Cadena_Id", "Id"))
            Obj.Selected(New TField("A", "Cadena_Nombre", "Nombre"))
            Obj.Selected(New TField("A", "Cadena_gerente", "Gerente"))
            Obj.Selected(New TField("A", "Cadena_Telefono", "Teléfono"))

            Obj.From(New TFrom("Cadena", "A", True))

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                Obj.Where(New TField("A", "Cadena_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Clave Then
                Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            ' Uses the string overload of OrdenBy with alias and column, which yields the same
            ' name ordering as List.
            Obj.OrdenBy("A", "Cadena_Nombre", TipoOrden.Ascendente)

            If Obj.Open Then
                ' Rows are read by their aliases, so the accented "Teléfono" has to match the
                ' Selected call exactly. A DBNull Gerente or Teléfono becomes an empty string,
                ' while Id and Nombre are read without that fallback.
                lista_ = (From A In Obj.Data.Rows Select _
                          New TRegCadena() With { .Cadena_Id = A("Id"), .Nombre = A("Nombre"), .Gerente = IIf(IsDBNull(A("Gerente")) = False, A("Gerente"), ""), .Telefono = IIf(IsDBNull(A("Teléfono")) = False, A("Teléfono"), "")}).ToList
            Else
                ' Throwing here sends the builder's error text to the Catch, which logs it and
                ' returns Nothing.
                Throw New Exception(Obj.MSG_Error)
            End If
            Return lista_
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString, ex.Source.ToString)
            _MsgError = ex.Message.ToString
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every entry-type row of one chain from Cadena_Tipo_Asientos into _Data.Tables(0),
    ''' keyed by Param.Empresa and Param.Id. This is the table InsertTipoAsientos later walks, so
    ''' callers edit it in place and then save it with that method. _Cols is not reset here.
    ''' </summary>
    Public Function ListTipoAsientos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Obj As New TQuery(_Transaccion.Conexion)

            Obj.Selected(New TField("A", "Cadena_Id", "Id"))
            Obj.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            ' Cadena_Id is selected twice, as Id and as Cadena_Id. InsertTipoAsientos reads
            ' Row("Cadena_id"), so the second alias must stay.
            Obj.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Obj.Selected(New TField("A", "Tipo_Asiento_Def", "Tipo_Asiento_Def"))
            Obj.Selected(New TField("A", "Tipo_Asiento_id", "Tipo_Asiento_id"))
            Obj.Selected(New TField("A", "Tipo_Asiento_Descripcion", "Tipo_Asiento_Descripcion"))

            Obj.From(New TFrom("Cadena_Tipo_Asientos", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' The chain comes from Param.Id here, whereas the image listing methods use
            ' Param.Cadena.
            Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Obj.Open Then
                _Eof = (Obj.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "ListTipoAsientos")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves every row of _Data.Tables(0) to Cadena_Tipo_Asientos in one transaction, as an update
    ''' or an insert. Each row first updates by (Emp_id, Cadena_id, Tipo_Asiento_Def), and an insert
    ''' follows only when that update touched no row. For example, with Emp_Id 1, Cadena_id 2 and
    ''' Tipo_Asiento_Def 3, an existing row is updated with count 1 and no insert. Without one, the
    ''' count is 0 and the row is inserted. An empty table commits with no changes.
    ''' </summary>
    Public Function InsertTipoAsientos() As Boolean
        Try
            ' The transaction starts before any statement, so a failure on any row rolls back the
            ' rows already written in this call.
            _Transaccion.BeginTransaction()

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim Obj As New TUpdate(_Transaccion.Conexion)

            ' Each row must have the columns Emp_Id, Cadena_id, Tipo_Asiento_Def, Tipo_Asiento_id
            ' and Tipo_Asiento_Descripcion. Those are exactly the aliases ListTipoAsientos
            ' selects.
            For Each Row As DataRow In _Data.Tables(0).Rows


                ' One TUpdate and one TInsert are reused for all rows. Clear resets each one per
                ' pass so that values and conditions from the previous row are not carried over.
                Obj.Clear()
                Obj.Table = "Cadena_Tipo_Asientos"
                Obj.SetValue("Tipo_Asiento_id", New TValue(Row("Tipo_Asiento_id")))
                Obj.SetValue("Tipo_Asiento_Descripcion", New TValue(Row("Tipo_Asiento_Descripcion")))
                Obj.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Row("Emp_Id")))
                Obj.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(Row("Cadena_id")))
                Obj.Where(New TField("Tipo_Asiento_Def"), OperadoresFiltros.Igual, New TValue(Row("Tipo_Asiento_Def")))

                If Obj.Execute Then
                    ' A successful update that changed zero rows means no row exists yet for this
                    ' key combination, which is the only case that leads to an insert.
                    If Obj.RowAfected = 0 Then
                        Insert.Clear()
                        Insert.Table = "Cadena_Tipo_Asientos"
                        Insert.Into("Emp_id", New TValue(Row("Emp_Id")))
                        Insert.Into("Cadena_id", New TValue(Row("Cadena_id")))
                        Insert.Into("Tipo_Asiento_Def", New TValue(Row("Tipo_Asiento_Def")))
                        Insert.Into("Tipo_Asiento_id", New TValue(Row("Tipo_Asiento_id")))
                        Insert.Into("Tipo_Asiento_Descripcion", New TValue(Row("Tipo_Asiento_Descripcion")))
                        ' A failed insert throws, so the Catch rolls back every row written so far
                        ' and returns False.
                        If Not Insert.Execute Then
                            Throw New Exception(Insert.MSG_Error)
                        End If
                    End If
                Else
                    Throw New Exception(Obj.MSG_Error)
                End If
            Next

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            ' Rollback comes after the error is logged and copied into _MsgError, so the caller
            ' still sees the failure text.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls the stored procedure CU_Contador_Cadena_Control with the company, chain and key, and
    ''' returns the integer in column "Valor" of its first row. On any failure it returns -1,
    ''' including an empty result, because reading Rows(0) then throws into the Catch.
    ''' </summary>
    Public Function Contador_Cadena_Sig(ByVal pEmpresa As Integer, ByVal pCadena As Integer, ByVal pLlave As String) As Integer
        Try
            Dim pEsclavo As Boolean = False

            Dim Obj As New TStoreProcedure(_Transaccion.Conexion)
            Obj.ResultData = True
            Obj.SpName = "CU_Contador_Cadena_Control"  'Nombre del SP
            ' Parameters are positional, so the order company, chain, key must match the
            ' procedure's declaration.
            Obj.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            Obj.Param(New TValue(pCadena), TTipoParamSP.Input)
            Obj.Param(New TValue(pLlave), TTipoParamSP.Input)
            If Obj.Execute() Then
                ' Unlike the listing methods, this result is added to _Data under its own name
                ' without clearing the other tables. Whatever a previous List or ListKey loaded
                ' stays at its index.
                Obj.Data.TableName = "Cosecutivo"
                ' DataSet.Tables.Add throws when a table with the same name is already present.
                ' The old counter result is therefore removed before the new one is added.
                If _Data.Tables.Contains("Cosecutivo") Then _Data.Tables.Remove("Cosecutivo")
                _Data.Tables.Add(Obj.Data)

                ' CInt converts the returned value, so a DBNull or non-numeric Valor ends in the
                ' Catch and a return of -1.
                Return CInt(Obj.Data.Rows(0)("Valor"))
            Else
                Throw New Exception(Obj.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads one chain's two background image paths: the 1024 one under the alias "Path" and the
    ''' 1366 one under "Path1366". The chain comes from Param.Cadena. It follows the same _Data,
    ''' _Eof and _Cols conventions as List.
    ''' </summary>
    Public Function List_ImagenFondo(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)

            Obj.Selected(New TField("A", "Cadena_Imagen_Fondo_Path", "Path"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Fondo_Path1366", "Path1366"))


            Obj.From(New TFrom("Cadena", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            Obj.OrdenBy(New TField("A", "Cadena_Nombre"), TipoOrden.Ascendente)

            If Obj.Open Then
                _Eof = (Obj.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "List_ImagenFondo")
                _MsgError = Obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Updates one background image path of the chain keyed in _Cols. Imagen_Resolucion picks the
    ''' column: "1024" writes Imagen_Fondo_Path and "1366" writes Imagen_Fondo_Path1366. Any other
    ''' value writes only the update stamp.
    ''' </summary>
    Public Function Modify_ImagenFondo() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            Obj.Table = "Cadena"

            If _Cols.Imagen_Resolucion = "1024" Then
                Obj.SetValue("Cadena_Imagen_Fondo_Path", New TValue(_Cols.Imagen_Fondo_Path))
            ElseIf _Cols.Imagen_Resolucion = "1366" Then
                Obj.SetValue("Cadena_Imagen_Fondo_Path1366", New TValue(_Cols.Imagen_Fondo_Path1366))
            End If

            ' The stamp here uses the client's Now, like Insert.
            Obj.SetValue("Cadena_Fec_Actualizacion", New TValue(Now))

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "Modify_ImagenFondo")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same shape as List_ImagenFondo, but for the pre-sale background paths. They are returned
    ''' under the same aliases, Path and Path1366.
    ''' </summary>
    Public Function List_ImagenFondoPreventa(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)

            Obj.Selected(New TField("A", "Cadena_Imagen_Fondo_Preventa_Path", "Path"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Fondo_Preventa_Path1366", "Path1366"))

            Obj.From(New TFrom("Cadena", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            Obj.OrdenBy(New TField("A", "Cadena_Nombre"), TipoOrden.Ascendente)

            If Obj.Open Then
                _Eof = (Obj.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "List_ImagenFondoPreventa")
                _MsgError = Obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Pre-sale counterpart of Modify_ImagenFondo. The same Imagen_Resolucion values "1024" and
    ''' "1366" choose between the two Preventa path columns, and any other value only refreshes the
    ''' stamp.
    ''' </summary>
    Public Function Modify_ImagenFondoPreventa() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            Obj.Table = "Cadena"


            If _Cols.Imagen_Resolucion = "1024" Then
                Obj.SetValue("Cadena_Imagen_Fondo_Preventa_Path", New TValue(_Cols.Imagen_Fondo_Preventa_Path))
            ElseIf _Cols.Imagen_Resolucion = "1366" Then
                Obj.SetValue("Cadena_Imagen_Fondo_Preventa_Path1366", New TValue(_Cols.Imagen_Fondo_Preventa_Path1366))
            End If

            Obj.SetValue("Cadena_Fec_Actualizacion", New TValue(Now))

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "Modify_ImagenFondoPreventa")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the three display image paths of one chain, aliased PathPrincipal, PathScaneo and
    ''' PathTotal. The chain comes from Param.Cadena.
    ''' </summary>
    Public Function List_ImagenFondoDisplay(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)

            Obj.Selected(New TField("A", "Cadena_Imagen_Display_Principal_Path", "PathPrincipal"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Display_Scaneo_Path", "PathScaneo"))
            Obj.Selected(New TField("A", "Cadena_Imagen_Display_Total_Path", "PathTotal"))

            Obj.From(New TFrom("Cadena", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Obj.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            Obj.OrdenBy(New TField("A", "Cadena_Nombre"), TipoOrden.Ascendente)

            If Obj.Open Then
                _Eof = (Obj.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "List_ImagenFondoDisplay")
                _MsgError = Obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes one of the three display image paths. Imagen_Resolucion is reused as the slot
    ''' selector ("Principal", "Scaneo" or "Total"), and each slot takes its value from the single
    ''' Imagen_Fondo_Display_Path field. Setting all three therefore takes three calls, with the
    ''' field changed between them. Any other selector value updates only the stamp.
    ''' </summary>
    Public Function Modify_ImagenFondoDisplay() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            Obj.Table = "Cadena"

            If _Cols.Imagen_Resolucion = "Principal" Then
                Obj.SetValue("Cadena_Imagen_Display_Principal_Path", New TValue(_Cols.Imagen_Fondo_Display_Path))
            ElseIf _Cols.Imagen_Resolucion = "Scaneo" Then
                Obj.SetValue("Cadena_Imagen_Display_Scaneo_Path", New TValue(_Cols.Imagen_Fondo_Display_Path))
            ElseIf _Cols.Imagen_Resolucion = "Total" Then
                Obj.SetValue("Cadena_Imagen_Display_Total_Path", New TValue(_Cols.Imagen_Fondo_Display_Path))
            End If

            ' Server time through GETDATE(), as in Modify, not the client's Now used by the other
            ' two image update methods.
            Obj.SetValue("Cadena_Fec_Actualizacion", New TField("GETDATE()"))

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "Modify_ImagenFondoDisplay")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the chains a user can reach through branch assignments. Seg_Sucursal_x_Usuario (A)
    ''' joins Sucursal (B) on Emp_Id and Suc_Id, and B joins Cadena (C) on Emp_Id and Cadena_Id,
    ''' filtered by Param.Usuario and Param.Empresa. If Open fails, the error is logged and the
    ''' empty list is returned. Nothing comes back only when an exception is thrown.
    ''' </summary>
    Public Function Lista_Por_Usuario(ByVal Param As ParamFilter) As List(Of TRegCadena)
        Try
            Dim lista_ As New List(Of TRegCadena)

            Dim Obj As New TQuery(_Transaccion.Conexion)

            With Obj
                .Selected(New TField("C", "Cadena_Id", "Id"))
                .Selected(New TField("C", "Cadena_Nombre", "Nombre"))
                .From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Cadena", "C", True))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' A TField on the right-hand side compares two columns instead of a value. These
                ' Where calls are how the three tables are joined.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
                ' The grouping collapses duplicates. For example, a user assigned to three
                ' branches of the same chain gets that chain once instead of three times.
                .GroupBy("C", "Cadena_Id")
                .GroupBy("C", "Cadena_Nombre")
                If .Open Then
                    lista_ = (From A In Obj.Data.Rows Select _
                              New TRegCadena() With {.Cadena_Id = A("Id"),
                                                     .Nombre = A("Nombre")}).ToList
                Else
                    ' The log entry uses the name of the sibling method Lista_x_Usuario.
                    Save_Msg(Me, Obj.MSG_Error, "Lista_x_Usuario")
                    _MsgError = Obj.MSG_Error
                End If

            End With

            Return lista_
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString, ex.Source.ToString)
            _MsgError = ex.Message.ToString
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the same user and branch join as Lista_Por_Usuario but loads the result into _Data. It
    ''' follows List's conventions: it returns True on an empty result, sets _Eof, and resets _Cols.
    ''' </summary>
    Public Function Lista_x_Usuario(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Obj As New TQuery(_Transaccion.Conexion)

            With Obj
                .Selected(New TField("C", "Cadena_Id", "Id"))
                .Selected(New TField("C", "Cadena_Nombre", "Nombre"))
                .From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Cadena", "C", True))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
                .GroupBy("C", "Cadena_Id")
                .GroupBy("C", "Cadena_Nombre")

                If .Open Then
                    _Eof = (Obj.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Obj.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Obj.MSG_Error, "Lista_x_Usuario")
                    _MsgError = Obj.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes only Cadena_Cedula_Juridica for the keyed row. Unlike the other update methods, it
    ''' leaves Cadena_Fec_Actualizacion unchanged.
    ''' </summary>
    Public Function ModifyCedula() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            Obj.Table = "Cadena"

            Obj.SetValue("Cadena_Cedula_Juridica", New TValue(_Cols.Cedula_Juridica))

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then
                Return True
            Else
                Save_Msg(Me, Obj.MSG_Error, "ModifyCedula")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString(), ex.Source.ToString())
            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the existing chain row and stores _Cols.Imagen_Logo_Path in one of two columns.
    ''' Es_Pie False targets the main logo column and True targets the footer logo column. The same
    ''' source field feeds both, so the caller sets Es_Pie to say which slot the path is for.
    ''' </summary>
    Public Function Insert_Imagen_Logo() As Boolean


        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            With Obj

                .Table = "Cadena"

                If Not _Cols.Es_Pie Then

                    .SetValue("Cadena_Imagen_Logo_Path", New TValue(_Cols.Imagen_Logo_Path))

                Else
                    .SetValue("Cadena_Imagen_Logo_Pie_Path", New TValue(_Cols.Imagen_Logo_Path))
                End If
                ' Server-side timestamp, built with the two-argument TField form and an empty
                ' alias.
                .SetValue("Cadena_Fec_Actualizacion", New TField("", "GetDate()"))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

                ' A failed update is rethrown with the method name as a prefix. The Catch then
                ' logs it and returns False.
                If Not .Execute() Then
                    Throw New Exception("Insert_Imagen_Logo: " & .MSG_Error)
                End If

            End With

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString, ex.Source.ToString)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Blanks only the main logo path, setting it to an empty string rather than NULL.
    ''' Cadena_Imagen_Logo_Pie_Path is left as it is.
    ''' </summary>
    Public Function Delete_Imagen_Logo() As Boolean

        Try
            Dim Obj As New TUpdate(_Transaccion.Conexion)
            With Obj

                .Table = "Cadena"

                .SetValue("Cadena_Imagen_Logo_Path", New TValue(""))
                .SetValue("Cadena_Fec_Actualizacion", New TField("", "GetDate()"))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
                If Not .Execute() Then
                    Throw New Exception("Insert_Imagen_Logo: " & .MSG_Error)
                End If

            End With

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message.ToString, ex.Source.ToString)
            _MsgError = ex.Message.ToString
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols after reinitializing it. It relies on
    ''' ListKey having just placed a result with at least one row at index 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")

            ' DBNull falls back to an empty string for text columns, to 0 for the three
            ' Tipo_Asiento columns, and to False for UtilizaCentroCosto.
            _Cols.Nombre = IIf(IsDBNull(.Item("Cadena_Nombre")) = False, .Item("Cadena_Nombre"), "")
            _Cols.Gerente = IIf(IsDBNull(.Item("Cadena_gerente")) = False, .Item("Cadena_gerente"), "")
            _Cols.Telefono = IIf(IsDBNull(.Item("Cadena_Telefono")) = False, .Item("Cadena_Telefono"), "")
            _Cols.Email = IIf(IsDBNull(.Item("Cadena_email")) = False, .Item("Cadena_email"), "")
            _Cols.Observaciones = IIf(IsDBNull(.Item("Cadena_observaciones")) = False, .Item("Cadena_observaciones"), "")
            _Cols.Fax = IIf(IsDBNull(.Item("Cadena_Fax")) = False, .Item("Cadena_Fax"), "")
            _Cols.Razon_Social = IIf(IsDBNull(.Item("Cadena_Razon_Social")) = False, .Item("Cadena_Razon_Social"), "")
            _Cols.Cedula_Juridica = IIf(IsDBNull(.Item("Cadena_Cedula_Juridica")) = False, .Item("Cadena_Cedula_Juridica"), "")
            _Cols.Nombre_Comercial = IIf(IsDBNull(.Item("Cadena_Nombre_Comercial")) = False, .Item("Cadena_Nombre_Comercial"), "")
            _Cols.Direccion = IIf(IsDBNull(.Item("Cadena_Direccion")) = False, .Item("Cadena_Direccion"), "")
            _Cols.Fec_Actualizacion = IIf(IsDBNull(.Item("Cadena_Fec_Actualizacion")) = False, .Item("Cadena_Fec_Actualizacion"), "")

            _Cols.Cuenta_Conta_Red = IIf(IsDBNull(.Item("Cadena_Cuenta_Conta_Red")) = False, .Item("Cadena_Cuenta_Conta_Red"), "")
            _Cols.Cuenta_Conta_Nombre_Red = IIf(IsDBNull(.Item("Cadena_Cuenta_Conta_Nombre_Red")) = False, .Item("Cadena_Cuenta_Conta_Nombre_Red"), "")
            _Cols.Tipo_Asiento_Ventas = IIf(IsDBNull(.Item("Cadena_Tipo_Asiento_Ventas")) = False, .Item("Cadena_Tipo_Asiento_Ventas"), 0)
            _Cols.Decripcion_Ventas = IIf(IsDBNull(.Item("Cadena_Descripcion_Ventas")) = False, .Item("Cadena_Descripcion_Ventas"), "")
            _Cols.Tipo_Asiento_Apartados = IIf(IsDBNull(.Item("Cadena_Tipo_Asiento_Apartados")) = False, .Item("Cadena_Tipo_Asiento_Apartados"), 0)
            _Cols.Decripcion_Apartados = IIf(IsDBNull(.Item("Cadena_Descripcion_Apartados")) = False, .Item("Cadena_Descripcion_Apartados"), "")
            _Cols.Tipo_Asiento_Movimientos = IIf(IsDBNull(.Item("Cadena_Tipo_Asiento_Movimientos")) = False, .Item("Cadena_Tipo_Asiento_Movimientos"), 0)
            _Cols.Decripcion_Movimientos = IIf(IsDBNull(.Item("Cadena_Descripcion_Movimientos")) = False, .Item("Cadena_Descripcion_Movimientos"), "")
            _Cols.UtilizaCentroCosto = IIf(IsDBNull(.Item("Cadena_UtilizaCentroCosto")) = False, .Item("Cadena_UtilizaCentroCosto"), False)
            _Cols.Cadena_Registro = IIf(IsDBNull(.Item("Cadena_Registro")) = False, .Item("Cadena_Registro"), "")
            _Cols.Cadena_IVA_DL = IIf(IsDBNull(.Item("Cadena_IVA_DL")) = False, .Item("Cadena_IVA_DL"), "")
            _Cols.Cadena_Giro = IIf(IsDBNull(.Item("Cadena_Giro")) = False, .Item("Cadena_Giro"), "")
            ' This column and the two key columns above are assigned directly, without the DBNull
            ' fallback used for the rest.
            _Cols.Cadena_Resguardo_Fact_Electronica = .Item("Cadena_Resguardo_Fact_Electronica")
            _Cols.Imagen_Logo_Path = IIf(IsDBNull(.Item("Cadena_Imagen_Logo_Path")) = False, .Item("Cadena_Imagen_Logo_Path"), "")
            _Cols.Imagen_Logo_Pie_Path = IIf(IsDBNull(.Item("Cadena_Imagen_Logo_Pie_Path")) = False, .Item("Cadena_Imagen_Logo_Pie_Path"), "")
        End With
    End Sub
    ''' <summary>
    ''' Computes the next Cadena_Id as MAX(Cadena_Id) + 1 within _Cols.Emp_Id, so numbering is
    ''' separate for each company. A company with no chains gets a NULL maximum and returns 1. A
    ''' maximum of 12 returns 13.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Obj As New TQuery(_Transaccion.Conexion)
        Obj.Selected(New TMax(New TField("A", "Cadena_Id"), "Maximo"))
        Obj.From(New TFrom("Cadena", "A", True))
        ' The caller must set _Cols.Emp_Id first. Otherwise the maximum comes from whatever
        ' company id the buffer holds.
        Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Obj.Open Then
            If IsDBNull(Obj.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The late-bound sum of the maximum and 1 is converted to Long on return.
                Return Obj.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' A failed query throws, so Insert logs it and returns False.
        Throw New Exception(Obj.MSG_Error)
    End Function
    ''' <summary>
    ''' Deletes the Parametro_Cadena rows of the chain keyed in _Cols and queues a "Parametro" log
    ''' entry, which Remove saves later. Failure is reported only through False and _MsgError,
    ''' without Save_Msg, because Remove rethrows that text and logs it there.
    ''' </summary>
    Private Function BorrarParametrosAsociados() As Boolean
        Try


            Dim Obj As New TDelete(_Transaccion.Conexion)
            ' The delete runs on the same connection as Remove's transaction, which Remove opened
            ' before calling this method.
            Obj.Table = "Parametro_Cadena"

            Obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Obj.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Obj.Execute() Then

                ' The entry is only queued in _Bitacora. It is written when Remove calls Guardar.
                _Bitacora.Add("Parametro", Obj.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                Return True
            Else

                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception

            _MsgError = ex.Message.ToString()
            Return False
        End Try
    End Function

End Class
