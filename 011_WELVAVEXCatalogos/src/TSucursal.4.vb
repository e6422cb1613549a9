' Reads, inserts, updates and deletes branch rows of the Sucursal table for one company, using the
' query builders TQuery, TInsert and TUpdate on the connection held by _Transaction. The instance
' methods take their keys and values from _Cols, the current record, and ListKey fills _Cols,
' _Data and _Eof from the database. Each method logs failures through Save_Msg, stores the text in
' _MsgError and reports failure by its return value instead of throwing. Remove is the only method
' here that opens and commits transactions itself.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TSucursal
    Inherits TManagerTable


#Region "-- Variables --"

#End Region

#Region "-- Metodos --"

    ''' <summary>
    ''' Builds a lightweight Id/Name list of the branches of one company and chain. It returns an
    ''' empty list when the query finds no rows, and Nothing when the query fails or any exception
    ''' occurs, so callers must tell the two cases apart.
    ''' </summary>
    Public Function Lista_Todas_x_CadenaParam(ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Try
            Dim _Tabla As TQuery = New TQuery(_Transaccion.Conexion)
            Dim _Rows As List(Of TRegSucursal) = New List(Of TRegSucursal)
            With _Tabla
                .Selected(New TField("A", "Suc_Id", "Id"))
                .Selected(New TField("A", "Suc_Nombre", "Nombre"))
                .From(New TFrom("Sucursal", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                ' The Suc_Id > 0 filter leaves out any row whose id is zero or negative, so only
                ' positive ids reach the list.
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cadena))
                ' The active filter is added only when pParam.Activo is True. With Activo = False
                ' no Suc_Activo condition is applied, so active and inactive branches both come
                ' back, not only inactive ones.
                If pParam.Activo Then
                    .Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(pParam.Activo))
                End If
                ' Each data row is projected into a new TRegSucursal that carries only Suc_Id and
                ' Nombre, read through the "Id" and "Nombre" aliases given in Selected. Other
                ' properties keep their default values.
                If .Open() Then
                    _Rows = (From k In _Tabla.Data.Rows
                             Select New TRegSucursal With {.Suc_Id = k("Id"), .Nombre = k("Nombre")}).ToList
                Else
                    ' A failed Open is turned into an exception so that it reaches the Catch
                    ' below, which logs it and returns Nothing.
                    Throw New Exception(_Tabla.MSG_Error)
                End If
            End With
            Return _Rows
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Todas_x_CadenaParam")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the monitoring-control row for the current branch, keyed by _Cols.Emp_Id and
    ''' _Cols.Suc_Id. It uses the existing connection and opens no transaction, so it commits or
    ''' rolls back with whatever transaction the caller has open.
    ''' </summary>
    Public Function InsertControlMonitoreo() As Boolean
        Try
            Dim dtb As TInsert = New TInsert(Me._Transaccion.Conexion)
            With dtb
                .Table = "Exp_Control_Monitoreo"
                .Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                .Into("Suc_id", New TValue(Me._Cols.Suc_Id))
                ' New control rows always start with Monitoreo = 0.
                .Into("Monitoreo", New TValue(0))
                If .Execute Then
                    Return True
                End If
            End With
            ' This point is reached only when Execute returned False. The builder's own error text
            ' is logged and kept in _MsgError.
            Save_Msg(Me, dtb.MSG_Error, "InsertControlMonitoreo")
            Me._MsgError = dtb.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "InsertControlMonitoreo")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every editable column of the current record from _Cols back to the single Sucursal
    ''' row that matches its Emp_Id and Suc_Id. The key columns are used only in the Where clauses
    ''' and are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim dtb As TUpdate = New TUpdate(Me._Transaccion.Conexion)
            dtb.Table = "Sucursal"
            With dtb
                .SetValue("Cadena_Id", New TValue(Me._Cols.Cadena_Id))
                .SetValue("Calendario_Id", New TValue(Me._Cols.Calendario_Id))
                .SetValue("Zona_Id", New TValue(Me._Cols.Zona_Id))
                .SetValue("Nivel1_id", New TValue(Me._Cols.Nivel1_Id))
                .SetValue("Nivel2_id", New TValue(Me._Cols.Nivel2_Id))
                .SetValue("Nivel3_id", New TValue(Me._Cols.Nivel3_Id))
                .SetValue("Suc_Nombre", New TValue(Me._Cols.Nombre))
                .SetValue("Suc_Direccion", New TValue(Me._Cols.Direccion))
                .SetValue("Suc_Direccion_FE", New TValue(Me._Cols.Direccion_FE))
                .SetValue("Suc_Email", New TValue(Me._Cols.Email))
                .SetValue("Suc_Fax", New TValue(Me._Cols.Fax))
                .SetValue("Suc_Telefono", New TValue(Me._Cols.Telefono))
                .SetValue("Suc_Porcentaje_A", New TValue(Me._Cols.Porcentaje_A))
                .SetValue("Suc_Porcentaje_B", New TValue(Me._Cols.Porcentaje_B))
                .SetValue("Suc_Porcentaje_C", New TValue(Me._Cols.Porcentaje_C))
                .SetValue("Suc_Cedi", New TValue(Me._Cols.Cedi))
                .SetValue("Suc_administrador", New TValue(Me._Cols.administrador))
                .SetValue("Suc_Mts2", New TValue(Me._Cols.Mts2))
                .SetValue("Suc_Cantidad_Personal", New TValue(Me._Cols.Cantidad_Personal))
                .SetValue("Suc_Tipo", New TValue(Me._Cols.Tipo))
                .SetValue("Suc_Proforma", New TValue(Me._Cols.Proforma))
                .SetValue("Suc_Fec_Apertura", New TValue(Me._Cols.Fec_Apertura))
                ' The update timestamp comes from the local clock (Now) at save time, not from
                ' _Cols, so any value a caller put there is ignored.
                .SetValue("Suc_Fec_Actualizacion", New TValue(Now))
                .SetValue("Suc_Regimen_Nombre", New TValue(Me._Cols.Regimen_Nombre))
                .SetValue("Suc_Regimen_Telefono", New TValue(Me._Cols.Regimen_Telefono))
                .SetValue("Suc_Regimen_Fax", New TValue(Me._Cols.Regimen_Fax))
                .SetValue("Suc_Regimen_email", New TValue(Me._Cols.Regimen_email))
                .SetValue("Suc_Regimen_Cedula_Juridica", New TValue(Me._Cols.Regimen_Cedula_Juridica))
                .SetValue("Suc_Regimen_Razon_Social", New TValue(Me._Cols.Regimen_Razon_Social))
                .SetValue("Suc_Regimen_Direccion", New TValue(Me._Cols.Regimen_Direccion))
                .SetValue("Suc_GLN", New TValue(Me._Cols.GLN))
                .SetValue("Suc_Express_Reparto", New TValue(Me._Cols.Suc_Express_Reparto))
                .SetValue("Suc_Express_Factura_Domicilio", New TValue(Me._Cols.Suc_Express_Factura_Domicilio))
                .SetValue("TipoSucursal_Id", New TValue(Me._Cols.Tipo_Sucursal))
                .SetValue("Suc_Activo", New TValue(Me._Cols.Activo))
                .SetValue("Suc_Ecommerce", New TValue(Me._Cols.Suc_Ecommerce))
                .SetValue("Suc_Eco_Venta_Multiple_Suc", New TValue(Me._Cols.Eco_VentaMultiple_Suc))
                .SetValue("Suc_Eco_EntregaDomicilio", New TValue(Me._Cols.Eco_EntregaDomicilio))
                .SetValue("Suc_Eco_RecogerTienda", New TValue(Me._Cols.Eco_RecogerTienda))
                .SetValue("Suc_Eco_TipoMenu", New TValue(Me._Cols.Eco_TipoMenu))
                .SetValue("Suc_Eco_Etiqueta", New TValue(Me._Cols.Eco_Etiqueta))
                .SetValue("Suc_Horario", New TValue(Me._Cols.Horario))
                ' Both key conditions are required. Without Emp_Id, a Suc_Id repeated in another
                ' company would be updated too.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                If .Execute Then
                    Return True
                End If
            End With
            Save_Msg(Me, dtb.MSG_Error, "Modify")
            Me._MsgError = dtb.MSG_Error
            Return False

        Catch ex As Exception
            ' Unlike the non-exception path, this logs under ex.Source rather than the method
            ' name.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the branch and its dependent rows in one transaction, then saves the audit log in a
    ''' second one. The order matters: users, parameters, max/min, monitoring control, and the
    ''' branch row last. If any step returns False, an exception is raised with the current
    ''' _MsgError text, which skips the commit and leads to the rollback.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' The audit concept is set before the deletes, but it is only saved after the delete
            ' transaction commits.
            _Bitacora.Concepto = Me.GetType.Name

            If Not BorrarUsuariosAsociados() Then
                Throw New Exception(_MsgError)
            End If

            If Not BorrarParametrosAsociados() Then
                Throw New Exception(_MsgError)
            End If

            If Not BorrarMaxMinAsociados() Then
                Throw New Exception(_MsgError)
            End If

            If Not BorrarControlMonitoreo() Then
                Throw New Exception(_MsgError)
            End If

            If Not BorrarSucursal() Then
                Throw New Exception(_MsgError)
            End If

            ' Once this commit succeeds, the deletions are permanent. A later failure while saving
            ' the audit log rolls back only the second transaction and leaves the branch deleted,
            ' yet Remove still returns False.
            _Transaccion.Commit()

            _Transaccion.BeginTransaction()
            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' RollBack runs for a failure in either transaction, undoing whichever one is open at
            ' that moment.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one branch by _Cols.Emp_Id and _Cols.Suc_Id, together with its company name taken from
    ''' Empresa. It returns True and fills the record when a row is found. It returns False with "No
    ''' hay datos" and a reset _Cols when nothing matches, and False with the builder error when the
    ''' query fails.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim dtb As TQuery = New TQuery(_Transaccion.Conexion)
            With dtb
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("B", "Emp_Nombre"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "Calendario_Id"))
                .Selected(New TField("A", "Zona_Id"))
                .Selected(New TField("A", "Nivel1_id"))
                .Selected(New TField("A", "Nivel2_id"))
                .Selected(New TField("A", "Nivel3_id"))
                .Selected(New TField("A", "Suc_Nombre"))
                .Selected(New TField("A", "Suc_Direccion"))
                .Selected(New TField("A", "Suc_Direccion_FE"))
                .Selected(New TField("A", "Suc_Email"))
                .Selected(New TField("A", "Suc_Fax"))
                .Selected(New TField("A", "Suc_Telefono"))
                .Selected(New TField("A", "Suc_Porcentaje_A"))
                .Selected(New TField("A", "Suc_Porcentaje_B"))
                .Selected(New TField("A", "Suc_Porcentaje_C"))
                .Selected(New TField("A", "Suc_Cedi"))
                .Selected(New TField("A", "Suc_administrador"))
                .Selected(New TField("A", "Suc_Mts2"))
                .Selected(New TField("A", "Suc_Cantidad_Personal"))
                .Selected(New TField("A", "Suc_Tipo"))
                .Selected(New TField("A", "Suc_Proforma"))
                .Selected(New TField("A", "Suc_Fec_Apertura"))
                .Selected(New TField("A", "Suc_Regimen_Nombre"))
                .Selected(New TField("A", "Suc_Regimen_Telefono"))
                .Selected(New TField("A", "Suc_Regimen_Fax"))
                .Selected(New TField("A", "Suc_Regimen_email"))
                .Selected(New TField("A", "Suc_Regimen_Cedula_Juridica"))
                .Selected(New TField("A", "Suc_Regimen_Razon_Social"))
                .Selected(New TField("A", "Suc_Regimen_Direccion"))
                .Selected(New TField("A", "Suc_GLN"))
                .Selected(New TField("A", "Suc_Express_Reparto"))
                .Selected(New TField("A", "Suc_Express_Factura_Domicilio"))
                .Selected(New TField("A", "TipoSucursal_Id"))
                .Selected(New TField("A", "Suc_Activo"))
                .Selected(New TField("A", "Suc_Ecommerce"))
                .Selected(New TField("A", "Suc_Eco_Venta_Multiple_Suc"))
                .Selected(New TField("A", "Suc_Eco_EntregaDomicilio"))
                .Selected(New TField("A", "Suc_Eco_RecogerTienda"))
                .Selected(New TField("A", "Suc_Eco_TipoMenu"))
                .Selected(New TField("A", "Suc_Eco_Etiqueta"))
                .Selected(New TField("A", "Suc_Horario"))
                .From(New TFrom("Sucursal", "A", True))
                .From(New TFrom("Empresa", "B", True))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                ' This condition is the join between Empresa (B) and Sucursal (A). The two literal
                ' Emp_Id filters above pin both tables to the same company.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs before the result table is added to _Data. Record_Load and
                        ' CargarTitulos then work on that freshly added table.
                        Me.Clear()
                        Me._Data.Tables.Add(dtb.Data)
                        Me.Record_Load()
                        Me.CargarTitulos()
                        Return True
                    End If
                    ' When no row matches, _Eof is set and _Cols is reinitialized, so callers do
                    ' not see a stale record left from an earlier load.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
                ' This line is reached only when Open itself failed, as opposed to returning zero
                ' rows.
                Save_Msg(Me, dtb.MSG_Error, "ListKey")
                Me._MsgError = dtb.MSG_Error
                Return False
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
