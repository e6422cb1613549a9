' Loads the branches a user may see in reports, with their company, hierarchy levels, chain,
' branch type and zone. The method first reads the user's role id and a role flag from Seg_Usuario
' joined to Seg_Rol. It then rebuilds the same query object to join Empresa down through Nivel1,
' Nivel2 and Nivel3 to Sucursal. The role flag decides whether visibility comes from the chains
' granted to the role or from the branches assigned to the user. On success the result table is
' loaded into this object, and on any failure the error is saved and False is returned.
Imports WELVAVEX.AccesoDatos

Partial Public Class TSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Param.Id is used as the user id in both queries, and a pEmp_Id of 0 means no company filter.
    ''' The method returns True when the branch query opens, even if it finds no rows, and False
    ''' with _MsgError set otherwise.
    ''' </summary>
    Public Function ObtenerSucursalesXNivelReporte(ByVal Param As AccesoTablas.ParamFilter, ByVal pEmp_Id As Integer) As Boolean
        Try
            ' These defaults apply when no user row is found, so Rol_Ver_Todas stays False and the
            ' second query filters by the user's own branch assignments.
            Dim Rol_Id As Integer = 0
            Dim Rol_Ver_Todas As Boolean = False

            Dim jnR As New TJoin(TTipoJoin.INNER, "Seg_Rol", "B", True)
            jnR.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))

            Dim qR As New TQuery(Me._Transaccion.Conexion)
            qR.Selected(New TField("A", "Rol_Id"))
            qR.Selected(New TField("B", "Rol_Ver_Todas_Sucursal_Rep"))
            qR.From(New TFrom("Seg_Usuario", "A", True))
            qR.From(jnR)
            qR.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ' An empty result is not treated as an error. Only a failed Open throws, and the Catch
            ' block below turns that into a False return.
            If qR.Open Then
                If qR.RowCount > 0 Then
                    ' Only the first row is read, because the query is restricted to a single
                    ' Usuario_Id.
                    Rol_Id = CInt(qR.Data.Rows(0)("Rol_Id"))
                    Rol_Ver_Todas = CBool(qR.Data.Rows(0)("Rol_Ver_Todas_Sucursal_Rep"))
                End If
            Else
                Throw New Exception(qR.MSG_Error)
            End If


            ' All joins are built here, but only those passed to From take part in the query.
            ' Exactly one of jnSegSucXusu and jnSegCadenaXRol is added, depending on the role
            ' flag.
            Dim jnNivel1 As New TJoin(TTipoJoin.INNER, "Nivel1", "B", True)
            jnNivel1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))

            Dim jnNivel2 As New TJoin(TTipoJoin.INNER, "Nivel2", "C", True)
            jnNivel2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Each level's join repeats every parent key, so a child row matches only under its
            ' own company and parent chain, not a same-numbered level elsewhere.
            jnNivel2.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))

            Dim jnNivel3 As New TJoin(TTipoJoin.INNER, "Nivel3", "D", True)
            jnNivel3.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            jnNivel3.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            jnNivel3.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))

            Dim jnSucursal As New TJoin(TTipoJoin.INNER, "Sucursal", "E", True)
            jnSucursal.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            jnSucursal.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
            jnSucursal.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
            jnSucursal.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))

            Dim jnSegSucXusu As New TJoin(TTipoJoin.INNER, "Seg_Sucursal_x_Usuario", "F", True)
            jnSegSucXusu.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            jnSegSucXusu.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))

            Dim jCadena As New TJoin(TTipoJoin.INNER, "Cadena", "G", True)
            jCadena.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            jCadena.Where(New TField("E", "Cadena_Id"), OperadoresFiltros.Igual, New TField("G", "Cadena_Id"))

            Dim jTipoSuc As New TJoin(TTipoJoin.INNER, "Tipo_Sucursal", "H", True)
            jTipoSuc.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            jTipoSuc.Where(New TField("E", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("H", "TipoSucursal_Id"))

            Dim jNZona As New TJoin(TTipoJoin.INNER, "Zona", "I", True)
            jNZona.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            jNZona.Where(New TField("E", "Zona_Id"), OperadoresFiltros.Igual, New TField("I", "Zona_Id"))

            Dim jnSegCadenaXRol As New TJoin(TTipoJoin.INNER, "Seg_Cadena_x_Rol", "J", True)
            jnSegCadenaXRol.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            jnSegCadenaXRol.Where(New TField("E", "Cadena_Id"), OperadoresFiltros.Igual, New TField("J", "Cadena_Id"))

            ' The query object is cleared and rebuilt for the branch query. The role values read
            ' above survive because they are held in local variables.
            qR.Clear()
            qR.Selected(New TField("A", "Emp_Id"))
            qR.Selected(New TField("A", "Emp_Nombre"))
            qR.Selected(New TField("B", "Nivel1_Id"))
            qR.Selected(New TField("B", "Nivel1_Nombre"))
            qR.Selected(New TField("C", "Nivel2_Id"))
            qR.Selected(New TField("C", "Nivel2_Nombre"))
            qR.Selected(New TField("D", "Nivel3_Id"))
            qR.Selected(New TField("D", "Nivel3_Nombre"))
            qR.Selected(New TField("E", "Suc_Id"))
            qR.Selected(New TField("E", "Suc_Nombre"))
            qR.Selected(New TField("E", "Suc_CEDI"))
            qR.Selected(New TField("G", "Cadena_Id"))
            qR.Selected(New TField("G", "Cadena_Nombre"))
            qR.Selected(New TField("H", "TipoSucursal_Id"))
            qR.Selected(New TField("H", "TipoSucursal_Nombre"))
            qR.Selected(New TField("I", "Zona_Id"))
            qR.Selected(New TField("I", "Zona_Nombre"))
            qR.Selected(New TField("E", "Suc_Activo"))
            qR.From(New TFrom("Empresa", "A", True))
            qR.From(jnNivel1)
            qR.From(jnNivel2)
            qR.From(jnNivel3)
            qR.From(jnSucursal)
            ' With the flag set, a user whose role is 5 sees every branch whose Cadena_Id has a
            ' Seg_Cadena_x_Rol row with Rol_Id 5. Without it, the user sees only the branches
            ' listed for them in Seg_Sucursal_x_Usuario.
            If Rol_Ver_Todas = True Then
                qR.From(jnSegCadenaXRol)
            Else
                qR.From(jnSegSucXusu)
            End If
            qR.From(jCadena)
            qR.From(jTipoSuc)
            qR.From(jNZona)

            If pEmp_Id <> 0 Then
                qR.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            End If

            ' This filter must follow the same branch as the join choice above, since alias J
            ' exists only when jnSegCadenaXRol was added and alias F only when jnSegSucXusu was.
            If Rol_Ver_Todas = True Then
                qR.Where(New TField("J", "Rol_Id"), OperadoresFiltros.Igual, New TValue(Rol_Id))
            Else

                qR.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            ' Rows whose level ids are 0 are left out at every level, and a branch must have a
            ' Suc_Id above 0.
            qR.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
            qR.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
            qR.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
            qR.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' Sorting by company, then each level name, then branch name returns the rows grouped
            ' in hierarchy order.
            qR.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            qR.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            qR.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            qR.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            qR.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            If qR.Open Then
                ' _Eof marks an empty result, while the method still reports success.
                Me._Eof = qR.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qR.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Throw New Exception(qR.MSG_Error)
            End If

        Catch ex As Exception

            ' Errors from either query reach this block. The message is saved with the method name
            ' and kept in _MsgError for the caller.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ObtenerSucursalesXNivelReporte")

            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

End Class
