' Loads, numbers, deletes and links Sucursal rows, always through _Transaccion.Conexion.
' Record_Load fills _Cols from the loaded data, and the other methods read Emp_Id and Suc_Id back
' from _Cols, so those two must be set before any of them runs. Most methods report failure by
' setting _MsgError and returning False (or, for the Subs, just setting it), while
' GetNext_Identity throws and BorrarSucursal does not catch. Removing seller links is done in
' three steps: query the links, log them, then delete them. Linking a new row to security climbs
' the role tree from the current user's role through each Rol_Padre until it reaches 0.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Partial Public Class TSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' The six inputs are added in a fixed order: company, current Suc_Id as source, source
    ''' warehouse, copy type, destination Suc_Id, destination warehouse. Keep this order in step
    ''' with the procedure's parameter list. The function returns True only when Execute succeeds,
    ''' and both a failed execute and an exception end up in _MsgError.
    ''' </summary>
    Private Function Copiar_Datos(ByVal pTipo_Copia As Integer, ByVal pBodega_Origen_Id As Integer,
                                  ByVal pSuc_Destino_Id As Integer, ByVal pBodega_Destino_Id As Integer) As Boolean
        Try


            Dim sp As New TStoreProcedure(_Transaccion.Conexion)
            sp.SpName = "CU_Copiar_Datos_Sucursal_Bodega"
            sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            sp.Param(New TValue(pBodega_Origen_Id), TTipoParamSP.Input)
            sp.Param(New TValue(pTipo_Copia), TTipoParamSP.Input)
            sp.Param(New TValue(pSuc_Destino_Id), TTipoParamSP.Input)
            sp.Param(New TValue(pBodega_Destino_Id), TTipoParamSP.Input)


            If (Not sp.Execute) Then
                _MsgError = sp.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row keyed by _Cols.Emp_Id and _Cols.Suc_Id. On success the generated SQL
    ''' and both ids go to _Bitacora, with the two zeros and the empty string filling its remaining
    ''' arguments. There is no Try here, so an exception from TDelete reaches the caller.
    ''' </summary>
    Private Function BorrarSucursal() As Boolean
        Dim del As New TDelete(_Transaccion.Conexion)
        del.Table = "Sucursal"
        del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        If (del.Execute) Then
            _Bitacora.Add("Sucursal", _
                              del.SQL, _
                              _Cols.Emp_Id, _
                              _Cols.Suc_Id, _
                              0, _
                              0, _
                              "")
            Return True
        Else
            _MsgError = del.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' The Consecutivo of each link must be logged before the delete, because afterwards the rows
    ''' are gone. As a Sub it returns nothing, so callers must check _MsgError. When there are no
    ''' links, the loop is skipped and the delete still runs, matching no rows.
    ''' </summary>
    Private Sub BorrarSucursalVendedor()

        Try
            Dim bitTab As New TBitTablaBorrar(_Transaccion.Conexion)

            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("Consecutivo"))
            qry.From(New TFrom("Vendedor_x_Sucursal", "A", True))

            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If (Not qry.Open) Then Throw New Exception(qry.MSG_Error)

            For Each _rw As DataRow In qry.Data.Rows
                ' The same bitTab object is reused for each row, overwriting Tabla_Nombre and
                ' Consecutivo before each Insert.
                bitTab.Col.Tabla_Nombre = "Vendedor_x_Sucursal"
                bitTab.Col.Consecutivo = _rw.Item("Consecutivo")


                If (Not bitTab.Insert) Then Throw New Exception(bitTab.MSG_Error)

            Next

            ' Uses the same Emp_Id/Suc_Id filter as the query above, so it targets the rows that
            ' were just logged.
            Dim del As New TDelete(_Transaccion.Conexion)

            del.Table = "Vendedor_x_Sucursal"

            del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' A failed delete throws, so it is saved as a message and sets _MsgError.
            If (Not del.Execute) Then Throw New Exception(del.MSG_Error)
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' A failed link insert throws, which skips the Vendedor update and sets _MsgError. A failed
    ''' update is only saved as a message.
    ''' </summary>
    Private Sub InsertarVendedorActivo(ByVal pVendedorId As Integer)
        Try
            Dim ivs As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ivs.Table = "Vendedor_x_Sucursal"
            ivs.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ivs.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ivs.Into("Vendedor_Id", New TValue(pVendedorId))
            ' Now is read separately here and in the update below, so the two stamps can differ
            ' slightly.
            ivs.Into("Vendedor_Fec_Actualizacion", New TValue(Now))
            If (Not ivs.Execute) Then Throw New Exception(ivs.MSG_Error)


            ' Also stamps the Vendedor row itself, matched by company and seller id, with the
            ' current time.
            Dim uv As New TUpdate(_Transaccion.Conexion)
            uv.Table = "Vendedor"
            uv.SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
            uv.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            uv.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(pVendedorId))
            If (Not uv.Execute) Then MENSAJES.Metodos.Save_Msg(Me, uv.MSG_Error, "InsertarVendedorActivo")

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try


    End Sub
    ''' <summary>
    ''' Reads only the first row of the first table in _Data, so that row must exist. Nullable
    ''' columns fall back to "" for text, False for flags, 0 for counts, Nothing for Tipo and Now
    ''' for Fec_Apertura. IIf evaluates both branches, which is harmless here because they are plain
    ''' reads. From Regimen_Nombre onward, apart from the two Express flags, columns are assigned
    ''' directly with no null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Emp_Nombre = IIf(Not IsDBNull(.Item("Emp_Nombre")), .Item("Emp_Nombre"), "")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Calendario_Id = .Item("Calendario_Id")
            _Cols.Zona_Id = .Item("Zona_Id")
            _Cols.Nivel1_Id = .Item("Nivel1_id")
            _Cols.Nivel2_Id = .Item("Nivel2_id")
            _Cols.Nivel3_Id = .Item("Nivel3_id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Suc_Nombre")), .Item("Suc_Nombre"), "")
            _Cols.Direccion = IIf(Not IsDBNull(.Item("Suc_Direccion")), .Item("Suc_Direccion"), "")
            _Cols.Direccion_FE = IIf(Not IsDBNull(.Item("Suc_Direccion_FE")), .Item("Suc_Direccion_FE"), "")
            _Cols.Email = IIf(Not IsDBNull(.Item("Suc_Email")), .Item("Suc_Email"), "")
            _Cols.Fax = IIf(Not IsDBNull(.Item("Suc_Fax")), .Item("Suc_Fax"), "")
            _Cols.Telefono = IIf(Not IsDBNull(.Item("Suc_Telefono")), .Item("Suc_Telefono"), "")
            _Cols.Porcentaje_A = IIf(Not IsDBNull(.Item("Suc_Porcentaje_A")), .Item("Suc_Porcentaje_A"), "")
            _Cols.Porcentaje_B = IIf(Not IsDBNull(.Item("Suc_Porcentaje_B")), .Item("Suc_Porcentaje_B"), "")
            _Cols.Porcentaje_C = IIf(Not IsDBNull(.Item("Suc_Porcentaje_C")), .Item("Suc_Porcentaje_C"), "")
            _Cols.Cedi = IIf(Not IsDBNull(.Item("Suc_Cedi")), .Item("Suc_Cedi"), False)
            _Cols.administrador = IIf(Not IsDBNull(.Item("Suc_administrador")), .Item("Suc_administrador"), 0)
            _Cols.Mts2 = IIf(Not IsDBNull(.Item("Suc_Mts2")), .Item("Suc_Mts2"), "")
            _Cols.Cantidad_Personal = IIf(Not IsDBNull(.Item("Suc_Cantidad_Personal")), .Item("Suc_Cantidad_Personal"), 0)
            _Cols.Proforma = IIf(Not IsDBNull(.Item("Suc_Proforma")), .Item("Suc_Proforma"), 0)
            _Cols.Tipo = IIf(Not IsDBNull(.Item("Suc_Tipo")), .Item("Suc_Tipo"), Nothing)
            _Cols.Fec_Apertura = IIf(Not IsDBNull(.Item("Suc_Fec_Apertura")), .Item("Suc_Fec_Apertura"), Now)
            _Cols.Regimen_Nombre = .Item("Suc_Regimen_Nombre")
            _Cols.Regimen_Telefono = .Item("Suc_Regimen_Telefono")
            _Cols.Regimen_Fax = .Item("Suc_Regimen_Fax")
            _Cols.Regimen_email = .Item("Suc_Regimen_email")
            _Cols.Regimen_Cedula_Juridica = .Item("Suc_Regimen_Cedula_Juridica")
            _Cols.Regimen_Razon_Social = .Item("Suc_Regimen_Razon_Social")
            _Cols.Regimen_Direccion = .Item("Suc_Regimen_Direccion")
            _Cols.GLN = .Item("Suc_GLN")
            _Cols.Suc_Express_Reparto = IIf(Not IsDBNull(.Item("Suc_Express_Reparto")), .Item("Suc_Express_Reparto"), False)
            _Cols.Suc_Express_Factura_Domicilio = IIf(Not IsDBNull(.Item("Suc_Express_Factura_Domicilio")), .Item("Suc_Express_Factura_Domicilio"), False)
            _Cols.Tipo_Sucursal = .Item("TipoSucursal_Id")
            _Cols.Activo = .Item("Suc_Activo")

            'variables para E-commerce

            _Cols.Suc_Ecommerce = .Item("Suc_Ecommerce")
            _Cols.Eco_VentaMultiple_Suc = .Item("Suc_Eco_Venta_Multiple_Suc")
            _Cols.Eco_EntregaDomicilio = .Item("Suc_Eco_EntregaDomicilio")
            _Cols.Eco_RecogerTienda = .Item("Suc_Eco_RecogerTienda")
            _Cols.Eco_TipoMenu = .Item("Suc_Eco_TipoMenu")
            _Cols.Eco_Etiqueta = .Item("Suc_Eco_Etiqueta")
            _Cols.Horario = .Item("Suc_Horario")


        End With
    End Sub

    ''' <summary>
    ''' Numbers Suc_Id per company as MAX(Suc_Id)+1. For example, existing ids 1, 2 and 5 give 6. A
    ''' company with no rows gets NULL from MAX, which yields 1. Unlike the other methods, a failed
    ''' query throws instead of setting _MsgError.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)

        qry.Selected(New TMax(New TField("A", "Suc_Id"), "Maximo"))
        qry.From(New TFrom("Sucursal", "A", True))

        qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If (qry.Open) Then
            If (IsDBNull(qry.Data.Rows(0).Item("Maximo"))) Then
                Return 1
            Else
                Return qry.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(qry.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Gives every user whose Rol_Id matches access to the given Sucursal, one
    ''' Seg_Sucursal_x_Usuario row each. The user query is not filtered by company. A role with no
    ''' users returns True.
    ''' </summary>
    Private Function AsociarSucursalUsuarioRol(ByVal pRol_Id As Integer, ByVal pEmp_Id As Integer, _
                                               ByVal pSuc_Id As Integer) As Boolean
        Dim qry As New TQuery(_Transaccion.Conexion)
        qry.Selected(New TField("A", "Usuario_Id"))
        qry.From(New TFrom("Seg_Usuario", "A", True))

        qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
        If (qry.Open) Then
            If (qry.RowCount > 0) Then
                Dim Ins As New TInsert(_Transaccion.Conexion)

                For Each reg As DataRow In qry.Data.Rows
                    ' Table is set again on every pass because Ins.Clear runs after each
                    ' successful insert.
                    Ins.Table = "Seg_Sucursal_x_Usuario"
                    Ins.Into("Emp_Id", New TValue(pEmp_Id))
                    Ins.Into("Suc_Id", New TValue(pSuc_Id))
                    Ins.Into("Usuario_Id", New TValue(reg.Item("Usuario_Id")))
                    If (Ins.Execute()) Then
                        Ins.Clear()
                    Else
                        ' Stops at the first failed insert and returns False. Rows inserted
                        ' earlier stay within the transaction.
                        _MsgError = Ins.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                Return True
            End If
        Else
            _MsgError = qry.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Recursively climbs the role tree. For each parent role it links that role's users and then
    ''' the role itself, and moves on to the parent's parent. A Rol_Padre of 0 ends the climb with
    ''' True. A role id with no Seg_Rol row returns False without setting _MsgError. Example: role 7
    ''' with parent 3, and role 3 with parent 0. The users of role 3 are linked, the (Sucursal, 3)
    ''' link is inserted, and the call for 3 sees parent 0 and returns True.
    ''' </summary>
    Private Function AsociarSucursalANivelesSuperiores(ByVal pRol_Id As Integer, ByVal pEmp_Id As Integer, _
                                                       ByVal pSuc_Id As Integer) As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("A", "Rol_Padre"))
            qry.From(New TFrom("Seg_Rol", "A", True))
            qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

            If (qry.Open) Then
                If (qry.RowCount > 0) Then
                    If (qry.Data.Rows(0).Item("Rol_Padre") <> 0) Then
                        ' A failure in AsociarSucursalUsuarioRol has already set _MsgError, so
                        ' this only passes False up.
                        If (AsociarSucursalUsuarioRol(qry.Data.Rows(0).Item("Rol_Padre"), pEmp_Id, pSuc_Id)) Then
                            Dim sxr As New WELVAVEX.Seguridad.TSegSucursalXRol(_Transaccion.Conexion)

                            sxr.Col.Emp_Id = pEmp_Id
                            sxr.Col.Suc_Id = pSuc_Id
                            sxr.Col.Rol_Id = qry.Data.Rows(0).Item("Rol_Padre")

                            ' The walk moves to the next level only when this role link was
                            ' inserted. The upper levels' result is returned from here.
                            If (sxr.Insert) Then
                                Return AsociarSucursalANivelesSuperiores(qry.Data.Rows(0).Item("Rol_Padre"), pEmp_Id, pSuc_Id)
                            Else
                                _MsgError = sxr.MSG_Error
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                _MsgError = qry.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links the current row first to the current user's own role, then to the user, then to every
    ''' ancestor role and its users. Only the current user gets a direct link for their own role.
    ''' Other users with that same role are not linked here.
    ''' </summary>
    Private Function AsociarSucursalAUsuario() As Boolean
        Try
            Dim sp As New WELVAVEX.Seguridad.TSegSucursalXRol(_Transaccion.Conexion)

            sp.Col.Emp_Id = _Cols.Emp_Id
            sp.Col.Suc_Id = _Cols.Suc_Id
            sp.Col.Rol_Id = _Usuario.Rol_Id

            If (Not sp.Insert) Then
                _MsgError = sp.MSG_Error
                Return False
            End If

            Dim sp2 As New WELVAVEX.Seguridad.TSegSucursalXUsuario(_Transaccion.Conexion)

            sp2.Col.Emp_Id = _Cols.Emp_Id
            sp2.Col.Suc_Id = _Cols.Suc_Id
            sp2.Col.Usuario_Id = _Usuario.Usuario_Id

            If (Not sp2.Insert) Then
                _MsgError = sp2.MSG_Error
                Return False
            End If

            ' Starts the climb from the user's role, whose own link was inserted above, so the
            ' recursion begins with its parent.
            Return AsociarSucursalANivelesSuperiores(_Usuario.Rol_Id, _Cols.Emp_Id, _Cols.Suc_Id)
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
