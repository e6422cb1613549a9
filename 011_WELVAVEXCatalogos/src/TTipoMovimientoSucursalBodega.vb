' Maintains the Tipo_Mov_Sucursal_Bodega table, where each row ties a movement type to a branch
' and a warehouse of a company, and answers lookups of branches and warehouses for a type. The
' single-statement methods build their SQL through the TInsert, TUpdate, TDelete and TQuery
' builders on the inherited transaction's connection, and read or write the current record held in
' _Cols. ListKey, List and the three Obtener methods replace the inherited _Data set with their
' result and set _Eof; only ListKey copies a row into _Cols, while the others reset it. Failures
' are logged with Save_Msg and left in _MsgError, and methods return False or Nothing instead of
' throwing, except GetNext_Identity. The two batch methods run a second instance over a caller's
' list and stop at the first failed row.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTipoMovimientoSucursalBodega
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Insert, Modify, Remove, ListKey and GetNext_Identity take their keys and
    ''' values from it; ListKey fills it from the first row found, and List and the Obtener methods
    ''' reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegTipoMovimientoSucursalBodega
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col stores the caller's register object itself, so a later ListKey writes the loaded
    ''' values into that same object through Record_Load.
    ''' </summary>
    Public Property Col() As TRegTipoMovimientoSucursalBodega
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoMovimientoSucursalBodega)
            _Cols = value
        End Set
    End Property
    Public Property ArticuloAtrDetalle As Object
    ''' <summary>
    ''' Adds one link row from _Cols, stamping the update date with the application machine's clock.
    ''' Tipo_Id is written as given; this method does not call GetNext_Identity. A failed Execute
    ''' and an exception both end in Save_Msg, _MsgError and a False result, so callers must check
    ''' the return value and read _MsgError for the reason.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Tipo_Mov_Sucursal_Bodega"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Ins.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            Ins.Into("Tipo_Movimiento_Fec_Actualizacion", New TValue(Now))
            Ins.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            If Ins.Execute() Then
                Return True
            End If
            ' When the builder reports the failure the tag passed to Save_Msg names the operation;
            ' in the Catch branch the exception's Source is passed instead.
            Save_Msg(Me, Ins.MSG_Error, "Insert")
            _MsgError = Ins.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the row whose four key columns match _Cols. Because Tipo_Id, Suc_Id and Bodega_Id
    ''' are set to the same values the WHERE clause matches on, only
    ''' Tipo_Movimiento_Fec_Actualizacion and Usuario_Id change in effect, and Emp_Id is never set.
    ''' Moving a link to another type, branch or warehouse therefore takes Remove followed by
    ''' Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Tipo_Mov_Sucursal_Bodega"
            Upd.SetValue("Tipo_Id", New TValue(_Cols.Tipo_Id))
            Upd.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            Upd.SetValue("Bodega_Id", New TValue(_Cols.Bodega_Id))
            Upd.SetValue("Tipo_Movimiento_Fec_Actualizacion", New TValue(Now))
            Upd.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The four columns together identify a link; leaving any of them out would let the
            ' statement reach every link that shares the remaining values.
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Upd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If Upd.Execute() Then Return True
            Save_Msg(Me, Upd.MSG_Error, "Modify")
            _MsgError = Upd.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single link identified by the four key values in _Cols, with the same
    ''' False-and-_MsgError reporting as Insert.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Tipo_Mov_Sucursal_Bodega"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If Del.Execute() Then
                Return True
            End If
            Save_Msg(Me, Del.MSG_Error, "Remove")
            _MsgError = Del.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one link by its full key. On a hit it adds the result table to _Data and lets
    ''' Record_Load copy row 0 into _Cols. An opened query with no rows also returns False, but sets
    ''' _Eof True, the message "No hay datos" and a cleared _Cols, while a query error leaves _Eof
    ''' as it was; callers must look at _Eof to tell a missing row from an error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Tipo_Id"))
            Sel.Selected(New TField("A", "Suc_Id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Usuario_Id"))
            Sel.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            Sel.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sel.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so this sequence relies on Clear
                    ' leaving _Data without earlier tables before the new result is added.
                    Clear()
                    _Data.Tables.Add(Sel.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, Sel.MSG_Error, "ListKey")
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the links of Param.Empresa. TipoFiltro Codigo narrows the list to Tipo_Id = Param.Id, and
    ''' any other value returns every movement type of the company. Rows are ordered by branch, then
    ''' warehouse.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        ' Unlike ListKey, an empty result still returns True; _Eof tells whether any row came
        ' back, and the rows stay in _Data instead of being copied to _Cols.
        Try
            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Tipo_Id"))
            Sel.Selected(New TField("A", "Suc_id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.Selected(New TField("A", "Usuario_Id"))
            Sel.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "A", True))
            ' Emp_Id is not among the selected columns, so rows in _Data carry no company column;
            ' the company is the one Param.Empresa named.
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Codigo Then
                Sel.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sel.OrdenBy(New TField("A", "Suc_id"))
            Sel.OrdenBy(New TField("A", "Bodega_Id"))
            If Sel.Open Then
                ' Example: a company with no links for the requested type gives RowCount 0, so
                ' _Eof becomes True while the method still returns True.
                _Eof = (Sel.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                ' _Cols is reset because the listed rows are not loaded into it; a following
                ' Modify or Remove needs Col set again first.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Sel.MSG_Error, "List")
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same filter as List but returns new registers instead of filling _Data, leaving
    ''' _Data, _Eof and _Cols untouched. Only Tipo_Id, Suc_Id and Bodega_Id are assigned in each
    ''' register; Emp_Id and Usuario_Id stay as the register's constructor leaves them. An empty
    ''' result gives an empty list while any failure gives Nothing, so callers must test for Nothing
    ''' before iterating.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegTipoMovimientoSucursalBodega)
        Try
            Dim Sel As New TQuery(_Transaccion.Conexion)
            Dim ListaReg As New List(Of TRegTipoMovimientoSucursalBodega)
            Sel.Selected(New TField("A", "Tipo_Id"))
            Sel.Selected(New TField("A", "Suc_id"))
            Sel.Selected(New TField("A", "Bodega_Id"))
            Sel.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Codigo Then
                Sel.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sel.OrdenBy(New TField("A", "Suc_id"))
            Sel.OrdenBy(New TField("A", "Bodega_Id"))
            If Sel.Open Then
                ' ToList runs the query expression at once, so an error while reading any row is
                ' raised inside this Try and ends in Nothing instead of reaching the caller later
                ' during enumeration.
                ListaReg = (From A In Sel.Data.Rows
                            Select New TRegTipoMovimientoSucursalBodega With {.Tipo_Id = A("Tipo_Id"), .Suc_Id = A("Suc_id"), .Bodega_Id = A("Bodega_Id")}).ToList
            Else
                ' Throwing sends an Open failure through the same Catch as any other exception, so
                ' it is logged and also yields Nothing.
                Throw New Exception(Sel.MSG_Error)
            End If
            Return ListaReg
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the warehouses that have a link row for movement type Param.TipoDoc, limited to
    ''' company Param.Empresa and to branches tied to user Param.Usuario, each row carrying the
    ''' company, three hierarchy levels, chain, branch type and zone of its branch. The result
    ''' replaces _Data and sets _Eof; True means the query ran, even with no rows.
    ''' </summary>
    Public Function ObtenerSucursalesAsociadas(ByVal Param As ParamFilter) As Boolean
        Try
            ' Here the link table is aliased J and joined INNER to Bodega K on company, branch and
            ' warehouse, with the type condition inside the join, so warehouses without a link for
            ' Param.TipoDoc drop out. ObtenerSucursales and ObtenerBodegas swap these two aliases.
            Dim Seq As New TJoin(TTipoJoin.Inner, "Tipo_Mov_Sucursal_Bodega", "J", True)
            Seq.Where(New TField("K", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Seq.Where(New TField("K", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))
            Seq.Where(New TField("K", "Bodega_Id"), OperadoresFiltros.Igual, New TField("J", "Bodega_Id"))
            Seq.Where(New TField("J", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))

            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Emp_Nombre"))
            Sel.Selected(New TField("B", "Nivel1_Id"))
            Sel.Selected(New TField("B", "Nivel1_Nombre"))
            Sel.Selected(New TField("C", "Nivel2_Id"))
            Sel.Selected(New TField("C", "Nivel2_Nombre"))
            Sel.Selected(New TField("D", "Nivel3_Id"))
            Sel.Selected(New TField("D", "Nivel3_Nombre"))
            Sel.Selected(New TField("E", "Suc_Id"))
            Sel.Selected(New TField("E", "Suc_Nombre"))
            Sel.Selected(New TField("E", "Suc_CEDI"))
            Sel.Selected(New TField("G", "Cadena_Id"))
            Sel.Selected(New TField("G", "Cadena_Nombre"))
            Sel.Selected(New TField("H", "TipoSucursal_Id"))
            Sel.Selected(New TField("H", "TipoSucursal_Nombre"))
            Sel.Selected(New TField("I", "Zona_Id"))
            Sel.Selected(New TField("I", "Zona_Nombre"))
            Sel.Selected(New TField("E", "Suc_Activo"))
            Sel.Selected(New TField("K", "Bodega_Id"))
            Sel.Selected(New TField("K", "Bodega_Nombre"))

            ' The tables are listed in FROM and tied together by equality conditions in the WHERE
            ' clauses below; Seq is added after Bodega K, the table its conditions refer to.
            Sel.From(New TFrom("Empresa", "A", True))
            Sel.From(New TFrom("Nivel1", "B", True))
            Sel.From(New TFrom("Nivel2", "C", True))
            Sel.From(New TFrom("Nivel3", "D", True))
            Sel.From(New TFrom("Sucursal", "E", True))
            Sel.From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))
            Sel.From(New TFrom("Cadena", "G", True))
            Sel.From(New TFrom("Tipo_Sucursal", "H", True))
            Sel.From(New TFrom("Zona", "I", True))
            Sel.From(New TFrom("Bodega", "K", True))
            Sel.From(Seq)

            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Filtering F on Param.Usuario and tying F's company and branch to E keeps only
            ' branches that have a row for that user in Seg_Sucursal_x_Usuario.
            Sel.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))

            Sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Each level is joined to its parent by company and parent ids, and rows whose own id
            ' is 0 are excluded at every step: Nivel1, Nivel2, Nivel3 and the branch.
            Sel.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sel.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            Sel.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sel.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            Sel.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            Sel.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sel.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            Sel.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            Sel.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            Sel.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            ' Chain, branch type and zone are plain lookups on the branch; because they are inner
            ' conditions, a branch without a matching row in any of them is dropped.
            Sel.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

            Sel.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))

            Sel.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))

            Sel.Where(New TField("K", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            Sel.Where(New TField("K", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_id"))

            ' Param.Activo False restricts the list to active branches; True adds no condition, so
            ' inactive branches are returned too.
            If Param.Activo = False Then Sel.Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(True))

            If Param.Nombre <> "" Then
                ' The warehouse-name filter through the Parecido operator is added only when
                ' Param.Nombre is not empty.
                Sel.Where(New TField("K", "Bodega_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Param.Id <> 0 Then
                ' A non-zero Param.Id is converted to text and compared to Bodega_Id with the same
                ' Parecido operator instead of Igual; 0 means no warehouse-id filter.
                Sel.Where(New TField("K", "Bodega_Id"), OperadoresFiltros.Parecido, New TConjunto(CStr(Param.Id)))
            End If
            ' The not-null test on J.Emp_Id requires that a link row was matched for the
            ' warehouse.
            Sel.Where(New TField("J", "Emp_Id"), OperadoresFiltros.No_Es_Nulo, New TValue("NULL"))

            ' Sorting stops at branch name, so the order of warehouses within one branch is left
            ' to the database.
            Sel.OrdenBy(New TField("A", "Emp_Nombre"))
            Sel.OrdenBy(New TField("B", "Nivel1_Nombre"))
            Sel.OrdenBy(New TField("C", "Nivel2_Nombre"))
            Sel.OrdenBy(New TField("D", "Nivel3_Nombre"))
            Sel.OrdenBy(New TField("E", "Suc_Nombre"))


            If Sel.Open Then
                _Eof = (Sel.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            ' Failures here are logged under the tag ObtenerSucursalesXNivel, the same tag
            ' ObtenerSucursales and ObtenerBodegas use, which is the name to search for in the
            ' logs.
            Save_Msg(Me, Sel.MSG_Error, "ObtenerSucursalesXNivel")
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every warehouse of the branches tied to user Param.Usuario in company Param.Empresa,
    ''' with the same hierarchy and lookup columns as ObtenerSucursalesAsociadas. Here Bodega is J
    ''' and the link table is K, left-joined with the Param.TipoDoc test inside the join, so
    ''' warehouses without a link for that type are still returned. No column of K is selected, so
    ''' the rows do not show whether a warehouse is linked.
    ''' </summary>
    Public Function ObtenerSucursales(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Seq As New TJoin(TTipoJoin.Left, "Tipo_Mov_Sucursal_Bodega", "K", True)
            Seq.Where(New TField("K", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Seq.Where(New TField("K", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))
            Seq.Where(New TField("K", "Bodega_Id"), OperadoresFiltros.Igual, New TField("J", "Bodega_Id"))
            ' Keeping the type test in the left join instead of the WHERE clause is what keeps
            ' unlinked warehouses in the result; placed in WHERE it would drop them as the inner
            ' join of ObtenerSucursalesAsociadas does.
            Seq.Where(New TField("K", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))

            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Emp_Nombre"))
            Sel.Selected(New TField("B", "Nivel1_Id"))
            Sel.Selected(New TField("B", "Nivel1_Nombre"))
            Sel.Selected(New TField("C", "Nivel2_Id"))
            Sel.Selected(New TField("C", "Nivel2_Nombre"))
            Sel.Selected(New TField("D", "Nivel3_Id"))
            Sel.Selected(New TField("D", "Nivel3_Nombre"))
            Sel.Selected(New TField("E", "Suc_Id"))
            Sel.Selected(New TField("E", "Suc_Nombre"))
            Sel.Selected(New TField("E", "Suc_CEDI"))
            Sel.Selected(New TField("G", "Cadena_Id"))
            Sel.Selected(New TField("G", "Cadena_Nombre"))
            Sel.Selected(New TField("H", "TipoSucursal_Id"))
            Sel.Selected(New TField("H", "TipoSucursal_Nombre"))
            Sel.Selected(New TField("I", "Zona_Id"))
            Sel.Selected(New TField("I", "Zona_Nombre"))
            Sel.Selected(New TField("E", "Suc_Activo"))
            Sel.Selected(New TField("J", "Bodega_Id"))
            Sel.Selected(New TField("J", "Bodega_Nombre"))

            Sel.From(New TFrom("Empresa", "A", True))
            Sel.From(New TFrom("Nivel1", "B", True))
            Sel.From(New TFrom("Nivel2", "C", True))
            Sel.From(New TFrom("Nivel3", "D", True))
            Sel.From(New TFrom("Sucursal", "E", True))
            Sel.From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))
            Sel.From(New TFrom("Cadena", "G", True))
            Sel.From(New TFrom("Tipo_Sucursal", "H", True))
            Sel.From(New TFrom("Zona", "I", True))
            Sel.From(New TFrom("Bodega", "J", True))
            Sel.From(Seq)

            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sel.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))

            Sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sel.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sel.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            Sel.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sel.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            Sel.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            Sel.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sel.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            Sel.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            Sel.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            Sel.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            Sel.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

            Sel.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))

            Sel.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))

            ' These two conditions tie warehouse J to branch E; unlike ObtenerSucursalesAsociadas
            ' there is no name or id filter on the warehouse and no not-null test on the link.
            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))

            If Param.Activo = False Then Sel.Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(True))


            Sel.OrdenBy(New TField("A", "Emp_Nombre"))
            Sel.OrdenBy(New TField("B", "Nivel1_Nombre"))
            Sel.OrdenBy(New TField("C", "Nivel2_Nombre"))
            Sel.OrdenBy(New TField("D", "Nivel3_Nombre"))
            Sel.OrdenBy(New TField("E", "Suc_Nombre"))

            ' As in the other query methods, True means the query opened and _Eof reports whether
            ' it returned rows.
            If Sel.Open Then
                _Eof = (Sel.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Sel.MSG_Error, "ObtenerSucursalesXNivel")
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same query as ObtenerSucursales, clause for clause, and leaves the same state:
    ''' _Data replaced, _Eof set, _Cols reset. The result therefore lists every warehouse of the
    ''' user's branches whether or not it is linked to Param.TipoDoc.
    ''' </summary>
    Public Function ObtenerBodegas(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Seq As New TJoin(TTipoJoin.Left, "Tipo_Mov_Sucursal_Bodega", "K", True)
            Seq.Where(New TField("K", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Seq.Where(New TField("K", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))
            Seq.Where(New TField("K", "Bodega_Id"), OperadoresFiltros.Igual, New TField("J", "Bodega_Id"))
            Seq.Where(New TField("K", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))

            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Emp_Nombre"))
            Sel.Selected(New TField("B", "Nivel1_Id"))
            Sel.Selected(New TField("B", "Nivel1_Nombre"))
            Sel.Selected(New TField("C", "Nivel2_Id"))
            Sel.Selected(New TField("C", "Nivel2_Nombre"))
            Sel.Selected(New TField("D", "Nivel3_Id"))
            Sel.Selected(New TField("D", "Nivel3_Nombre"))
            Sel.Selected(New TField("E", "Suc_Id"))
            Sel.Selected(New TField("E", "Suc_Nombre"))
            Sel.Selected(New TField("E", "Suc_CEDI"))
            Sel.Selected(New TField("G", "Cadena_Id"))
            Sel.Selected(New TField("G", "Cadena_Nombre"))
            Sel.Selected(New TField("H", "TipoSucursal_Id"))
            Sel.Selected(New TField("H", "TipoSucursal_Nombre"))
            Sel.Selected(New TField("I", "Zona_Id"))
            Sel.Selected(New TField("I", "Zona_Nombre"))
            Sel.Selected(New TField("E", "Suc_Activo"))
            Sel.Selected(New TField("J", "Bodega_Id"))
            Sel.Selected(New TField("J", "Bodega_Nombre"))

            Sel.From(New TFrom("Empresa", "A", True))
            Sel.From(New TFrom("Nivel1", "B", True))
            Sel.From(New TFrom("Nivel2", "C", True))
            Sel.From(New TFrom("Nivel3", "D", True))
            Sel.From(New TFrom("Sucursal", "E", True))
            Sel.From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))
            Sel.From(New TFrom("Cadena", "G", True))
            Sel.From(New TFrom("Tipo_Sucursal", "H", True))
            Sel.From(New TFrom("Zona", "I", True))
            Sel.From(New TFrom("Bodega", "J", True))
            Sel.From(Seq)

            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sel.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))

            Sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sel.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sel.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            Sel.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sel.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            Sel.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            Sel.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sel.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            Sel.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            Sel.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            Sel.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            Sel.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

            Sel.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))

            Sel.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sel.Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))

            Sel.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))

            If Param.Activo = False Then Sel.Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(True))


            Sel.OrdenBy(New TField("A", "Emp_Nombre"))
            Sel.OrdenBy(New TField("B", "Nivel1_Nombre"))
            Sel.OrdenBy(New TField("C", "Nivel2_Nombre"))
            Sel.OrdenBy(New TField("D", "Nivel3_Nombre"))
            Sel.OrdenBy(New TField("E", "Suc_Nombre"))

            If Sel.Open Then
                _Eof = (Sel.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Sel.MSG_Error, "ObtenerSucursalesXNivel")
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts each register of pbodegasLista in list order through a second instance on this
    ''' object's connection, so this object's _Cols and _Data are not disturbed. The first failed
    ''' Insert throws with that row's message, which stops the loop and returns False; rows already
    ''' inserted are not undone here. An empty list returns True without touching the database.
    ''' </summary>
    Public Function Sucursales_Asoc_Insertar(ByVal pParam As ParamFilter, ByVal pbodegasLista As List(Of TRegTipoMovimientoSucursalBodega)) As Boolean
        Try
            Dim SucursalesAsoc As New TTipoMovimientoSucursalBodega(_Transaccion.Conexion)

            For Each ob As TRegTipoMovimientoSucursalBodega In pbodegasLista
                ' Each register is handed over by reference and its own Emp_Id, Tipo_Id, Suc_Id,
                ' Bodega_Id and Usuario_Id are written as they stand; nothing here fills them in.
                SucursalesAsoc.Col = ob
                If Not SucursalesAsoc.Insert Then Throw New Exception(SucursalesAsoc._MsgError)
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes each register of pbodegasLista by its four key values, stopping like
    ''' Sucursales_Asoc_Insertar at the first failure: earlier deletions stay, the rest are not
    ''' attempted, and False is returned with the message in _MsgError.
    ''' </summary>
    Public Function Sucursales_Asoc_Remover(ByVal pParam As ParamFilter, ByVal pbodegasLista As List(Of TRegTipoMovimientoSucursalBodega)) As Boolean
        Try
            Dim SucursalesAsoc As New TTipoMovimientoSucursalBodega(_Transaccion.Conexion)

            For Each ob As TRegTipoMovimientoSucursalBodega In pbodegasLista
                SucursalesAsoc.Col = ob
                If Not SucursalesAsoc.Remove Then Throw New Exception(SucursalesAsoc._MsgError)
            Next
            Return True
        Catch ex As Exception
            ' Failures from this removal loop are logged under the tag Insert, the same tag the
            ' insert loop uses.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of Tables(0) into _Cols after resetting it, so it may only run when that table
    ''' has at least one row, as ListKey checks through RowCount. Suc_id is read in a different case
    ''' from the Suc_Id that ListKey selects; DataTable column lookup falls back to a
    ''' case-insensitive match, so the column is still found.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            _Cols.Suc_Id = .Item("Suc_id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
        End With
    End Sub
    ''' <summary>
    ''' Proposes the next Tipo_Id for the company in _Cols.Emp_Id as the highest existing Tipo_Id
    ''' plus 1. Example: links with Tipo_Id 2, 2 and 5 give 6; a company with no links makes MAX
    ''' return NULL, and the method returns 1. Unlike the other methods it has no Catch, so an Open
    ''' failure reaches the caller as an exception carrying the builder's message.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sel As New TQuery(_Transaccion.Conexion)
        Sel.Selected(New TMax(New TField("A", "Tipo_Id"), "Maximo"))
        Sel.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "A", True))
        Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Sel.Open Then
            ' An aggregate without GROUP BY returns exactly one row even when no row matches, so
            ' Rows(0) always exists here and the empty case shows up as DBNull.
            If IsDBNull(Sel.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sel.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        Throw New Exception(Sel.MSG_Error)
    End Function
End Class
