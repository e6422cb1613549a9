' Loads lists of branches (Sucursal) together with their company, three levels of hierarchy,
' chain, branch type and zone, for a role or for a user, into the manager's dataset. Each loader
' builds a TQuery on the current transaction's connection and opens it. On success it clears the
' dataset, adds the result as its only table, sets _Eof from the row count, empties _MsgError and
' initializes the Col record. On failure or exception it logs through MENSAJES, stores the message
' in _MsgError and returns False, so callers must check the Boolean before reading the data. The
' two role loaders first read the role's Rol_Padre from Seg_Rol and filter by that parent instead
' of the role itself.
Partial Public Class TSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Record of the current branch's columns; it is re-initialized after every successful load so
    ''' it does not keep values from an earlier result.
    ''' </summary>
    Private _Cols As AccesoTablas.TRegSucursal = New AccesoTablas.TRegSucursal
    Private _Usuario As AccesoTablas.TRegSegUsuario
    Private _Bitacora As New BITACORASQL.TBitacoraSQL
    Private _Cliente_Asociado As Integer
    Private _Cadenas As String
    Private _Todas As Boolean
    Private _TipoMov As Integer


    Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As AccesoTablas.TRegSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegSucursal)
            _Cols = value
        End Set
    End Property

    Public Property Usuario As AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As AccesoTablas.TRegSegUsuario)
            _Usuario = value
        End Set
    End Property


    ''' <summary>
    ''' Read-only to callers; only code inside this class can change _Cliente_Asociado.
    ''' </summary>
    Public ReadOnly Property Cliente_Asociado As Integer
        Get
            Return _Cliente_Asociado
        End Get
    End Property


    ''' <summary>
    ''' Read-only to callers; only code inside this class can change _Cadenas.
    ''' </summary>
    Public ReadOnly Property Cadenas As String
        Get
            Return _Cadenas
        End Get
    End Property


    Public Property Todas As Boolean
        Get
            Return _Todas
        End Get
        Set(ByVal value As Boolean)
            _Todas = value
        End Set
    End Property


    Public Property TipoMov As Integer
        Get
            Return _TipoMov
        End Get
        Set(ByVal value As Integer)
            _TipoMov = value
        End Set
    End Property

#Region "...Metodos Generador..."

    ''' <summary>
    ''' Returns one row per branch of company pEmp_Id that the parent of pRol_Id may see, ordered by
    ''' company, Nivel1, Nivel2, Nivel3 and branch name, with no Marcada column.
    ''' </summary>
    Public Function ObtenerSucursalesLocalizacion_x_Rol(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim lQry As AccesoDatos.TQuery

            ' Stays 0 when the role is not found or the lookup query fails to open; the lookup's
            ' error is not reported, and the main query then filters on role 0.
            Dim lRol_Padre As Integer = 0

            lQry = New AccesoDatos.TQuery(_Transaccion.Conexion)
            lQry.Selected(New AccesoDatos.TField("Rol_Padre"))
            lQry.From(New AccesoDatos.TFrom("Seg_Rol", True))
            lQry.Where(New AccesoDatos.TField("Rol_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pRol_Id))

            If lQry.Open Then
                ' A NULL Rol_Padre cannot be converted to Integer, so it throws, and the Catch
                ' below returns False.
                If lQry.RowCount > 0 Then lRol_Padre = lQry.Data.Rows(0)("Rol_Padre")
            End If

            lQry = New AccesoDatos.TQuery(_Transaccion.Conexion)

            lQry.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Emp_Nombre"))

            lQry.Selected(New AccesoDatos.TField("B", "Nivel1_Id"))
            lQry.Selected(New AccesoDatos.TField("B", "Nivel1_Nombre"))

            lQry.Selected(New AccesoDatos.TField("C", "Nivel2_Id"))
            lQry.Selected(New AccesoDatos.TField("C", "Nivel2_Nombre"))

            lQry.Selected(New AccesoDatos.TField("D", "Nivel3_Id"))
            lQry.Selected(New AccesoDatos.TField("D", "Nivel3_Nombre"))

            lQry.Selected(New AccesoDatos.TField("E", "Suc_Id"))
            lQry.Selected(New AccesoDatos.TField("E", "Suc_Nombre"))
            lQry.Selected(New AccesoDatos.TField("E", "Suc_CEDI"))

            lQry.Selected(New AccesoDatos.TField("G", "Cadena_Id"))
            lQry.Selected(New AccesoDatos.TField("G", "Cadena_Nombre"))

            lQry.Selected(New AccesoDatos.TField("H", "TipoSucursal_Id"))
            lQry.Selected(New AccesoDatos.TField("H", "TipoSucursal_Nombre"))

            lQry.Selected(New AccesoDatos.TField("I", "Zona_Id"))
            lQry.Selected(New AccesoDatos.TField("I", "Zona_Nombre"))

            lQry.Selected(New AccesoDatos.TField("E", "Suc_Activo"))


            ' Eleven tables are joined only through the Where conditions below; a table with no
            ' matching row removes the branch from the result.
            lQry.From(New AccesoDatos.TFrom("Empresa", "A", True))
            lQry.From(New AccesoDatos.TFrom("Nivel1", "B", True))
            lQry.From(New AccesoDatos.TFrom("Nivel2", "C", True))
            lQry.From(New AccesoDatos.TFrom("Nivel3", "D", True))
            lQry.From(New AccesoDatos.TFrom("Sucursal", "E", True))
            lQry.From(New AccesoDatos.TFrom("Seg_Sucursal_x_Rol", "F", True))
            lQry.From(New AccesoDatos.TFrom("Cadena", "G", True))
            lQry.From(New AccesoDatos.TFrom("Tipo_Sucursal", "H", True))
            lQry.From(New AccesoDatos.TFrom("Zona", "I", True))
            lQry.From(New AccesoDatos.TFrom("Seg_Empresa_x_Rol", "J", True))
            lQry.From(New AccesoDatos.TFrom("Seg_Cadena_x_Rol", "K", True))

            lQry.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_Id))

            lQry.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            ' The "> 0" conditions on Nivel1_Id, Nivel2_Id, Nivel3_Id and Suc_Id drop rows whose
            ' key is 0, so only real levels and branches remain.
            lQry.Where(New AccesoDatos.TField("B", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            lQry.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("C", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Nivel1_Id"))
            lQry.Where(New AccesoDatos.TField("C", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            lQry.Where(New AccesoDatos.TField("D", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("D", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Nivel1_Id"))
            lQry.Where(New AccesoDatos.TField("D", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Nivel2_Id"))
            lQry.Where(New AccesoDatos.TField("D", "Nivel3_Id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            ' Each branch must match its Nivel3 on company and all three level keys, so a branch
            ' is listed under exactly one hierarchy path.
            lQry.Where(New AccesoDatos.TField("E", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("E", "Suc_Id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))
            lQry.Where(New AccesoDatos.TField("E", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel1_Id"))
            lQry.Where(New AccesoDatos.TField("E", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel2_Id"))
            lQry.Where(New AccesoDatos.TField("E", "Nivel3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel3_Id"))


            lQry.Where(New AccesoDatos.TField("F", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            ' The branch grant is checked against the parent role, not pRol_Id; for example, if
            ' role 7 has Rol_Padre 3, only Seg_Sucursal_x_Rol rows of role 3 count.
            lQry.Where(New AccesoDatos.TField("F", "Rol_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(lRol_Padre))
            lQry.Where(New AccesoDatos.TField("F", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Suc_Id"))

            lQry.Where(New AccesoDatos.TField("G", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("G", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Cadena_Id"))

            lQry.Where(New AccesoDatos.TField("H", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("H", "TipoSucursal_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "TipoSucursal_Id"))

            lQry.Where(New AccesoDatos.TField("I", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("I", "Zona_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Zona_Id"))

            ' J and K tie the same role (F.Rol_Id) to the company and to the branch's chain, so a
            ' branch appears only if that role also holds a Seg_Empresa_x_Rol row and a
            ' Seg_Cadena_x_Rol row for the branch's chain.
            lQry.Where(New AccesoDatos.TField("J", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("J", "Rol_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Rol_Id"))

            lQry.Where(New AccesoDatos.TField("K", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            lQry.Where(New AccesoDatos.TField("K", "Rol_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Rol_Id"))
            lQry.Where(New AccesoDatos.TField("K", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("G", "Cadena_Id"))

            lQry.OrdenBy(New AccesoDatos.TField("A", "Emp_Nombre"), AccesoDatos.TipoOrden.Ascendente)
            lQry.OrdenBy(New AccesoDatos.TField("B", "Nivel1_Nombre"), AccesoDatos.TipoOrden.Ascendente)
            lQry.OrdenBy(New AccesoDatos.TField("C", "Nivel2_Nombre"), AccesoDatos.TipoOrden.Ascendente)
            lQry.OrdenBy(New AccesoDatos.TField("D", "Nivel3_Nombre"), AccesoDatos.TipoOrden.Ascendente)
            lQry.OrdenBy(New AccesoDatos.TField("E", "Suc_Nombre"), AccesoDatos.TipoOrden.Ascendente)


            ' This Open reuses lQry for the main query; the lookup's result was already read into
            ' lRol_Padre.
            If lQry.Open Then
                ' _Eof is True when the query returned no rows, so an empty but successful load
                ' still returns True.
                _Eof = lQry.RowCount <= 0
                ' Clear runs before the new table is added, so the dataset holds only this result;
                ' on failure it is skipped and the previous data stays.
                Clear()
                _Data.Tables.Add(lQry.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                ' Logs under the method's name, while the Catch logs under ex.Source instead.
                MENSAJES.Metodos.Save_Msg(Me, lQry.MSG_Error, "ObtenerSucursalesLocalizacion_x_Rol")
                _MsgError = lQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same parent-role lookup as the overload above, but it takes no company filter and reads
    ''' everything from the FN_Seg_EmpCadSuc_x_Rol function, which also yields a Marcada column.
    ''' </summary>
    Public Function ObtenerSucursalesLocalizacion_x_Rol(ByVal pRol_Id As Integer) As Boolean
        Try
            Dim lQry As AccesoDatos.TQuery

            Dim lRol_Padre As Integer = 0

            lQry = New AccesoDatos.TQuery(_Transaccion.Conexion)
            lQry.Selected(New AccesoDatos.TField("Rol_Padre"))
            lQry.From(New AccesoDatos.TFrom("Seg_Rol", True))
            lQry.Where(New AccesoDatos.TField("Rol_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pRol_Id))

            If lQry.Open Then
                ' Same fallback as above: if no role is found, lRol_Padre stays 0 and that value
                ' is passed to the function.
                If lQry.RowCount > 0 Then lRol_Padre = lQry.Data.Rows(0)("Rol_Padre")
            End If

            ' No From or Where is added to this query; the source is supplied only through the
            ' text of the last selected field.
            lQry = New AccesoDatos.TQuery(_Transaccion.Conexion)

            lQry.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Emp_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel1_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel1_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel2_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel2_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel3_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel3_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Suc_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Cadena_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Cadena_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "TipoSucursal_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "TipoSucursal_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Zona_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Zona_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Suc_Activo"))
            ' The FROM clause is put into the last field's text, so this field must stay last and
            ' every other field must use alias A. For example, with lRol_Padre 3 and pRol_Id 7 the
            ' text becomes "Marcada From FN_Seg_EmpCadSuc_x_Rol(3,7) A". Both integers are
            ' formatted into the SQL text rather than passed as query values.
            lQry.Selected(New AccesoDatos.TField("A", "Marcada " + String.Format("From FN_Seg_EmpCadSuc_x_Rol({0},{1}) A", lRol_Padre, pRol_Id)))

            ' Result handling is the same as in the first overload: replace the dataset only on
            ' success, and otherwise keep the earlier data and set _MsgError.
            If lQry.Open Then
                _Eof = lQry.RowCount <= 0
                Clear()
                _Data.Tables.Add(lQry.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, lQry.MSG_Error, "ObtenerSucursalesLocalizacion_x_Rol")
                _MsgError = lQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the branches for one user by reading the FN_Seg_EmpCadSuc_x_Usuario function; unlike
    ''' the role loaders, it does no parent lookup.
    ''' </summary>
    Public Function ObtenerSucursalesLocalizacion_x_Usuario(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim lQry As AccesoDatos.TQuery


            ' The columns match the role-function overload, so callers can read either result with
            ' the same column names.
            lQry = New AccesoDatos.TQuery(_Transaccion.Conexion)

            lQry.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Emp_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel1_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel1_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel2_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel2_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Nivel3_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Nivel3_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Suc_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Cadena_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Cadena_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "TipoSucursal_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "TipoSucursal_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Zona_Id"))
            lQry.Selected(New AccesoDatos.TField("A", "Zona_Nombre"))

            lQry.Selected(New AccesoDatos.TField("A", "Suc_Activo"))
            ' As in the role overload, the function call and its alias A travel inside the last
            ' field's text. For example, pUsuario_Id 15 gives "Marcada From
            ' FN_Seg_EmpCadSuc_x_Usuario(15) A".
            lQry.Selected(New AccesoDatos.TField("A", "Marcada " + String.Format("From FN_Seg_EmpCadSuc_x_Usuario({0}) A", pUsuario_Id)))

            If lQry.Open Then
                ' An empty result sets _Eof to True but still counts as success.
                _Eof = lQry.RowCount <= 0
                Clear()
                _Data.Tables.Add(lQry.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                ' A failed Open leaves the previously loaded table in place, so callers should
                ' check the return value before reading the data.
                MENSAJES.Metodos.Save_Msg(Me, lQry.MSG_Error, "ObtenerSucursalesLocalizacion_x_Usuario")
                _MsgError = lQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
