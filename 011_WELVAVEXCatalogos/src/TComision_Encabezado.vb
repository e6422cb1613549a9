' Reads and writes commission schedules: a header row in Comision_Encabezado and its lines in
' Comision_Detalle, using the TInsert, TUpdate, TDelete and TQuery builders on the connection of
' the inherited _Transaccion. The current schedule lives in _Cols. ListKey fills it through
' Record_Load and then Carga_Detalle. Insert, Modify, Aplicar, Rechazar, Remove and
' Validar_Borrado all take their key from its Emp_Id and Comision_Id. The state column moves
' through the codes "GU", "AP" and "RE", and only a "GU" schedule passes Validar_Borrado. Failures
' are logged through Save_Msg and copied to _MsgError, and the methods return False or Nothing,
' except GetNext_Identity, which throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TComision_Encabezado
    Inherits TManagerTable
    ''' <summary>
    ''' The current header record, including its Detalles list. It is the input for every write and
    ''' the output of ListKey, and several methods reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegComision_Encabezado

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col replaces the whole record, so a caller can fill a new TRegComision_Encabezado
    ''' and then call Insert or Modify on it.
    ''' </summary>
    Public Property Col() As TRegComision_Encabezado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComision_Encabezado)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Runs on _Transaccion.Conexion without opening a transaction of its own. The generated id is
    ''' written back into _Cols before the insert, so after a True result the caller can read the
    ''' new key from Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim objQuery As New TInsert(_Transaccion.Conexion)
            ' GetNext_Identity takes MAX(Comision_Id) over the whole table, not per Emp_Id, and
            ' adds 1. For example, a highest id of 41 in any company gives 42. If it throws, the
            ' Catch below turns that into a False result.
            _Cols.Comision_Id = GetNext_Identity()
            objQuery.Table = "Comision_Encabezado"
            objQuery.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            objQuery.Into("Comision_Id", New TValue(_Cols.Comision_Id))
            objQuery.Into("Comision_Nombre", New TValue(_Cols.Comision_Nombre))
            objQuery.Into("Comision_Fecha", New TValue(_Cols.Comision_Fecha))
            objQuery.Into("Comision_Fecha_Inicial", New TValue(_Cols.Comision_Fecha_Inicial))
            objQuery.Into("Comision_Fecha_Final", New TValue(_Cols.Comision_Fecha_Final))
            objQuery.Into("Comision_Estado", New TValue(_Cols.Comision_Estado))
            ' The update stamp always comes from the local clock at insert time, not from _Cols.
            objQuery.Into("Comision_Fec_Actualizacion", New TValue(Now))

            ' On failure the builder's message is logged under the tag "Insert" and also kept in
            ' _MsgError, so the caller can show it after a False result.
            If objQuery.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Insert")
                _MsgError = objQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every non-key column of one header and leaves the detail lines untouched. Emp_Id
    ''' and Comision_Id appear only in the WHERE and are never set, so this method cannot change the
    ''' key of an existing row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Result As Boolean = True
        Try
            Dim objQuery As New TUpdate(_Transaccion.Conexion)
            objQuery.Table = "Comision_Encabezado"
            objQuery.SetValue("Comision_Nombre", New TValue(_Cols.Comision_Nombre))
            objQuery.SetValue("Comision_Fecha", New TValue(_Cols.Comision_Fecha))
            objQuery.SetValue("Comision_Fecha_Inicial", New TValue(_Cols.Comision_Fecha_Inicial))
            objQuery.SetValue("Comision_Fecha_Final", New TValue(_Cols.Comision_Fecha_Final))
            objQuery.SetValue("Comision_Estado", New TValue(_Cols.Comision_Estado))
            objQuery.SetValue("Comision_Fec_Actualizacion", New TValue(Now))
            ' Emp_Id plus Comision_Id is the key that every header lookup, update and delete in
            ' this class filters on.
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Modify")
                _MsgError = objQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes only the state, to "AP", and the timestamp, inside a transaction it starts itself.
    ''' Result starts as True and becomes False only in the failure branch or the Catch, and that
    ''' value is what is returned.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Dim Result As Boolean = True
        Try
            _Transaccion.BeginTransaction()

            Dim objQuery As New TUpdate(_Transaccion.Conexion)
            objQuery.Table = "Comision_Encabezado"
            objQuery.SetValue("Comision_Estado", New TValue("AP"))
            objQuery.SetValue("Comision_Fec_Actualizacion", New TValue(Now))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            ' The empty Then branch is the success path: Result stays True, and the Commit after
            ' the Try closes the transaction.
            If objQuery.Execute Then
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Aplicar")
                _MsgError = objQuery.MSG_Error
                Result = False
                _Transaccion.RollBack()
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
            _Transaccion.RollBack()
        End Try

        _Transaccion.Commit()
        Return Result
    End Function
    ''' <summary>
    ''' Works like Aplicar but writes the state "RE", with the same transaction handling and the
    ''' same result flow.
    ''' </summary>
    Public Function Rechazar() As Boolean
        Dim Result As Boolean = True
        Try
            _Transaccion.BeginTransaction()

            Dim objQuery As New TUpdate(_Transaccion.Conexion)
            objQuery.Table = "Comision_Encabezado"
            objQuery.SetValue("Comision_Estado", New TValue("RE"))
            objQuery.SetValue("Comision_Fec_Actualizacion", New TValue(Now))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Execute Then
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Rechazar")
                _MsgError = objQuery.MSG_Error
                Result = False
                _Transaccion.RollBack()
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
            _Transaccion.RollBack()
        End Try

        _Transaccion.Commit()
        Return Result
    End Function
    ''' <summary>
    ''' Deletes the whole schedule in one transaction: detail lines first, then the header. Doing
    ''' the details first means no Comision_Detalle rows are left for a header that no longer
    ''' exists. It does not check the state itself; Validar_Borrado exists for that check.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Result As Boolean = True
        Try
            _Transaccion.BeginTransaction()

            ' One TDelete is reused for both statements. Clear is called before each one so the
            ' header delete does not inherit the detail delete's table and conditions.
            Dim objQuery As New TDelete(_Transaccion.Conexion)
            'Detalle
            objQuery.Clear()
            objQuery.Table = "Comision_Detalle"
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Execute Then
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Remove Detalle")
                _MsgError = objQuery.MSG_Error
                Result = False
                _Transaccion.RollBack()
                ' If the detail delete fails, the method returns early. It skips the header delete
                ' and the Commit at the end.
                Return Result
            End If

            'Encabezado
            objQuery.Clear()
            objQuery.Table = "Comision_Encabezado"
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Execute Then
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Remove Encabezado")
                _MsgError = objQuery.MSG_Error
                Result = False
                _Transaccion.RollBack()
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
            _Transaccion.RollBack()
        End Try

        _Transaccion.Commit()
        Return Result
    End Function
    ''' <summary>
    ''' Loads one schedule by the key already in _Cols. When a row is found, the result table goes
    ''' into _Data and Record_Load copies it into _Cols. Carga_Detalle then adds the lines. A failed
    ''' detail load makes the whole result False even though the header was loaded. When no row is
    ''' found, _Eof is set, _Cols is reset and "No hay datos" is reported.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Result As Boolean = True
        Try
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            'Encabezado
            objQuery.Selected(New TField("A", "Emp_Id"))
            objQuery.Selected(New TField("A", "Comision_Id"))
            objQuery.Selected(New TField("A", "Comision_Nombre"))
            objQuery.Selected(New TField("A", "Comision_Fecha"))
            objQuery.Selected(New TField("A", "Comision_Fecha_Inicial"))
            objQuery.Selected(New TField("A", "Comision_Fecha_Final"))
            objQuery.Selected(New TField("A", "Comision_Estado"))
            objQuery.From(New TFrom("Comision_Encabezado", "A", True))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Open Then
                If objQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(objQuery.Data)
                    Record_Load()
                    Result = True
                    ' Must run after Record_Load, because Carga_Detalle filters on the
                    ' _Cols.Emp_Id and Comision_Id that Record_Load has just set.
                    If Carga_Detalle() Then

                    Else
                        Result = False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Result = False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "ListKey")
                _MsgError = objQuery.MSG_Error
                Result = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Fills _Data with the columns Id, Nombre and Estado for the schedules of Param.Empresa.
    ''' TipoFiltro Id adds an exact match on Comision_Id. TipoFiltro Nombre adds a Parecido match
    ''' built from TConjunto. Any other TipoFiltro adds no extra condition, so all of the company's
    ''' schedules are listed.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Result As Boolean = True
        Try
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            objQuery.Selected(New TField("A", "Comision_Id", "Id"))
            objQuery.Selected(New TField("A", "Comision_Nombre", "Nombre"))
            objQuery.Selected(New TField("A", "Comision_Estado", "Estado"))
            objQuery.From(New TFrom("Comision_Encabezado", "A", True))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                objQuery.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                objQuery.Where(New TField("A", "Comision_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If objQuery.Open Then
                ' An empty result is still a success. With 0 rows, _Eof becomes True and the
                ' method returns True, so callers must check _Eof rather than the return value.
                _Eof = If(objQuery.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(objQuery.Data)
                _MsgError = ""
                ' _Cols is reset, so after a listing no single schedule counts as loaded until
                ' ListKey runs.
                _Cols.Initialize()
                Result = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "List")
                _MsgError = objQuery.MSG_Error
                Result = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Looks up one detail line by its full key of company, schedule, branch and article, and
    ''' returns it as a new record. It reads only the first row of the result. Errors are logged and
    ''' give Nothing. _Cols is reset, and _Data is cleared but not refilled.
    ''' </summary>
    Public Function ListParte(ByVal pEmpresa As Integer, ByVal pComision As Integer, ByVal pSucursal As Integer, ByVal pArticulo As String) As TRegComision_Detalle
        Try
            Dim RegDet As New TRegComision_Detalle
            '******************** Query ********************
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            'Detalle
            objQuery.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            objQuery.Selected(New TField("A", "Comision_Id", "Comision_Id"))
            objQuery.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            objQuery.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            objQuery.Selected(New TField("A", "Comision_Monto", "Comision_Monto"))
            objQuery.From(New TFrom("Comision_Detalle", "A", True))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(pComision))
            objQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
            objQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))

            If objQuery.Open Then
                _Eof = If(objQuery.RowCount > 0, False, True)
                Clear()
                RegDet.Emp_Id = objQuery.Data.Rows(0)("Emp_Id")
                RegDet.Comision_Id = objQuery.Data.Rows(0)("Comision_Id")
                RegDet.Suc_Id = objQuery.Data.Rows(0)("Suc_Id")
                RegDet.Articulo_Id = objQuery.Data.Rows(0)("Articulo_Id")
                RegDet.Comision_Monto = objQuery.Data.Rows(0)("Comision_Monto")

                _MsgError = ""
                _Cols.Initialize()
                Return RegDet
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "List")
                _MsgError = objQuery.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the header exists and its state is exactly "GU". Any other state, a
    ''' missing row or a query error gives False. A missing row also sets _Eof and resets _Cols,
    ''' just like ListKey.
    ''' </summary>
    Public Function Validar_Borrado() As Boolean
        Dim Result As Boolean = False
        Try
            '******************** Query ********************
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            'Encabezado
            objQuery.Selected(New TField("A", "Emp_Id"))
            objQuery.Selected(New TField("A", "Comision_Id"))
            objQuery.Selected(New TField("A", "Comision_Estado"))
            objQuery.From(New TFrom("Comision_Encabezado", "A", True))
            objQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))

            If objQuery.Open Then
                If objQuery.RowCount > 0 Then
                    ' The state is compared as read from row 0, so a schedule in state "AP" or
                    ' "RE" leaves Result at its initial False.
                    If objQuery.Data.Rows(0)("Comision_Estado") = "GU" Then
                        Result = True
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Result = False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "ListKey_Light")
                _MsgError = objQuery.MSG_Error
                Result = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Returns headers as objects holding only Id, Nombre and Estado. Unlike List, it adds no
    ''' Emp_Id condition, so its results span all companies. A query failure is rethrown, caught
    ''' below and turned into Nothing. A query with no matches returns an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegComision_Encabezado)
        Try
            Dim Query As List(Of TRegComision_Encabezado) = New List(Of TRegComision_Encabezado)
            '******************** Query ********************
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            objQuery.Selected(New TField("A", "Comision_Id", "Id"))
            objQuery.Selected(New TField("A", "Comision_Nombre", "Nombre"))
            objQuery.Selected(New TField("A", "Comision_Estado", "Estado"))
            objQuery.From(New TFrom("Comision_Encabezado", "A", True))

            If Param.TipoFiltro = TParam.Id Then
                objQuery.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                objQuery.Where(New TField("A", "Comision_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If objQuery.Open Then
                '******************** Query ********************
                Query = (From A As Object In objQuery.Data.Rows
                         Select New TRegComision_Encabezado With {
                             .Comision_Id = A("Id"),
                             .Comision_Nombre = A("Nombre"),
                             .Comision_Estado = A("Estado")
                             }).ToList()
            Else
                ' Throwing here sends the query's message through the same logging path as any
                ' other exception, so the caller gets Nothing.
                Throw New Exception(objQuery.MSG_Error)
            End If
            Return Query
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols, so that row must exist; ListKey checks
    ''' RowCount before calling it. Initialize runs first, so fields not assigned below start from
    ''' Initialize's values instead of a previous record's.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Comision_Id = .Item("Comision_Id")
            _Cols.Comision_Nombre = .Item("Comision_Nombre")
            _Cols.Comision_Fecha = .Item("Comision_Fecha")
            _Cols.Comision_Fecha_Inicial = .Item("Comision_Fecha_Inicial")
            _Cols.Comision_Fecha_Final = .Item("Comision_Fecha_Final")
            _Cols.Comision_Estado = .Item("Comision_Estado")
        End With
    End Sub
    ''' <summary>
    ''' Computes the next Comision_Id as MAX over every row in the table plus 1. It does not catch
    ''' its own errors: a failed query throws, and the caller handles the exception.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim objQuery As New TQuery(_Transaccion.Conexion)
        objQuery.Selected(New TMax(New TField("A", "Comision_Id"), "Maximo"))
        objQuery.From(New TFrom("Comision_Encabezado", "A", True))

        If objQuery.Open Then
            ' MAX over an empty table comes back as DBNull, so the first schedule gets id 1. A
            ' failed query below raises its error instead.
            If IsDBNull(objQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' For example, a Maximo of 7 returns 8.
                Return objQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(objQuery.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Joins Comision_Detalle with Articulo on both Emp_Id and Articulo_Id to fetch the article
    ''' name for each line of the schedule in _Cols. A line with no matching Articulo row does not
    ''' appear in the join result. An empty result still sets Detalles to an empty list and returns
    ''' True, with _Eof set.
    ''' </summary>
    Private Function Carga_Detalle() As Boolean
        Dim Result As Boolean = True
        Try
            Dim Items As List(Of TRegComision_Detalle) = New List(Of TRegComision_Detalle)
            Dim objQuery As New TQuery(_Transaccion.Conexion)
            objQuery.Selected(New TField("A", "Suc_Id", "Suc"))
            objQuery.Selected(New TField("A", "Articulo_Id", "Articulo"))
            objQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            objQuery.Selected(New TField("A", "Comision_Monto", "Monto"))
            objQuery.From(New TFrom("Comision_Detalle", "A", True))
            objQuery.From(New TFrom("Articulo", "B", True))
            ' These two conditions compare fields from both tables and form the join. The next two
            ' limit the result to the current company and schedule.
            objQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            objQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            objQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            objQuery.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comision_Id))
            If objQuery.Open Then
                If objQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    '******************** Query ********************
                    Items = (From tBl As Object In objQuery.Data.Rows
                             Select New TRegComision_Detalle With {
                                 .Articulo_Id = tBl("Articulo"),
                                 .Articulo_Nombre = tBl("Nombre"),
                                 .Comision_Monto = tBl("Monto"),
                                 .Suc_Id = tBl("Suc")
                                 }).ToList()

                    _Cols.Detalles = Items
                    Result = True
                Else
                    Clear()
                    _Cols.Detalles = Items
                    _Eof = True
                    Result = True
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objQuery.MSG_Error, "Carga_Detalle")
                _MsgError = objQuery.MSG_Error
                Result = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Result = False
        End Try
        ' Assigning to the function name sets the return value, so the flag built above is what
        ' ListKey receives.
        Carga_Detalle = Result
    End Function
End Class
