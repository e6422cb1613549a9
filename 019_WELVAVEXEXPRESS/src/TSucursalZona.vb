' Reads and writes rows of the Exp_Sucursal_x_Zona table, each keyed by company, branch,
' call-center and zone ids, through the connection of the inherited transaction. Insert, Modify,
' Remove and ListKey act on the single row named by the four key values in _Cols, and ListKey
' copies the row it finds back into _Cols through Record_Load. List and
' ObtenerListaSucursalesXZona put their whole result into the inherited _Data and reset _Cols,
' while Obtener_Sucursales_CallCenter returns its rows as a list. SalvarListaSucursalesXZona
' rewrites a zone's branches by deleting them and inserting the rows of a DataTable. Failures are
' logged through Save_Msg and reported by a False or Nothing result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TSucursalZona
    Inherits TManagerTable
    ''' <summary>
    ''' The current record. Callers fill its keys before the key-based methods; ListKey overwrites
    ''' it, and the list methods reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegSucursalZona

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the instance is allowed; every later call reads whatever instance is held at that
    ''' moment.
    ''' </summary>
    Public Property Col As TRegSucursalZona
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSucursalZona)
            _Cols = value
        End Set
    End Property


#Region "Acciones"
    ''' <summary>
    ''' Writes all four keys plus the order from _Cols. It returns True only when Execute succeeds;
    ''' otherwise the statement's message goes to _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Exp_Sucursal_x_Zona"
            Ins.Into("Emp_id", New TValue(_Cols.Emp_id))
            Ins.Into("Suc_id", New TValue(_Cols.Suc_id))
            Ins.Into("CC_Id", New TValue(_Cols.CC_Id))
            Ins.Into("Zona_id", New TValue(_Cols.Zona_id))
            Ins.Into("Suc_Zona_Orden", New TValue(_Cols.Zona_Orden))
            ' The update time comes from the local clock of the machine running this code, not
            ' from the database.
            Ins.Into("Suc_Zona_Fec_Actualizacion", New TValue(Now))
            If Ins.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key columns only filter, so Modify cannot move a branch to another zone; that takes
    ''' Remove followed by Insert with the new keys.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Exp_Sucursal_x_Zona"
            ' The four key columns pick the row. The order and the update time are written.
            Upd.SetValue("Suc_Zona_Orden", New TValue(_Cols.Zona_Orden))
            Upd.SetValue("Suc_Zona_Fec_Actualizacion", New TValue(Now))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Upd.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Upd.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If Upd.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Update")
                _MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the row named by the four key values in _Cols; _Cols itself is left as it was.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Exp_Sucursal_x_Zona"
            Del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Del.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Del.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Del.Where(New TField("Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If Del.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Del.MSG_Error, "Remove")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True only when at least one row matches. An empty result sets _Eof, stores the "No
    ''' hay datos" message and resets _Cols. A failed Open leaves _Eof unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Suc_id"))
            Q.Selected(New TField("A", "CC_Id"))
            Q.Selected(New TField("A", "Zona_id"))
            Q.Selected(New TField("A", "Suc_Zona_Orden"))
            Q.Selected(New TField("A", "Suc_Zona_Fec_Actualizacion"))

            Q.From(New TFrom("Exp_Sucursal_x_Zona", "A", True))
            Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Q.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_id))
            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the new result table index 0, which is the table
                    ' Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "Metodos Generador"
    ''' <summary>
    ''' Filters by company, branch and call center but not by zone, so the result lists the zones
    ''' the branch belongs to. It selects only three columns, so Record_Load could not read this
    ''' table.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Suc_id"))
            Q.Selected(New TField("A", "CC_Id"))
            Q.Selected(New TField("A", "Zona_id"))

            Q.From(New TFrom("Exp_Sucursal_x_Zona", "A", True))
            Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            If Q.Open Then
                ' An empty result still returns True; callers tell it apart from a full one
                ' through _Eof.
                _Eof = (Q.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos Alo "
    ''' <summary>
    ''' Replaces every row of one company, call center and zone with the rows of pDt. Example: if
    ''' zone 3 holds branches 10 and 11 and pDt holds branches 11 and 12, the delete removes both
    ''' rows and the loop inserts 11 and 12. Each row of pDt must have Emp_Id, CC_Id, Zona_Id,
    ''' Suc_id and Suc_Zona_Orden columns.
    ''' </summary>
    Public Function SalvarListaSucursalesXZona(ByVal pDt As DataTable, ByVal pEmpId As Integer, ByVal pCallCenterId As Integer, ByVal pZonaId As Integer) As Boolean
        Try
            ' The inserts run through a second instance on the same connection, so this object's
            ' own _Cols is not touched.
            Dim DirSalvar As New TSucursalZona(_Transaccion.Conexion)
            Dim fila As DataRow
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Exp_Sucursal_x_Zona"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            Del.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Del.Where(New TField("Zona_Id"), OperadoresFiltros.Igual, New TValue(pZonaId))
            If Del.Execute Then
                ' One record serves every row; each pass overwrites all five fields before Insert
                ' reads them.
                DirSalvar.Col = New TRegSucursalZona
                For Each fila In pDt.Rows
                    DirSalvar.Col.Emp_id = CType(fila("Emp_Id"), Integer)
                    DirSalvar.Col.CC_Id = CType(fila("CC_Id"), Integer)
                    DirSalvar.Col.Zona_id = CType(fila("Zona_Id"), Integer)
                    DirSalvar.Col.Suc_id = CType(fila("Suc_id"), Integer)
                    DirSalvar.Col.Zona_Orden = CType(fila("Suc_Zona_Orden"), Long)

                    ' The first failed insert stops the loop and returns False, so later rows of
                    ' pDt are not inserted; the delete and earlier inserts have already run.
                    If Not DirSalvar.Insert() Then
                        _MsgError = DirSalvar._MsgError
                        Return False
                    End If
                Next
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Del.MSG_Error, "SalvarListaSucursalesXZona")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Here the exception's Source, rather than the method name, is passed to Save_Msg as
            ' the place of the error.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the branch ids and names of one zone in the order stored in Suc_Zona_Orden, by
    ''' matching Sucursal rows to zone rows.
    ''' </summary>
    Public Function ObtenerListaSucursalesXZona(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Suc_id"))
            Q.Selected(New TField("A", "Suc_Nombre"))
            Q.Selected(New TField("B", "Suc_Zona_Orden"))

            Q.From(New TFrom("Sucursal", "A", True))
            Q.From(New TFrom("Exp_Sucursal_x_Zona", "B", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("B", "Zona_id"), OperadoresFiltros.Igual, New TValue(Param.Exp_Zona))
            Q.Where(New TField("B", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            ' These two conditions compare columns, not values, and act as the join between the
            ' two FROM tables on company and branch.
            Q.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Q.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            Q.OrdenBy(New TField("B", "Suc_Zona_Orden"), TipoOrden.Ascendente)
            ' As in List, an empty result returns True with _Eof set.
            If Q.Open Then
                _Eof = (Q.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the active branches linked to any zone of a call center, sorted by name. The result
    ''' is an empty list when nothing matches and Nothing when the query fails.
    ''' </summary>
    Public Function Obtener_Sucursales_CallCenter(ByVal Param As ParamFilter) As List(Of TRegSucursalZona)
        Dim lSucursales_Activas As New List(Of TRegSucursalZona)
        Try
            Dim jSucursal As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Sucursal", "S", True)
            jSucursal.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            jSucursal.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            ' Because the active flag sits in the left join's condition, an inactive branch still
            ' yields a row, but with null S columns. Example: branch 5 with Suc_Activo = 0 gives a
            ' row whose Suc_Id is null.
            jSucursal.Where(New TField("S", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

            Dim oq As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' A branch linked to several zones of the call center has one row per zone; Distinct
            ' reduces these to one row per branch.
            oq.Distinct = True
            oq.Selected(New TField("S", "Suc_Id"))
            oq.Selected(New TField("S", "Suc_Nombre"))
            oq.Selected(New TField("S", "Cadena_Id"))
            oq.From(New TFrom("Exp_Sucursal_x_Zona", "A", True))
            oq.From(jSucursal)
            oq.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oq.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            oq.OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            If oq.Open Then
                If oq.RowCount > 0 Then
                    For Each fila As DataRow In oq.Data.Rows
                        ' Drops the null rows produced by the left join, so inactive branches and
                        ' zone rows with no matching Sucursal row are left out.
                        If Not IsDBNull(fila("Suc_Id")) Then
                            lSucursales_Activas.Add(New TRegSucursalZona With {.Suc_id = fila("Suc_Id"), .Suc_Nombre = fila("Suc_Nombre"), .Cadena = fila("Cadena_Id")})
                        End If
                    Next
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oq.MSG_Error, "List")
                _MsgError = oq.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return lSucursales_Activas
    End Function
#End Region

#Region "Implementacion de los override"
    ''' <summary>
    ''' Reads the first row of the first table in _Data. It needs all six columns that ListKey
    ''' selects, so it fits only results shaped like that query.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Zona_id = .Item("Zona_id")
            _Cols.Zona_Orden = .Item("Suc_Zona_Orden")
            _Cols.Zona_Fec_Actualizacion = .Item("Suc_Zona_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' The table's key is made entirely of ids supplied by the caller, so no generated value is
    ''' needed; this override returns the constant 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region
End Class
