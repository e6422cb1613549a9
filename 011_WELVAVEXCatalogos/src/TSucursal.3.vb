' Adds three branch operations to the branch table manager. The first builds a report query with
' the TQuery builder. It walks company → level 1 → level 2 → level 3 → branch, looks up chain,
' type, zone and future-price data, can restrict the result to one user's branches, and loads the
' rows into _Data. The second inserts a branch and then links it to a user and adds its monitoring
' control, all between BeginTransaction and Commit, with RollBack on any failure. The third lists
' one chain's branches using _Cols.Emp_Id, _Cols.Cadena_Id, _Todas and _TipoMov, which must be set
' before the call. Each method catches exceptions and reports them through _MsgError and Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Fills _Data with the company's branches and their level path, chain, type and zone. Activo
    ''' is non-zero only for branches with a Precio_Futuro_Det_Sucursal row whose PF_Id is 0. Returns False
    ''' and sets _MsgError on failure.
    ''' </summary>
    Function ObtenerSucursalesXNivel_PrecioFuturo(ByVal Param As ParamFilter, ByVal pEmp_Id As Integer) As Boolean
        Try
            Dim Qy As New TQuery(_Transaccion.Conexion)

            ' Each level join matches the parent's Emp_Id and every higher level id, so a level
            ' row attaches only under its own parent. The <> 0 tests drop level rows whose own id
            ' is 0.
            Dim Join1 As New TJoin(TTipoJoin.Left, "Nivel1", "B", True)
            With Join1
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End With
            Dim Join2 As New TJoin(TTipoJoin.Left, "Nivel2", "C", True)
            With Join2
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
                .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End With
            Dim Join3 As New TJoin(TTipoJoin.Left, "Nivel3", "D", True)
            With Join3
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
                .Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
                .Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End With
            ' A branch attaches to level 3 by all four keys, so it appears only under the full
            ' Nivel1/Nivel2/Nivel3 path it stores. The Suc_Id <> 0 filter further down removes
            ' left-join rows where no branch matched, because a NULL Suc_Id fails that comparison.
            Dim Join4 As New TJoin(TTipoJoin.Left, "Sucursal", "E", True)
            With Join4
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
                .Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
                .Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
            End With
            ' This join is always built but is added to the FROM list only when Param.Id is
            ' positive. It must follow Join4 because its conditions refer to alias E.
            Dim Join5 As New TJoin(TTipoJoin.Left, "Seg_Sucursal_x_Usuario", "F", True)
            With Join5
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            End With
            ' Chain, type and zone are looked up by the branch's own keys. Because these are left
            ' joins, a branch with no match still appears, with NULL ids and names in those
            ' columns.
            Dim Join6 As New TJoin(TTipoJoin.Left, "Cadena", "G", True)
            With Join6
                .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))
            End With
            Dim Join7 As New TJoin(TTipoJoin.Left, "Tipo_Sucursal", "H", True)
            With Join7
                .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))
            End With
            Dim Join8 As New TJoin(TTipoJoin.Left, "Zona", "I", True)
            With Join8
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))
            End With

            ' A branch with no PF_Id 0 row here is kept, and its Activo reads 0.
            Dim Join9 As New TJoin(TTipoJoin.Left, "Precio_Futuro_Det_Sucursal", "J", True)
            With Join9
                ' If several rows here match one branch, that branch is returned once per matching
                ' row.
                .Where(New TField("J", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("J", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
                .Where(New TField("J", "PF_Id"), OperadoresFiltros.Igual, New TValue(0))
            End With

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Emp_Nombre"))
            Qy.Selected(New TField("B", "Nivel1_Id"))
            Qy.Selected(New TField("B", "Nivel1_Nombre"))
            Qy.Selected(New TField("C", "Nivel2_Id"))
            Qy.Selected(New TField("C", "Nivel2_Nombre"))
            Qy.Selected(New TField("D", "Nivel3_Id"))
            Qy.Selected(New TField("D", "Nivel3_Nombre"))
            Qy.Selected(New TField("E", "Suc_Id"))
            Qy.Selected(New TField("E", "Suc_Nombre"))
            Qy.Selected(New TField("E", "Suc_CEDI"))
            Qy.Selected(New TField("G", "Cadena_Id"))
            Qy.Selected(New TField("G", "Cadena_Nombre"))
            Qy.Selected(New TField("H", "TipoSucursal_Id"))
            Qy.Selected(New TField("H", "TipoSucursal_Nombre"))
            Qy.Selected(New TField("I", "Zona_Id"))
            Qy.Selected(New TField("I", "Zona_Nombre"))

            ' Suc_Activo is the branch's own flag. The next line adds a second, separate column
            ' named Activo that comes from J.
            Qy.Selected(New TField("E", "Suc_Activo"))
            ' The text is passed as a raw field expression. Branch 12 with a matching J row yields
            ' Activo = 12, and a branch without one yields 0, so callers must test for non-zero
            ' rather than for 1.
            Qy.Selected(New TField("Isnull(J.Suc_Id,0) Activo"))

            ' The order of the From calls fixes the join order. Join9 and Join5 come after Join4
            ' because their conditions refer to E.
            Qy.From(New TFrom("Empresa", "A", True))
            Qy.From(Join1)
            Qy.From(Join2)
            Qy.From(Join3)
            Qy.From(Join4)
            Qy.From(Join9)
            If Param.Id > 0 Then
                Qy.From(Join5)
            End If
            Qy.From(Join6)
            Qy.From(Join7)
            Qy.From(Join8)
            ' Only the company passed in pEmp_Id is reported, whatever rows the joins would
            ' otherwise bring in.
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If Param.Id > 0 Then
                ' The user filter sits in the main WHERE rather than in the join. With Param.Id =
                ' 5, only branches that have a Seg_Sucursal_x_Usuario row for user 5 survive. With
                ' Param.Id of 0 or less, every branch of the company is returned.
                Qy.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Qy.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' Sorting by company, then each level name, then branch name returns rows in tree
            ' order, with the branches of one level-3 node together.
            Qy.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            Qy.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            Qy.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            Qy.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            Qy.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            If Qy.Open Then
                ' _Eof becomes True when nothing came back, for example a user with no assigned
                ' branches. The new table is then added to _Data as Detalle_Sucursales after
                ' Clear().
                _Eof = (Qy.RowCount <= 0)
                Clear()
                Qy.Data.TableName = "Detalle_Sucursales"
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return (True)
            Else
                ' When Open fails, nothing is added to _Data, so it keeps whatever it held before.
                ' The error is logged and copied to _MsgError without throwing.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ObtenerSucursalesXNivelReporte")
                _MsgError = Qy.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ObtenerSucursalesXNivelReporte")
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Writes a new Sucursal row from _Cols, then links it to a user and adds its monitoring
    ''' control. Any False result or exception rolls back and returns False with _MsgError set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' The id is taken before the INSERT and stored in _Cols.Suc_Id. It is the value
            ' written below and stays in _Cols afterwards, even after a rollback.
            _Cols.Suc_Id = CInt(Me.GetNext_Identity())

            Dim _Qy As New TInsert(_Transaccion.Conexion)
            _Qy.Table = "Sucursal"


            _Qy.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Qy.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Qy.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            _Qy.Into("Calendario_Id", New TValue(_Cols.Calendario_Id))
            _Qy.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            _Qy.Into("Nivel1_id", New TValue(_Cols.Nivel1_Id))
            _Qy.Into("Nivel2_id", New TValue(_Cols.Nivel2_Id))
            _Qy.Into("Nivel3_id", New TValue(_Cols.Nivel3_Id))
            _Qy.Into("Suc_Nombre", New TValue(_Cols.Nombre))
            _Qy.Into("Suc_Direccion", New TValue(_Cols.Direccion))
            _Qy.Into("Suc_Direccion_FE", New TValue(_Cols.Direccion_FE))
            _Qy.Into("Suc_Email", New TValue(_Cols.Email))
            _Qy.Into("Suc_Fax", New TValue(_Cols.Fax))
            _Qy.Into("Suc_Telefono", New TValue(_Cols.Telefono))
            _Qy.Into("Suc_Porcentaje_A", New TValue(_Cols.Porcentaje_A))
            _Qy.Into("Suc_Porcentaje_B", New TValue(_Cols.Porcentaje_B))
            _Qy.Into("Suc_Porcentaje_C", New TValue(_Cols.Porcentaje_C))
            _Qy.Into("Suc_Cedi", New TValue(_Cols.Cedi))
            _Qy.Into("Suc_administrador", New TValue(_Cols.administrador))
            _Qy.Into("Suc_Mts2", New TValue(_Cols.Mts2))
            _Qy.Into("Suc_Cantidad_Personal", New TValue(_Cols.Cantidad_Personal))
            _Qy.Into("Suc_Tipo", New TValue(_Cols.Tipo))
            _Qy.Into("Suc_Proforma", New TValue(_Cols.Proforma))
            _Qy.Into("Suc_Fec_Apertura", New TValue(_Cols.Fec_Apertura))
            ' The update timestamp comes from the local clock at insert time, not from _Cols.
            _Qy.Into("Suc_Fec_Actualizacion", New TValue(Now()))
            _Qy.Into("Suc_Regimen_Nombre", New TValue(_Cols.Regimen_Nombre))
            _Qy.Into("Suc_Regimen_Telefono", New TValue(_Cols.Regimen_Telefono))
            _Qy.Into("Suc_Regimen_Fax", New TValue(_Cols.Regimen_Fax))
            _Qy.Into("Suc_Regimen_email", New TValue(_Cols.Regimen_email))
            _Qy.Into("Suc_Regimen_Cedula_Juridica", New TValue(_Cols.Regimen_Cedula_Juridica))
            _Qy.Into("Suc_Regimen_Razon_Social", New TValue(_Cols.Regimen_Razon_Social))
            _Qy.Into("Suc_Regimen_Direccion", New TValue(_Cols.Regimen_Direccion))
            _Qy.Into("Suc_GLN", New TValue(_Cols.GLN))
            _Qy.Into("Suc_Express_Reparto", New TValue(_Cols.Suc_Express_Reparto))
            _Qy.Into("Suc_Express_Factura_Domicilio", New TValue(_Cols.Suc_Express_Factura_Domicilio))
            _Qy.Into("TipoSucursal_Id", New TValue(_Cols.Tipo_Sucursal))
            _Qy.Into("Suc_Activo", New TValue(_Cols.Activo))
            _Qy.Into("Suc_Ecommerce", New TValue(_Cols.Suc_Ecommerce))
            _Qy.Into("Suc_Eco_Venta_Multiple_Suc", New TValue(_Cols.Eco_VentaMultiple_Suc))
            _Qy.Into("Suc_Eco_EntregaDomicilio", New TValue(_Cols.Eco_EntregaDomicilio))
            _Qy.Into("Suc_Eco_RecogerTienda", New TValue(_Cols.Eco_RecogerTienda))
            _Qy.Into("Suc_Eco_TipoMenu", New TValue(_Cols.Eco_TipoMenu))
            _Qy.Into("Suc_Eco_Etiqueta", New TValue(_Cols.Eco_Etiqueta))
            _Qy.Into("Suc_Horario", New TValue(_Cols.Horario))
            ' Throwing sends every failed step to the single Catch, which is the one place that
            ' rolls back.
            If Not _Qy.Execute Then Throw New Exception(_Qy.MSG_Error)

            ' These helpers run after the branch row is written and report through _MsgError,
            ' which is appended to the exception text.
            If Not AsociarSucursalAUsuario() Then Throw New Exception(" Error al asociar sucursal a Usuario " & _MsgError)


            If Not InsertControlMonitoreo() Then Throw New Exception(" Error al ingresa control de Monitoreo. " & _MsgError)

            ' Commit is reached only when the INSERT and both follow-up steps succeeded.
            _Transaccion.Commit()
            Return (True)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' RollBack covers a failure at any step after BeginTransaction, including
            ' GetNext_Identity.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns TRegSucursal items with only Suc_Id, Nombre and Activo filled. On failure it returns
    ''' Nothing rather than an empty list, so callers can tell an error from no rows.
    ''' </summary>
    Function Lista_Todas_x_Cadena() As List(Of TRegSucursal)
        Try
            Dim Qy As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegSucursal)

            Qy.Selected(New TField("A", "Suc_Id", "Id"))
            Qy.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            Qy.Selected(New TField("A", "Suc_Activo", "Activo"))
            Qy.From(New TFrom("Sucursal", "A", True))

            ' With _Todas False, the movement table is added as a second FROM source and tied to A
            ' in the WHERE. This keeps only branches that have at least one
            ' Tipo_Mov_Sucursal_Bodega row.
            If (Not _Todas) Then Qy.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "B", True))

            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Todas Then
                ' In the all-branches case only Suc_Id 0 is excluded. The movement path has no
                ' such test.
                Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Else
                Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Qy.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                ' A _TipoMov of 0 means any movement type. For example, _TipoMov = 3 keeps only
                ' branches with a type 3 row.
                If _TipoMov <> 0 Then Qy.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_TipoMov))
            End If

            ' The chain filter applies in both modes, so _Cols.Cadena_Id must be set before the
            ' call.
            Qy.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            ' Grouping by every selected column collapses the duplicates the movement join
            ' creates. A branch with four matching rows comes back once.
            Qy.GroupBy("A", "Suc_Id")
            Qy.GroupBy("A", "Suc_Nombre")
            Qy.GroupBy("A", "Suc_Activo")


            Qy.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If Qy.Open Then
                ' Fields are read by the aliases set above and converted implicitly into
                ' TRegSucursal properties. A query with no rows yields an empty list.
                Lista = (From A In Qy.Data.Rows()
                         Select New TRegSucursal With {
                             .Suc_Id = A("Id"),
                             .Nombre = A("Nombre"),
                             .Activo = A("Activo")
                         }).ToList()

            Else
                ' Throwing here lets the Catch log the query error, set _MsgError and return
                ' Nothing.
                Throw New Exception(Qy.MSG_Error)
            End If

            Return (Lista)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
