' Keeps price-policy rows in the Precio_Policy table and runs the stored procedures that
' calculate, review, list and reorder those policies. Insert, Modify, Remove and ListKey all work
' through the single record buffer _Cols: callers fill it through Col before writing, and ListKey
' fills it from the database through Record_Load. Insert assigns the policy's key and order itself
' from the highest existing values for the same company, so Emp_Id must be set first. Every method
' catches its own errors, logs them with MENSAJES.Metodos.Save_Msg and leaves the text in
' _MsgError. Each method reports failure through a False, empty or message return instead of
' throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.OperadoresFiltros

Public Class TPrecioPolitica : Inherits TManagerTable
    ''' <summary>
    ''' Single record buffer shared by every CRUD method: Insert, Modify and Remove read their
    ''' values and keys from it, Record_Load overwrites it, and List and UltimoOrden reset it with
    ''' Initialize.
    ''' </summary>
    Private _Cols As New TRegPrecioPolitica

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting this replaces the whole buffer object, so later Insert, Modify or Remove calls use
    ''' the caller's instance and its current values.
    ''' </summary>
    Public Property Col() As TRegPrecioPolitica
        Get
            Return _Cols
        End Get
        Set(value As TRegPrecioPolitica)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes _Cols as a new row, but first overwrites Politica_Id and Politica_Orden with the next
    ''' free values for _Cols.Emp_Id. Any values the caller put there are discarded, and the caller
    ''' can read the assigned numbers back from Col after a successful call.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim cmd As New TInsert(_Transaccion.Conexion)

        Try
            ' Both lookups filter on _Cols.Emp_Id, so the company must be set before this point.
            ' If a lookup query fails, it throws, the Catch below handles it and Insert returns
            ' False without writing anything.
            _Cols.Politica_Id = GetNext_Identity()
            ' Example: if the company's highest order is 5, the new policy gets order 6 and is
            ' placed after all existing ones.
            _Cols.Politica_Orden = GetNext_Orden()
            cmd.Table = "Precio_Politica"
            cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            cmd.Into("Politica_Id", New TValue(_Cols.Politica_Id))
            cmd.Into("Politica_Nombre", New TValue(_Cols.Politica_Nombre))
            cmd.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            cmd.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            cmd.Into("Politica_Fecha_Inicio", New TValue(_Cols.Politica_Fecha_Inicio))
            cmd.Into("Politica_Fecha_Final", New TValue(_Cols.Politica_Fecha_Final))
            cmd.Into("Precio_Tipo_Formula_Id", New TValue(_Cols.Precio_Tipo_Formula_Id))
            cmd.Into("Politica_Porcentaje_Monto_Aplicar", New TValue(_Cols.Politica_Porcentaje_Monto_Aplicar))
            cmd.Into("Tipo_Redondeo_Id", New TValue(_Cols.Tipo_Redondeo_Id))
            cmd.Into("Politica_Orden", New TValue(_Cols.Politica_Orden))
            cmd.Into("Politica_Precio_Origen", New TValue(_Cols.Politica_Precio_Origen))
            cmd.Into("Politica_Precio_Destino", New TValue(_Cols.Politica_Precio_Destino))
            ' The column is Politica_sucursales but the buffer property is sucursales; Modify and
            ' Record_Load use the same pairing.
            cmd.Into("Politica_sucursales", New TValue(_Cols.sucursales))
            ' A new policy gets a fixed date of 1900-01-01 instead of a null. Record_Load converts
            ' this column with CDate, and that conversion would fail on DBNull when the row is
            ' later loaded.
            cmd.Into("Politica_Ult_Calculo", New TValue(CDate("1900-01-01")))
            ' Now is the local time of the machine running this code, not the database server's
            ' time.
            cmd.Into("Politica_Fec_Actualizacion", New TValue(Now))
            cmd.Into("Politica_Usuario", New TValue(_Cols.Politica_Usuario))

            ' On a failed execute the command's own error text is logged under "Insert" and kept
            ' in _MsgError for the caller.
            If cmd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Insert")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the descriptive columns of the row identified by Emp_Id plus Politica_Id.
    ''' Politica_Orden and Politica_Ult_Calculo are not in the SET list, so this method never
    ''' changes a policy's position or its last-calculation date. Errors are logged under the name
    ''' "Update", not "Modify".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim cmd As New TUpdate(_Transaccion.Conexion)
            cmd.Table = "Precio_Politica"
            cmd.SetValue("Politica_Nombre", New TValue(_Cols.Politica_Nombre))
            cmd.SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
            cmd.SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            cmd.SetValue("Politica_Fecha_Inicio", New TValue(_Cols.Politica_Fecha_Inicio))
            cmd.SetValue("Politica_Fecha_Final", New TValue(_Cols.Politica_Fecha_Final))
            cmd.SetValue("Precio_Tipo_Formula_Id", New TValue(_Cols.Precio_Tipo_Formula_Id))
            cmd.SetValue("Politica_Porcentaje_Monto_Aplicar", New TValue(_Cols.Politica_Porcentaje_Monto_Aplicar))
            cmd.SetValue("Tipo_Redondeo_Id", New TValue(_Cols.Tipo_Redondeo_Id))
            cmd.SetValue("Politica_Precio_Origen", New TValue(_Cols.Politica_Precio_Origen))
            cmd.SetValue("Politica_Precio_Destino", New TValue(_Cols.Politica_Precio_Destino))
            cmd.SetValue("Politica_sucursales", New TValue(_Cols.sucursales))
            cmd.SetValue("Politica_Fec_Actualizacion", New TValue(Now))
            cmd.SetValue("Politica_Usuario", New TValue(_Cols.Politica_Usuario))

            ' The two Where conditions together form the key, so only the one policy of that
            ' company is affected, and the key values themselves cannot change through this
            ' method.
            cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
            If cmd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Update")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the policy's rows from the dependent tables (by article, article exception, house,
    ''' branch, article type, zone and cost) before deleting the policy row itself. Because every
    ''' step is nested in the success branch of the one before, the first failure stops the chain.
    ''' Any dependent rows still linked to the policy are left in place, and the policy row itself
    ''' is not deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim cmd As New TDelete(_Transaccion.Conexion)
            cmd.Table = "Precio_Politica_X_Articulo"
            cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
            If cmd.Execute Then
                cmd.Table = "Precio_Politica_X_Articulo_Excepcion"
                cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                If cmd.Execute Then
                    cmd.Table = "Precio_Politica_X_Casa"
                    cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                    cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                    If cmd.Execute Then
                        cmd.Table = "Precio_Politica_X_Sucursal"
                        cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                        cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                        If cmd.Execute Then
                            cmd.Table = "Precio_Politica_X_Tipo_Articulo"
                            cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                            cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                            If cmd.Execute Then
                                cmd.Table = "Precio_Politica_X_Zona"
                                cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                                cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                                If cmd.Execute Then
                                    cmd.Clear
                                    cmd.Table = "Precio_Politica_x_Costo"
                                    cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                                    cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                                    If cmd.Execute Then
                                        cmd.Clear
                                        ' The policy row is deleted last, only after every
                                        ' dependent table has been cleared for the same Emp_Id and
                                        ' Politica_Id.
                                        cmd.Table = "Precio_Politica"
                                        cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
                                        cmd.Where(New TField("Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
                                        If cmd.Execute Then
                                            Return True
                                        Else
                                            ' Each failing step throws a message that names the
                                            ' table that failed, with the command's error
                                            ' appended. The Catch below turns it into a False
                                            ' return and a logged message under "Remove".
                                            Throw New Exception("Problemas al eliminar la politica de precio" & cmd.MSG_Error)
                                        End If
                                    Else
                                        Throw New Exception("Problemas al eliminar la los costos de la política de precio" & cmd.MSG_Error)
                                    End If
                                Else
                                    Throw New Exception("Problemas al eliminar la política de precio por Zona" & cmd.MSG_Error)
                                End If
                            Else
                                Throw New Exception("Problemas al eliminar la política de precio por Tipo de Articulo" & cmd.MSG_Error)
                            End If
                        Else
                            Throw New Exception("Problemas al eliminar la politica de precio por Sucursal" & cmd.MSG_Error)
                        End If
                    Else
                        Throw New Exception("Problemas al eliminar la politica de precio por Casa" & cmd.MSG_Error)
                    End If
                Else
                    Throw New Exception("Problemas al eliminar la politica de precio por Excepcion de Articulo: " & cmd.MSG_Error)
                End If
            Else
                Throw New Exception("Problemas al eliminar la politica de precio por Articulo: " & cmd.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one policy by the key held in _Cols (Emp_Id, Politica_Id) and fills _Cols with its
    ''' columns. It returns True only when a row was found. Not finding a row is not logged: _Eof is
    ''' set, _MsgError becomes "No hay datos" and the buffer is reset so no stale values remain.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim cmd As New TQuery(_Transaccion.Conexion)
        Try
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "Politica_Id"))
            cmd.Selected(New TField("A", "Politica_Nombre"))
            cmd.Selected(New TField("A", "Categoria_Id"))
            cmd.Selected(New TField("A", "SubCategoria_Id"))
            cmd.Selected(New TField("A", "Politica_Fecha_Inicio"))
            cmd.Selected(New TField("A", "Politica_Fecha_Final"))
            cmd.Selected(New TField("A", "Precio_Tipo_Formula_Id"))
            cmd.Selected(New TField("A", "Politica_Porcentaje_Monto_Aplicar"))
            cmd.Selected(New TField("A", "Tipo_Redondeo_Id"))
            cmd.Selected(New TField("A", "Politica_Orden"))
            cmd.Selected(New TField("A", "Politica_Precio_Origen"))
            cmd.Selected(New TField("A", "Politica_Precio_Destino"))
            cmd.Selected(New TField("A", "Politica_sucursales"))
            cmd.Selected(New TField("A", "Politica_Ult_Calculo"))
            ' The column list has to include every column that Record_Load reads by name; a column
            ' missing here makes Record_Load throw, and the Catch turns that into a False return.
            cmd.From(New TFrom("Precio_Politica", "A", True))

            cmd.Where(New TField("A", "Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "Politica_Id"), Igual, New TValue(_Cols.Politica_Id))
            If cmd.Open Then
                ' Record_Load reads Rows(0) without checking, so it is only called once this count
                ' is at least one.
                If cmd.RowCount>0 Then
                    _Eof = False
                    Clear()
                    ' Clear runs before the table is added so that _Data.Tables(0), which
                    ' Record_Load reads, is this result. Adding a Copy gives _Data its own table,
                    ' separate from the one the query object holds.
                    _Data.Tables.Add(cmd.Data.Copy)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize
                Return False
            End If
            MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "ListKey")
            _MsgError = cmd.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with Id and Nombre columns for one company's policies, to be shown as a list.
    ''' With the name filter, rows are matched with the Parecido operator against Param.Nombre. With
    ''' the code filter, the single Id is matched exactly. Any other TipoFiltro returns every policy
    ''' of the company.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Politica_Id", "Id"))
            cmd.Selected(New TField("A", "Politica_Nombre", "Nombre"))
            cmd.From(New TFrom("Precio_Politica", "A", True))
            cmd.Where(New TField("A", "Emp_Id"), Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro=TParam.Nombre Then
                cmd.Where(New TField("Politica_Nombre"), Parecido, New TConjunto(Param.Nombre))
            Else If Param.TipoFiltro=TParam.Codigo Then
                cmd.Where(New TField("A", "Politica_Id"), Igual, New TValue(Param.Id))
            End If
            ' A query that finds nothing still counts as success here: the method returns True and
            ' only _Eof tells the caller the list is empty. _Cols is reset because these
            ' two-column rows are not loaded into the record buffer.
            If cmd.Open Then
                _Eof = (cmd.RowCount<=0)
                Clear()
                _Data.Tables.Add(cmd.Data)
                _MsgError = ""
                _Cols.Initialize
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "List")
            _MsgError = cmd.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaves MAX(Politica_Orden) for the company in _Data as a one-column table named Orden, and
    ''' returns an empty string on success or the error text on failure. The caller reads the number
    ''' from _Data, not from the return value.
    ''' </summary>
    Public Function UltimoOrden(Param As ParamFilter) As String
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TMax(New TField("A", "Politica_Orden"), "Orden"))
            cmd.From(New TFrom("Precio_Politica", "A", True))
            cmd.Where(New TField("A", "Emp_Id"), Igual, New TValue(Param.Empresa))
            If cmd.Open Then
                ' An aggregate query without grouping returns one row even when the company has no
                ' policies, so _Eof is normally False here and the Orden value may be DBNull.
                _Eof = (cmd.RowCount<=0)
                Clear()
                _Data.Tables.Add(cmd.Data)
                _MsgError = ""
                _Cols.Initialize
                Return ""
            End If
            MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "UltimoOrden")
            _MsgError = cmd.MSG_Error
            Return _MsgError
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "UltimoOrden")
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs the Precio_Politica_Calculo_Job procedure for one company, branch and policy. The
    ''' parameters are positional, so their order must match the procedure's. It returns an empty
    ''' string on success and the exception message on failure; the method name in the log is taken
    ''' from ex.Source.
    ''' </summary>
    Public Function Calculo(pEmpresa As Integer, pSucursal As Integer, pPolitica As Integer) As String
        Try
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            Dim k As New DataSet
            ' ResultData is False, so no result set is requested and the procedure is run only for
            ' its effect on the database.
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Calculo_Job"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pSucursal), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            If cmd.Execute Then
                If Not IsNothing(cmd.Data) Then
                    If k.Tables.Count = 0 Then
                        cmd.Data.TableName = "Tabla"
                        k.Tables.Add(cmd.Data)
                    Else
                        k.Tables(0).Merge(cmd.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return ""
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Revisa with company, branch, policy and the pManual flag, which
    ''' defaults to False, in that positional order. It returns an empty string on success or the
    ''' error text, which is also stored in _MsgError.
    ''' </summary>
    Public Function Revisa(pEmpresa As Integer, pSucursal As Integer, pPolitica As Integer, Optional pManual As Boolean = False) As String
        Try
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            Dim k As New DataSet
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Revisa"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pSucursal), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            cmd.Param(New TValue(pManual), TTipoParamSP.Input)
            If cmd.Execute Then
                If Not IsNothing(cmd.Data) Then
                    If k.Tables.Count = 0 Then
                        cmd.Data.TableName = "Tabla"
                        k.Tables.Add(cmd.Data)
                    Else
                        k.Tables(0).Merge(cmd.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return ""
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Listar for a company, zone and branch and returns its rows in a new
    ''' DataSet whose single table is renamed "Tabla", so callers can find it by that name. On
    ''' failure it returns Nothing instead of an empty DataSet, so callers must check for Nothing.
    ''' </summary>
    Public Function Listar(pEmpresa As Integer, pZona As Integer, pSucursal As Integer) As DataSet
        Try
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            Dim k As New DataSet
            cmd.ResultData = True
            cmd.SpName = "Precio_Politica_Listar"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pZona), TTipoParamSP.Input)
            cmd.Param(New TValue(pSucursal), TTipoParamSP.Input)
            If cmd.Execute Then
                If Not IsNothing(cmd.Data) Then
                    If k.Tables.Count = 0 Then
                        cmd.Data.TableName = "Tabla"
                        k.Tables.Add(cmd.Data)
                    Else
                        k.Tables(0).Merge(cmd.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            ' If the procedure succeeds but cmd.Data is Nothing, the DataSet returned has no
            ' tables at all.
            Return k
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Anterior for a company, zone, branch and policy. It returns an empty
    ''' string when the procedure executes and the error message otherwise. Valores is never set to
    ''' anything but an empty string, so no data from the procedure is passed back.
    ''' </summary>
    Public Function Anterior(pEmpresa As Integer, pZona As Integer, pSucursal As Integer, pPolitica As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Anterior"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pZona), TTipoParamSP.Input)
            cmd.Param(New TValue(pSucursal), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Posicion with company, policy and the requested position, in that
    ''' order. Only success or failure reaches the caller: an empty string on success, the error
    ''' text otherwise. ResultData is True here, but the returned data is not read.
    ''' </summary>
    Public Function Posicion(pEmpresa As Integer, pPolitica As Integer, pPosicion As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = True
            cmd.SpName = "Precio_Politica_Posicion"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            cmd.Param(New TValue(pPosicion), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Primero for one company and policy and reports only success (empty
    ''' string) or failure (the error message, also kept in _MsgError).
    ''' </summary>
    Public Function Primero(pEmpresa As Integer, pPolitica As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Primero"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Ultimo for one company and policy, with the same return rule: an empty
    ''' string on success, otherwise the error message.
    ''' </summary>
    Public Function Ultimo(pEmpresa As Integer, pPolitica As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Ultimo"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Politica_Siguiente with company, zone, branch and policy, the same four inputs
    ''' in the same order as Anterior, and returns an empty string or the error message.
    ''' </summary>
    Public Function Siguiente(pEmpresa As Integer, pZona As Integer, pSucursal As Integer, pPolitica As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = False
            cmd.SpName = "Precio_Politica_Siguiente"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            cmd.Param(New TValue(pZona), TTipoParamSP.Input)
            cmd.Param(New TValue(pSucursal), TTipoParamSP.Input)
            cmd.Param(New TValue(pPolitica), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Reordena_Politica for the whole company. It takes no policy argument, so the
    ''' procedure acts on all of that company's policies, and it returns an empty string or the
    ''' error message.
    ''' </summary>
    Public Function Reordena_Politica(pEmpresa As Integer) As String
        Try
            Dim Valores As String = ""
            Dim cmd As New TStoreProcedure(_Transaccion.Conexion)
            cmd.ResultData = False
            cmd.SpName = "Precio_Reordena_Politica"
            cmd.Param(New TValue(pEmpresa), TTipoParamSP.Input)
            If cmd.Execute Then
                Valores = ""
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return Valores
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _MsgError
        End Try
    End Function


#Region "   Metodos Generados por el Asistente "

    ' Carga la informacion de las propiedades del objeto
    Protected Overrides Sub Record_Load()
        ' Row 0 of table 0 must exist, which ListKey ensures before calling. Each CInt, CStr,
        ' CDate or CDec throws if its column holds DBNull. That exception is raised in ListKey's
        ' Try, so a null column makes ListKey return False instead of loading a partly filled
        ' record.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Politica_Id = CInt(.Item("Politica_Id"))
            _Cols.Politica_Nombre = CStr(.Item("Politica_Nombre"))
            _Cols.Categoria_Id = CInt(.Item("Categoria_Id"))
            _Cols.SubCategoria_Id = CInt(.Item("SubCategoria_Id"))
            _Cols.Politica_Fecha_Inicio = CDate(.Item("Politica_Fecha_Inicio"))
            _Cols.Politica_Fecha_Final = CDate(.Item("Politica_Fecha_Final"))
            _Cols.Precio_Tipo_Formula_Id = CInt(.Item("Precio_Tipo_Formula_Id"))
            _Cols.Politica_Porcentaje_Monto_Aplicar = CDec(.Item("Politica_Porcentaje_Monto_Aplicar"))
            _Cols.Tipo_Redondeo_Id = CInt(.Item("Tipo_Redondeo_Id"))
            _Cols.Politica_Orden = CInt(.Item("Politica_Orden"))
            _Cols.Politica_Precio_Origen = CStr(.Item("Politica_Precio_Origen"))
            _Cols.Politica_Precio_Destino = CStr(.Item("Politica_Precio_Destino"))
            _Cols.sucursales = CStr(.Item("Politica_sucursales"))
            ' The column Politica_Ult_Calculo maps to the property Ult_Calculo. Insert does not
            ' write it from the buffer, so this value only reaches _Cols through this load.
            _Cols.Ult_Calculo = CDate(.Item("Politica_Ult_Calculo"))
        End With

    End Sub

    ' Devuelve un entero largo con la proxima clave sugerida
    Protected Overrides Function GetNext_Identity() As Long
        ' Next key within the current company: MAX(Politica_Id) + 1, or 1 when the company has no
        ' rows (MAX gives DBNull).
        Dim cmd As New TQuery(_Transaccion.Conexion)
        ' MAX is aliased as Maximo so the value can be read by that name from the first row below.
        cmd.Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
        cmd.From(New TFrom("Precio_Politica", "A", True))

        ' Keys are counted per company, so two companies can each have a policy with Id 1.
        cmd.Where(New TField("A", "Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
        If cmd.Open Then
            If IsDBNull(cmd.Data.Rows(0).Item("Maximo")) Then
                GetNext_Identity = 1
            Else
                ' Example: if the company's highest Politica_Id is 12, the late-bound Object plus
                ' 1 gives 13, which is returned as a Long.
                GetNext_Identity = cmd.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query throws instead of returning a value; Insert catches it and returns
            ' False.
            Throw New Exception(cmd.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Gives the next display order for the company, using the same MAX-plus-one rule as
    ''' GetNext_Identity but on Politica_Orden. When the company has no rows, MAX gives DBNull and
    ''' the result is 1. Otherwise, for example, a highest order of 5 gives 6. It reads
    ''' _Cols.Emp_Id, so the company must be set first, and a failed query throws to Insert's Catch.
    ''' </summary>
    Protected Function GetNext_Orden() As Long
        Dim cmd As New TQuery(_Transaccion.Conexion)
        cmd.Selected(New TMax(New TField("A", "Politica_Orden"), "Maximo"))
        cmd.From(New TFrom("Precio_Politica", "A", True))

        cmd.Where(New TField("A", "Emp_Id"), Igual, New TValue(_Cols.Emp_Id))
        If cmd.Open Then
            If IsDBNull(cmd.Data.Rows(0).Item("Maximo")) Then
                GetNext_Orden= 1
            Else
                GetNext_Orden = cmd.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(cmd.MSG_Error)
        End If
    End Function


#End Region

End Class
