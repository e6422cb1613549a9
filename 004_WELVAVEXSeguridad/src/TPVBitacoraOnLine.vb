' Keeps the online log of point-of-sale registers following the TManagerTable pattern. Col holds
' one row's values: Insert writes it, and ListKey loads a row back into Col through Record_Load.
' List fills Data with several rows, and Modify writes Data's first table back row by row.
' Insertar_BitacoraOnLine replaces a register's row by deleting it and then inserting, while
' Insertar_SucursalesBitacoraOnline adds one row per listed branch in a single INSERT from a
' SELECT. Each public method catches its own exceptions and returns False instead of throwing, so
' callers must check the result.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
    ''' <summary>
    ''' Data access for PV_Bitacora_OnLine, the online log of the points of sale: one row per
    ''' Emp_id, Suc_id and Caja_id. Failures are logged through Save_Msg and kept in _MsgError.
    ''' </summary>
    Public Class TPVBitacoraOnLine
        Inherits TManagerTable

        ''' <summary>
        ''' Shared state for the whole instance. ListKey reads its key and then overwrites it,
        ''' Insert writes every field of it, and Modify overwrites its three key fields on each row
        ''' it updates.
        ''' </summary>
        Private _Cols As New TRegPVBitacoraOnLine

        Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Property Col() As TRegPVBitacoraOnLine
            Get
                Return _Cols
            End Get
            Set(ByVal vNewValue As TRegPVBitacoraOnLine)
                _Cols = vNewValue
            End Set
        End Property

        ''' <summary>Kept as the caller sends them; nothing here reads them.</summary>
        Property PVOffLine As Integer
        Property ActivarBitacora As Boolean

        ''' <summary>
        ''' Replaces the row of Col's point of sale with Col, stamped with the current time.
        ''' </summary>
        Public Function Insertar_BitacoraOnLine() As Boolean
            ' The stamp is set on Col itself before Insert runs, so the caller's Col keeps the new
            ' time afterwards.
            _Cols.Bit_Fecha = Now
            ' Deleting the key first means only one row per register remains after the insert.
            ' AndAlso skips Insert when Remove fails, and the result is True only when both
            ' succeed.
            Return Remove(_Cols.Emp_id, _Cols.Suc_id, _Cols.Caja_id) AndAlso Insert()
        End Function

        ''' <summary>
        ''' Logs the branches of pParam.Empresa named in pParam.Sucursales (the ones left online)
        ''' under pParam.Usuario, at the current time.
        ''' </summary>
        Public Function Insertar_SucursalesBitacoraOnline(ByVal pParam As ParamFilter) As Boolean
            Try
                ' This query is never opened on its own. It becomes source "A" of the insert
                ' below, and the user id is selected as a constant column so every inserted row
                ' carries it.
                Dim tmp As New TQuery(_Transaccion.Conexion)
                With tmp
                    .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                    .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                    .Selected(New TValue(pParam.Usuario, "Usuario_Id"))
                    .From(New TFrom("Sucursal", "A", True))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                    ' Sucursales is passed as a text list through TConjunto, so only those
                    ' branches of the company produce rows.
                    .Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(pParam.Sucursales))
                End With

                Dim Sql As New TInsert(_Transaccion.Conexion)
                With Sql
                    .Table = "PV_Bitacora_OnLine"
                    .Into("Emp_id", New TField("A", "Emp_Id"))
                    .Into("Suc_id", New TField("A", "Suc_Id"))
                    ' Every row from this path gets Caja_id 0, one row per branch rather than per
                    ' register. Columns not named here, such as Cierre_id and the address fields,
                    ' are left to the table.
                    .Into("Caja_id", New TValue(0))
                    .Into("Usuario_id", New TField("A", "Usuario_Id"))
                    ' Now is evaluated once while the statement is built, so all inserted rows
                    ' share the same timestamp.
                    .Into("Bit_Fecha", New TValue(Now))
                    .From(New TFrom(tmp, "A"))
                    ' Unlike Insertar_BitacoraOnLine, nothing deletes the existing rows first.
                    If Not .Execute Then
                        Save_Msg(Me, .MSG_Error, "Insertar_SucursalesBitacoraOnline")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Insertar_SucursalesBitacoraOnline")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes every field of Col as it stands. Bit_Fecha is only refreshed when the call comes
        ''' through Insertar_BitacoraOnLine.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim Sql As New TInsert(_Transaccion.Conexion)
                Sql.Table = "PV_Bitacora_OnLine"
                Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
                Sql.Into("Suc_id", New TValue(_Cols.Suc_id))
                Sql.Into("Caja_id", New TValue(_Cols.Caja_id))
                Sql.Into("Usuario_id", New TValue(_Cols.Usuario_id))
                Sql.Into("Cierre_id", New TValue(_Cols.Cierre_id))
                Sql.Into("Cierre_Estado", New TValue(_Cols.Cierre_Estado))
                Sql.Into("Bit_MacAddress", New TValue(_Cols.Bit_MacAddress))
                Sql.Into("Bit_IpAddress", New TValue(_Cols.Bit_IpAddress))
                Sql.Into("Bit_ComputerName", New TValue(_Cols.Bit_ComputerName))
                Sql.Into("Bit_Fecha", New TValue(_Cols.Bit_Fecha))
                If Sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "Insert")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Insert")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes back every row of Data's first table, by its Emp_id, Suc_id and Caja_id.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                ' Modify needs a prior List or ListKey to fill Data. With no table, Tables(0)
                ' throws and the method returns False. With an empty table, it updates nothing and
                ' returns True. Each row runs its own UPDATE, so a failure stops the loop with the
                ' earlier rows already written.
                For Each vFila As DataRow In _Data.Tables(0).Rows
                    ' The key values are copied into Col to build the WHERE clause, so after the
                    ' loop Col holds the last row's key.
                    _Cols.Emp_id = vFila("Emp_id")
                    _Cols.Suc_id = vFila("Suc_id")
                    _Cols.Caja_id = vFila("Caja_id")
                    Dim Sql As New TUpdate(_Transaccion.Conexion)
                    Sql.Table = "PV_Bitacora_OnLine"
                    For Each vColumna As DataColumn In _Data.Tables(0).Columns
                        ' Column names are compared in lower case, so the key columns are skipped
                        ' from the SET list whatever their casing. Every other column, Bit_Fecha
                        ' included, is written back as it is in Data.
                        Select Case vColumna.ColumnName.ToLower
                            Case "emp_id", "suc_id", "caja_id"
                            Case Else
                                Sql.SetValue(vColumna.ColumnName, New TValue(vFila(vColumna)))
                        End Select
                    Next
                    Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                    Sql.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                    If Not Sql.Execute Then
                        Save_Msg(Me, Sql.MSG_Error, "Modify")
                        _MsgError = Sql.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Modify")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Empties the log.</summary>
        Public Overrides Function Remove() As Boolean
            ' Passing three Nothings makes the overload add no WHERE condition, so the DELETE
            ' covers the whole table.
            Return Remove(Nothing, Nothing, Nothing)
        End Function

        ''' <summary>Deletes the row of one point of sale, or every row when no key is given.</summary>
        Private Overloads Function Remove(ByVal pEmp_id As Integer?, ByVal pSuc_id As Integer?, ByVal pCaja_id As Integer?) As Boolean
            Try
                Dim Sql As New TDelete(_Transaccion.Conexion)
                Sql.Table = "PV_Bitacora_OnLine"
                ' Only pEmp_id is tested. When it has a value, the other two must have one as
                ' well, or .Value throws; the exception is caught and the method returns False.
                If pEmp_id.HasValue Then
                    Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id.Value))
                    Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id.Value))
                    Sql.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_id.Value))
                End If
                If Sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "Remove")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Remove")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Loads Col by its Emp_id, Suc_id and Caja_id; False when there is no row.</summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)
                Sql.Selected(New TField("A", "*"))
                Sql.From(New TFrom("PV_Bitacora_OnLine", "A", True))
                Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                Sql.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                ' A row found is loaded into Col. No row leaves Col reset by Initialize, so the
                ' key the caller set is lost. A query error is logged and Col is left unchanged.
                If Sql.Open Then
                    If Sql.RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added, so Data holds only this result
                        ' and Record_Load reads its first row.
                        Clear()
                        _Data.Tables.Add(Sql.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        ' Finding no row is not logged through Save_Msg; only MsgError and Eof
                        ' report it.
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Sql.MSG_Error, "ListKey")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "ListKey")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Lists the rows of Param.Empresa, and of Param.Sucursal when it is not 0.</summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)
                Sql.Selected(New TField("A", "*"))
                Sql.From(New TFrom("PV_Bitacora_OnLine", "A", True))
                ' The company always filters the list, while the branch filter is optional.
                Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.Sucursal <> 0 Then
                    Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                End If
                If Sql.Open Then
                    ' An empty result still returns True, so callers must check Eof. List never
                    ' calls Record_Load, so Col keeps its previous values.
                    _Eof = (Sql.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    _MsgError = ""
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "List")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "List")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Record_Load reads only the first row of Data's first table, so at least one row must be
        ''' there. Text columns go through ToString, which turns a database null into an empty
        ''' string. The other columns are assigned as they come and need a value.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            With _Data.Tables(0).Rows(0)
                _Cols.Emp_id = .Item("Emp_id")
                _Cols.Suc_id = .Item("Suc_id")
                _Cols.Caja_id = .Item("Caja_id")
                _Cols.Usuario_id = .Item("Usuario_id")
                _Cols.Cierre_id = .Item("Cierre_id")
                _Cols.Cierre_Estado = .Item("Cierre_Estado").ToString
                _Cols.Bit_MacAddress = .Item("Bit_MacAddress").ToString
                _Cols.Bit_IpAddress = .Item("Bit_IpAddress").ToString
                _Cols.Bit_ComputerName = .Item("Bit_ComputerName").ToString
                _Cols.Bit_Fecha = .Item("Bit_Fecha")
            End With
        End Sub
    End Class
End Namespace
