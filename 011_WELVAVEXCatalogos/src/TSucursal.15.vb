' Reads and writes branch records (Sucursal) and how they link to distribution centers,
' e-commerce, call-center orders and user permissions. Every method uses the connection of the
' shared _Transaccion. Errors are logged through MENSAJES and copied into _MsgError, then reported
' by return value rather than thrown. The two user-filtered lookups each build a partial TQuery
' that names a table under alias B. They then hand it to Sucursales_Usuario, which adds the branch
' and permission tables, the shared filters and the row mapping.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Precio

Partial Public Class TSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Links the current branch, used as the Cedi_id, to every branch row in _Data.Tables(0),
    ''' inserting one Sucursal_x_Cedi row per data row. Returns True when there is nothing to
    ''' insert. It stops at the first failed insert and returns False, and it does not undo the rows
    ''' it has already inserted.
    ''' </summary>
    Private Function Agregar_Nueva_Relacion_SC() As Boolean
        Try
            ' One TInsert object is reused for every row, so it must be emptied after each
            ' successful Execute.
            Dim mInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            If Not IsNothing(_Data) Then
                If Not IsNothing(_Data.Tables(0)) Then
                    If _Data.Tables(0).Rows.Count > 0 Then
                        For Each fila As DataRow In _Data.Tables(0).Rows
                            mInsert.Table = "Sucursal_x_Cedi"
                            ' The company and the distribution-center id come from the current
                            ' record's _Cols, so they are the same in every inserted row. Branch,
                            ' chain and client come from each data row.
                            mInsert.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                            mInsert.Into("Cedi_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
                            mInsert.Into("Suc_id", New WELVAVEX.AccesoDatos.TValue(fila("Suc_Id")))
                            mInsert.Into("Cadena_id", New WELVAVEX.AccesoDatos.TValue(fila("Cadena_Id")))
                            mInsert.Into("Cliente_Id", New WELVAVEX.AccesoDatos.TValue(fila("Cliente_Id")))
                            ' Now is taken separately for each row, so rows inserted in the same
                            ' call can carry slightly different timestamps.
                            mInsert.Into("SxC_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                            If mInsert.Execute Then
                                ' Clears the previous row's column values before the next row's
                                ' Into calls run on the same TInsert.
                                mInsert.Clear()
                            Else
                                MENSAJES.Save_Msg(Me, mInsert.MSG_Error, "Agregar_Nueva_Relacion_SC")
                                _MsgError = mInsert.MSG_Error
                                Return False
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Agregar_Nueva_Relacion_SC")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's branches flagged with Suc_Ecommerce = 1, with address, contact and
    ''' status fields. Returns an empty list when there are no matches and Nothing when the query
    ''' fails to open or throws. The failed-open case is not logged and does not set _MsgError.
    ''' </summary>
    Public Function Sucursal_ListaEcommerce(pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        Try
            Dim mQuery As TQuery

            Dim mSucursales As New List(Of WELVAVEX.AccesoTablas.TRegSucursal)
            mQuery = New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Emp_Id", "EmpId"))
            mQuery.Selected(New TField("A", "Suc_Id", "Id"))
            mQuery.Selected(New TField("A", "Nivel1_id", "Nivel1Id"))
            mQuery.Selected(New TField("A", "Nivel2_id", "Nivel2Id"))
            mQuery.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            mQuery.Selected(New TField("A", "Suc_Direccion", "Direccion"))
            mQuery.Selected(New TField("A", "Suc_Direccion_FE", "Direccion_FE"))
            mQuery.Selected(New TField("A", "Suc_Email", "Email"))
            mQuery.Selected(New TField("A", "Suc_Fax", "Fax"))
            mQuery.Selected(New TField("A", "Suc_Telefono", "Tel"))
            mQuery.Selected(New TField("A", "Suc_Activo", "Activo"))
            mQuery.From(New TFrom("Sucursal", "A", True))

            ' These filters use unaliased column names, unlike the aliased fields in the SELECT
            ' list, so they depend on the only table in FROM being alias A.
            mQuery.Where(New TField("Emp_id"), , New TValue(pEmp_Id))
            mQuery.Where(New TField("Suc_Ecommerce"), , New TValue(1))

            If mQuery.Open Then
                If mQuery.RowCount > 0 Then
                    ' Rows are cast to Object, so A("EmpId") is resolved by late binding. Each
                    ' property takes the raw column value under the alias given in Selected above.
                    mSucursales = mQuery.Data.Rows.Cast(Of Object)().Select(Function(A)
                                                                                Dim mSucursal As New AccesoTablas.TRegSucursal
                                                                                mSucursal.Emp_Id = A("EmpId")
                                                                                mSucursal.Suc_Id = A("Id")
                                                                                mSucursal.Nivel1_Id = A("Nivel1Id")
                                                                                mSucursal.Nivel2_Id = A("Nivel2Id")
                                                                                mSucursal.Nombre = A("Nombre")
                                                                                mSucursal.Direccion = A("Direccion")
                                                                                mSucursal.Direccion_FE = A("Direccion_FE")
                                                                                mSucursal.Email = A("Email")
                                                                                mSucursal.Fax = A("Fax")
                                                                                mSucursal.Telefono = A("Tel")
                                                                                mSucursal.Activo = A("Activo")
                                                                                Return mSucursal
                                                                            End Function).ToList
                End If
            Else
                ' Without this, the empty list created above would be returned on a failed open,
                ' and callers could not tell it apart from having no matches.
                mSucursales = Nothing
            End If

            Return mSucursales

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the branches that hold a sub-order (Exp_Suborden_Encabezado_Par) of one call-center
    ''' order. Empty list when none, Nothing on error. Called by part 019's picking list.
    ''' </summary>
    Public Function Picking_Obtener_Sucursales_X_Orden(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        Try
            Dim mSucursales As New List(Of WELVAVEX.AccesoTablas.TRegSucursal)
            Dim mQuery As New TQuery(_Transaccion.Conexion)

            ' DISTINCT collapses the one row per sub-order into one row per branch. For example,
            ' sub-orders at branches 5, 5 and 7 give two entries.
            mQuery.Distinct = True
            mQuery.Selected(New TField("A", "Emp_Id", "EmpId"))
            mQuery.Selected(New TField("A", "Suc_Id", "Id"))
            mQuery.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            mQuery.From(New TFrom("Sucursal", "A", True))
            mQuery.From(New TFrom("Exp_Suborden_Encabezado_Par", "B", True))

            ' The three B filters fix the order's key. The last two conditions act as the join of
            ' Sucursal to the sub-order header on company and branch.
            mQuery.Where(New TField("B", "Emp_Id"), , New TValue(pEmp_Id))
            mQuery.Where(New TField("B", "CC_Id"), , New TValue(pCC_Id))
            mQuery.Where(New TField("B", "Orden_Id"), , New TValue(pOrden_Id))
            mQuery.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            mQuery.Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))

            If mQuery.Open Then
                ' Only company, id and name are filled in. The other TRegSucursal fields keep
                ' their defaults.
                For Each A As DataRow In mQuery.Data.Rows
                    Dim mSucursal As New AccesoTablas.TRegSucursal
                    mSucursal.Emp_Id = A("EmpId")
                    mSucursal.Suc_Id = A("Id")
                    mSucursal.Nombre = A("Nombre")
                    mSucursales.Add(mSucursal)
                Next
                Return mSucursales
            Else
                MENSAJES.Save_Msg(Me, mQuery.MSG_Error, "Picking_Obtener_Sucursales_X_Orden")
                _MsgError = mQuery.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Picking_Obtener_Sucursales_X_Orden")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Branches holding a sub-order of one call-center order that the user may work in
    ''' (Seg_Sucursal_X_Usuario). Empty list when none, Nothing on error.
    ''' </summary>
    Public Function Picking_Obtener_Sucursales_Orden_Seg_Usuario(pOrden_Id As Integer, pCC_Id As Integer, pEmp_Id As Integer, pUsuario_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        ' Supplies only table B and the order filter. Company, call center and user filtering are
        ' added by Sucursales_Usuario, which requires the alias to be "B".
        Dim mQuery As New TQuery(_Transaccion.Conexion)
        mQuery.From(New TFrom("Exp_Suborden_Encabezado_Par", "B", True))
        mQuery.Where(New TField("B", "Orden_Id"), , New TValue(pOrden_Id))
        ' This method's parameters come in the order Orden, CC, Emp, Usuario, but the helper
        ' expects Emp, CC, Usuario, so the arguments are reordered here.
        Return Sucursales_Usuario(mQuery, pEmp_Id, pCC_Id, pUsuario_Id, "Picking_Obtener_Sucursales_Orden_Seg_Usuario")
    End Function

    ''' <summary>
    ''' Branches of the call center's delivery zones (Exp_Sucursal_x_Zona) that the user may work in.
    ''' Empty list when none, Nothing on error.
    ''' </summary>
    Public Function Obtener_Sucursales_X_Call_Center(pUsuario_Id As Integer, pEmp_Id As Integer, pCC_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        ' Alias B is required because Sucursales_Usuario filters on B.Emp_Id, B.CC_Id and
        ' B.Suc_Id. This table already carries those columns.
        Dim mQuery As New TQuery(_Transaccion.Conexion)
        mQuery.From(New TFrom("Exp_Sucursal_x_Zona", "B", True))
        Return Sucursales_Usuario(mQuery, pEmp_Id, pCC_Id, pUsuario_Id, "Obtener_Sucursales_X_Call_Center")
    End Function

    ''' <summary>
    ''' Distinct branches (A) of the rows of table B (Emp_Id, CC_Id, Suc_Id) that the user holds.
    ''' </summary>
    Private Function Sucursales_Usuario(mQuery As TQuery, pEmp_Id As Integer, pCC_Id As Integer, pUsuario_Id As Integer, pMetodo As String) As List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        ' Changes the TQuery it is given by adding columns, tables and conditions to it, so each
        ' caller must pass a fresh query. The table aliased B must have Emp_Id, CC_Id and Suc_Id
        ' columns.
        Try
            Dim mSucursales As New List(Of WELVAVEX.AccesoTablas.TRegSucursal)
            ' A branch that appears in several B rows, such as several zones or sub-orders, is
            ' returned once.
            mQuery.Distinct = True
            mQuery.Selected(New TField("A", "Emp_Id", "EmpId"))
            mQuery.Selected(New TField("A", "Suc_Id", "Id"))
            mQuery.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            mQuery.From(New TFrom("Sucursal", "A", True))
            mQuery.From(New TFrom("Seg_Sucursal_X_Usuario", "U", True))

            mQuery.Where(New TField("B", "Emp_Id"), , New TValue(pEmp_Id))
            mQuery.Where(New TField("B", "CC_Id"), , New TValue(pCC_Id))
            ' Restricts the result to branches that have a Seg_Sucursal_X_Usuario row for this
            ' user. Branches the user lacks permission for are dropped, even when B lists them.
            mQuery.Where(New TField("U", "Usuario_Id"), , New TValue(pUsuario_Id))
            mQuery.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            mQuery.Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
            ' Ties the permission row to the same company and branch as A. Without this the user
            ' filter would not be tied to the branch being returned.
            mQuery.Where(New TField("U", "Emp_Id"), , New TField("A", "Emp_Id"))
            mQuery.Where(New TField("U", "Suc_Id"), , New TField("A", "Suc_Id"))

            If mQuery.Open Then
                For Each A As DataRow In mQuery.Data.Rows
                    mSucursales.Add(New AccesoTablas.TRegSucursal With {.Emp_Id = A("EmpId"), .Suc_Id = A("Id"), .Nombre = A("Nombre")})
                Next
                Return mSucursales
            Else
                ' pMetodo carries the public caller's name, so the log shows which lookup failed
                ' rather than this helper.
                MENSAJES.Save_Msg(Me, mQuery.MSG_Error, pMetodo)
                _MsgError = mQuery.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, pMetodo)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
