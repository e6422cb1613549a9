' Runs catalog queries against the Sucursal table through the TQuery builder, always on the
' connection of the owning transaction. Every method follows one pattern: it adds the selected
' columns, FROM tables and WHERE conditions, then opens the query. On success it puts the result
' table in _Data and sets _Eof and _MsgError. On failure it logs through MENSAJES.Metodos.Save_Msg
' and returns False. ListKey_Cadena and List_General_Cadena take their filter values from _Cols,
' so the caller must fill those columns first, while List, List_Cadena and ListXTipoZona take a
' ParamFilter.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' -------------------------------------------------------------------------------------------------
''' <summary>
''' Manager de la tabla Sucursal
''' </summary>
''' -------------------------------------------------------------------------------------------------
Partial Public Class TSucursal
    Inherits TManagerTable


    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Consulta que retorna un RecorSet con la información de la tabla a partir de una posición
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' -------------------------------------------------------------------------------------------------
    Public Function ListKey_Cadena() As Boolean

        ' Reads a single branch by its full key (company, branch and chain) together with the
        ' company name. The key values are read from _Cols, so they must be set before the call.
        Try
            Dim q As New TQuery(_Transaccion.Conexion)

            ' Columns keep their table names with no alias, unlike the list methods below, which
            ' rename some columns for display.
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("B", "Emp_Nombre"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Cadena_Id"))
            q.Selected(New TField("A", "Calendario_Id"))
            q.Selected(New TField("A", "Zona_Id"))
            q.Selected(New TField("A", "Nivel1_id"))
            q.Selected(New TField("A", "Nivel2_id"))
            q.Selected(New TField("A", "Nivel3_id"))
            q.Selected(New TField("A", "Suc_Nombre"))
            q.Selected(New TField("A", "Suc_Direccion"))
            q.Selected(New TField("A", "Suc_Direccion_FE"))
            q.Selected(New TField("A", "Suc_Email"))
            q.Selected(New TField("A", "Suc_Fax"))
            q.Selected(New TField("A", "Suc_Telefono"))
            q.Selected(New TField("A", "Suc_Porcentaje_A"))
            q.Selected(New TField("A", "Suc_Porcentaje_B"))
            q.Selected(New TField("A", "Suc_Porcentaje_C"))
            q.Selected(New TField("A", "Suc_Cedi"))
            q.Selected(New TField("A", "Suc_administrador"))
            q.Selected(New TField("A", "Suc_Mts2"))
            q.Selected(New TField("A", "Suc_Cantidad_Personal"))
            q.Selected(New TField("A", "Suc_Tipo"))
            q.Selected(New TField("A", "Suc_Proforma"))
            q.Selected(New TField("A", "Suc_Fec_Apertura"))
            q.Selected(New TField("A", "Suc_Regimen_Nombre"))
            q.Selected(New TField("A", "Suc_Regimen_Telefono"))
            q.Selected(New TField("A", "Suc_Regimen_Fax"))
            q.Selected(New TField("A", "Suc_Regimen_email"))
            q.Selected(New TField("A", "Suc_Regimen_Cedula_Juridica"))
            q.Selected(New TField("A", "Suc_Regimen_Razon_Social"))
            q.Selected(New TField("A", "Suc_Regimen_Direccion"))
            q.Selected(New TField("A", "Suc_GLN"))
            q.Selected(New TField("A", "Suc_Express_Reparto"))
            q.Selected(New TField("A", "Suc_Express_Factura_Domicilio"))
            q.Selected(New TField("A", "TipoSucursal_Id"))
            q.Selected(New TField("A", "Suc_Ecommerce"))
            q.Selected(New TField("A", "Suc_Eco_Venta_Multiple_Suc"))
            q.Selected(New TField("A", "Suc_Eco_EntregaDomicilio"))
            q.Selected(New TField("A", "Suc_Eco_RecogerTienda"))
            q.Selected(New TField("A", "Suc_Eco_TipoMenu"))
            q.Selected(New TField("A", "Suc_Eco_Etiqueta"))
            q.Selected(New TField("A", "Suc_Horario"))
            ' Both FROM entries are joined only through WHERE conditions; the last condition below
            ' ties Empresa to Sucursal by Emp_Id.
            q.From(New TFrom("Sucursal", "A", True))
            q.From(New TFrom("Empresa", "B", True))
            ' Both aliases are compared with the same _Cols.Emp_Id and are also joined to each
            ' other, so a row is returned only when the branch and the company share that id.
            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            q.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            ' Open returning False means the query itself failed; an empty result is handled
            ' inside this branch instead.
            If q.Open() Then
                If q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result table is added and never after, so the reset
                    ' does not touch the new table.
                    Clear()
                    _Data.Tables.Add(q.Data)
                    ' Record_Load and CargarTitulos are called only in the found case and only
                    ' after the table is in _Data.
                    Record_Load()
                    CargarTitulos()
                    ListKey_Cadena = True
                Else
                    ' A missing key is reported as False with "No hay datos", and _Cols.Initialize
                    ' runs. A caller that retries should therefore set the key columns again.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey_Cadena = False
                End If
            Else
                ' On a query error the message is logged under "ListKey" and kept in _MsgError.
                ' _Eof and _Data are not changed here.
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                _MsgError = q.MSG_Error
                ListKey_Cadena = False
            End If
        Catch ex As Exception
            ' Any exception is turned into a False result with its message, for example the
            ' NullReferenceException raised when _Transaccion is Nothing.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey_Cadena = False
        End Try
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Consulta que retorna un RecorSet con la información de la tabla a partir de un filtro
    ''' </summary>
    ''' <param name="Param">El parámetro de filtrado</param>
    ''' <returns>Boolean</returns>
    ''' -------------------------------------------------------------------------------------------------
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        ' Lists branches for a ParamFilter, limited to the branches assigned to the current user
        ' in Seg_Sucursal_x_Usuario. The result columns are renamed Id, Nombre and Teléfono.
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Suc_Id", "Id"))
            q.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            q.Selected(New TField("A", "Suc_Telefono", "Teléfono"))
            q.From(New TFrom("Sucursal", "A", True))
            q.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Suc_Id must be greater than 0, so rows with id 0 or a negative id never appear.
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' Suc_Cedi must equal Param.EsCedi, so one call returns only rows with that one
            ' Suc_Cedi value.
            q.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
            ' Table B is matched on Emp_Id and Suc_Id and filtered by _Usuario.Usuario_Id. A
            ' branch is listed only if that user has a row for it, so a user with no rows gets an
            ' empty list.
            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            q.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            ' TipoFiltro adds at most one condition. Codigo matches the exact id, Nombre tests
            ' membership in the set built from Param.Nombre, and any other value adds nothing.
            If Param.TipoFiltro = TParam.Codigo Then
                q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                q.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            ' An empty Zonas skips the zone filter. In Visual Basic, Nothing = "" is True, so a
            ' Nothing value also skips it.
            If Not Param.Zonas = "" Then
                q.Where(New TField("A", "Zona_Id"), OperadoresFiltros.En, New TConjunto(Param.Zonas))
            End If

            q.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            ' An empty result still returns True and only sets _Eof to True. Only a failed Open or
            ' an exception returns False, unlike ListKey_Cadena, which returns False when no row
            ' is found.
            If q.Open() Then
                _Eof = (q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""

                ' _Cols is reset after the load, so callers read the list rows from _Data and not
                ' from _Cols.
                _Cols.Initialize()

                List = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                List = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function


    ''' <summary>
    ''' Works like List but adds a condition that Cadena_Id equals Param.Cadena, so only branches of
    ''' that chain assigned to the current user are returned.
    ''' </summary>
    Public Function List_Cadena(ByVal Param As ParamFilter) As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Suc_Id", "Id"))
            q.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            q.Selected(New TField("A", "Suc_Telefono", "Teléfono"))
            q.From(New TFrom("Sucursal", "A", True))
            q.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            q.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))


            q.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            q.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            If Param.TipoFiltro = TParam.Codigo Then
                q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                q.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            If Not Param.Zonas = "" Then
                q.Where(New TField("A", "Zona_Id"), OperadoresFiltros.En, New TConjunto(Param.Zonas))
            End If

            q.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If q.Open() Then
                _Eof = (q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""

                _Cols.Initialize()

                List_Cadena = True
            Else
                ' Errors are logged under the same "List" label that List uses.
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                List_Cadena = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List_Cadena = False
        End Try
    End Function

    ''' <summary>
    ''' Lists the id and name of the branches with Suc_Cedi equal to 0 for the company and chain
    ''' held in _Cols. There is no per-user restriction here.
    ''' </summary>
    Public Function List_General_Cadena() As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)

            q.Selected(New TField("A", "Suc_Id", "Id"))
            q.Selected(New TField("A", "Suc_Nombre", "Nombre"))


            q.From(New TFrom("Sucursal", "A", True))

            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            q.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            q.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(0))

            ' The active filter applies only when _Cols.Activo is True. For example, True returns
            ' only rows with Suc_Activo True, while False returns branches whatever their
            ' Suc_Activo value.
            If _Cols.Activo Then
                q.Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(_Cols.Activo))
            End If

            If q.Open() Then
                _Eof = (q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""

                ' Because _Cols is reset here, Emp_Id and Cadena_Id must be set again before the
                ' next call to this method or to ListKey_Cadena.
                _Cols.Initialize()

                List_General_Cadena = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                List_General_Cadena = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List_General_Cadena = False
        End Try

    End Function

    ''' <summary>
    ''' Lists branches with the company name and the names of their three hierarchy levels, filtered
    ''' by company, branch types and zones from the ParamFilter.
    ''' </summary>
    Public Function ListXTipoZona(ByVal Param As ParamFilter) As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)

            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("B", "Emp_Nombre"))

            q.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            q.Selected(New TField("A", "Suc_Nombre", "Suc_Nombre"))
            q.Selected(New TField("A", "Zona_Id", "Zona_Id"))
            q.Selected(New TField("A", "Nivel1_id", "Nivel1_Id"))
            q.Selected(New TField("A", "Nivel2_id", "Nivel2_Id"))
            q.Selected(New TField("A", "Nivel3_id", "Nivel3_Id"))

            q.Selected(New TField("C", "Nivel1_Nombre", "Nivel1_Nombre"))
            q.Selected(New TField("D", "Nivel2_Nombre", "Nivel2_Nombre"))
            q.Selected(New TField("E", "Nivel3_Nombre", "Nivel3_Nombre"))

            q.From(New TFrom("Sucursal", "A", True))
            q.From(New TFrom("Empresa", "B", True))
            q.From(New TFrom("Nivel1", "C", True))
            q.From(New TFrom("Nivel2", "D", True))
            q.From(New TFrom("Nivel3", "E", True))

            ' Nivel1 is matched on company and Nivel1_id, Nivel2 on company and the first two
            ' level ids, and Nivel3 on company and all three ids. A branch whose level ids have no
            ' matching level rows is left out of the result.
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            q.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_id"))
            q.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_id"))
            q.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_id"))
            q.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            q.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_id"))
            q.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_id"))

            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Unlike List, the type and zone set conditions are always added, whatever
            ' Param.TipoSucursales and Param.Zonas contain.
            q.Where(New TField("A", "Suc_Tipo"), OperadoresFiltros.En, New TConjunto(Param.TipoSucursales))
            q.Where(New TField("A", "Zona_Id"), OperadoresFiltros.En, New TConjunto(Param.Zonas))

            q.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            ' The result handling is the same as in List: True with _Eof set on an empty result,
            ' and _Cols reset afterwards.
            If q.Open() Then
                _Eof = (q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""
                _Cols.Initialize()
                ListXTipoZona = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListXTipoZona")
                _MsgError = q.MSG_Error
                ListXTipoZona = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListXTipoZona = False
        End Try
    End Function
End Class
