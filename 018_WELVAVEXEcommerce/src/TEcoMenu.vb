' Builds a two-level store menu for one company and branch from the article catalogue, reading
' only and never writing. Lista looks up the branch through TEcoSucursal on this object's
' connection and uses its TipoMenu to choose a builder: 1 gives category over subcategory, 2 gives
' department over category. Each builder composes one TQuery over Eco_Articulo with three left
' joins, filters, grouping and ordering, then maps each result row to a TRegEcoMenu holding a
' single TRegEcoSubMenu. Errors end in Nothing, with the text kept in _MsgError; caught exceptions
' also go to Save_Msg. The inherited write and list overrides all return False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TEcoMenu
    Inherits TManagerTable

#Region "Propiedades"
    ''' <summary>
    ''' Record buffer for the manager; Record_Load resets it through Initialize rather than
    ''' replacing the instance.
    ''' </summary>
    Private _Cols As TRegEcoMenu = New TRegEcoMenu

    Public Property Col() As TRegEcoMenu
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoMenu)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Inicialización"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Lógica"
    ''' <summary>
    ''' Returns Nothing when the branch is missing, when TipoMenu is neither 1 nor 2, or on an
    ''' exception; only the missing-branch and exception paths set _MsgError.
    ''' </summary>
    Public Function Lista(ByVal pEmpresaID As Integer, ByVal pSucursalID As Integer) As List(Of TRegEcoMenu)
        Try
            ' The branch lookup shares this manager's connection, so it runs inside the same
            ' _Transaccion.
            Dim Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            Sucursal.Col.Emp_Id = pEmpresaID
            Sucursal.Col.Suc_Id = pSucursalID

            ' ListKey fills Sucursal.Col from the keys set above; TipoMenu is read only after it
            ' succeeds.
            If Sucursal.ListKey() Then
                If Sucursal.Col.TipoMenu = 1 Then
                    Return Obtener_Menu_Categoria(pEmpresaID, pSucursalID)
                ElseIf Sucursal.Col.TipoMenu = 2 Then
                    Return Obtener_Menu_Departamento(pEmpresaID, pSucursalID)
                End If
            Else
                _MsgError = "No se encontró una sucursal con el identificador " & pSucursalID
            End If

            ' Reached when TipoMenu matched neither case or the branch was not found.
            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a flat list with one entry per distinct category and subcategory pair, not a tree.
    ''' For example, category 3 with subcategories 1 and 2 yields two entries with ID 3, each
    ''' holding one SubMenu. Callers must merge adjacent entries themselves.
    ''' </summary>
    Private Function Obtener_Menu_Categoria(ByVal pEmpresaID As Integer, ByVal pSucursalID As Integer) As List(Of TRegEcoMenu)
        Try
            Dim Menu As List(Of TRegEcoMenu) = New List(Of TRegEcoMenu)

            ' Binds each article to its row for pSucursalID in the per-branch table. The WHERE on
            ' AxS_Activo_Venta added below rejects rows where that join found nothing, so in
            ' effect only articles active for sale at this branch survive.
            Dim Join1 = New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "AxS", True)
            Join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            Join1.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalID))
            Join1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            Join1.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' Category is matched on company and category id together, so ids are only unique
            ' within a company.
            Dim Join2 = New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C", True)
            Join2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Join2.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            ' Subcategory is keyed by company, category and subcategory, so the same subcategory
            ' id may repeat under different categories.
            Dim Join3 = New TJoin(TTipoJoin.Left, "Eco_SubCategoria_Articulo", "S", True)
            Join3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Join3.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("S", "Categoria_Id"))
            Join3.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))

            Dim TQ_Searh As TQuery = New TQuery(_Transaccion.Conexion)
            TQ_Searh.Selected(New TField("A", "Categoria_Id"))
            ' The display name prefers the title label and falls back to the plain name. A NULL
            ' label also fails the <> test, so it falls back too.
            TQ_Searh.Selected(New TField("", "CASE WHEN C.Categoria_Etiqueta_Titulo <> '' THEN C.Categoria_Etiqueta_Titulo ELSE C.Categoria_Nombre END", "Categoria_Nombre"))
            TQ_Searh.Selected(New TField("C", "Categoria_Imagen_Menu"))
            TQ_Searh.Selected(New TField("C", "Categoria_Imagen_Header"))
            TQ_Searh.Selected(New TField("A", "SubCategoria_Id"))
            TQ_Searh.Selected(New TField("", "CASE WHEN S.SubCategoria_Etiqueta_Titulo <> '' THEN S.SubCategoria_Etiqueta_Titulo ELSE S.SubCategoria_Nombre END", "SubCategoria_Nombre"))
            TQ_Searh.From(New TFrom("Eco_Articulo", "A", True))
            TQ_Searh.From(Join1)
            TQ_Searh.From(Join2)
            TQ_Searh.From(Join3)

            TQ_Searh.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaID))
            TQ_Searh.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Mayor, New TValue("''"))
            TQ_Searh.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            TQ_Searh.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.En, New TConjunto("'CB', 'BU'"))
            ' Filtering on a column of C in WHERE also drops articles with no matching category
            ' row, despite the left join.
            TQ_Searh.Where(New TField("C", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            TQ_Searh.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            ' Stock filtering is split over two WhereOR calls: the first pairs flag value 1 with
            ' Articulo_Existencia_Eco = 1, the second names flag value 0 alone. Their trailing
            ' True/False arguments are passed straight to TQuery.
            TQ_Searh.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing),
                             New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing), True)
            TQ_Searh.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing), Nothing, False)

            ' Every non-aggregated column is grouped, including the raw name and label inside the
            ' CASE expressions, as SQL requires; this collapses many articles into one row per
            ' pair.
            TQ_Searh.GroupBy("A", "Categoria_Id")
            TQ_Searh.GroupBy("C", "Categoria_Nombre")
            TQ_Searh.GroupBy("C", "Categoria_Etiqueta_Titulo")
            TQ_Searh.GroupBy("C", "Categoria_Imagen_Menu")
            TQ_Searh.GroupBy("C", "Categoria_Imagen_Header")
            TQ_Searh.GroupBy("A", "SubCategoria_Id")
            TQ_Searh.GroupBy("S", "SubCategoria_Nombre")
            TQ_Searh.GroupBy("S", "SubCategoria_Etiqueta_Titulo")

            ' Sorting uses the raw names, not the displayed labels. An entry with a title label
            ' therefore still sorts by its plain name, and one category's rows end up adjacent.
            TQ_Searh.OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
            TQ_Searh.OrdenBy("S", "SubCategoria_Nombre", TipoOrden.Ascendente)

            ' A failed Open gives Nothing, while an Open with no matching rows gives an empty
            ' list; callers can tell these apart.
            If TQ_Searh.Open() Then
                For Each Row As DataRow In TQ_Searh.Data.Rows
                    Dim Reg = New TRegEcoMenu()
                    ' Values are copied from the row without conversion checks; any failure in
                    ' this loop goes to the Catch and discards the partial list.
                    Reg.ID = Row.Item("Categoria_Id")
                    Reg.Nombre = Row.Item("Categoria_Nombre")
                    ' Tipo 1 matches the TipoMenu value that selected this builder.
                    Reg.Tipo = 1
                    Reg.Imagen_Menu = Row.Item("Categoria_Imagen_Menu")
                    Reg.Imagen_Header = Row.Item("Categoria_Imagen_Header")

                    Dim SubReg = New TRegEcoSubMenu()
                    SubReg.ID = Row.Item("SubCategoria_Id")
                    SubReg.Nombre = Row.Item("SubCategoria_Nombre")
                    Reg.SubMenu = SubReg

                    Menu.Add(Reg)
                Next
            Else
                Menu = Nothing
            End If

            Return Menu
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the category builder, one level up. Entries are departments, each holding one
    ''' category, one entry per distinct department and category pair.
    ''' </summary>
    Private Function Obtener_Menu_Departamento(ByVal pEmpresaID As Integer, ByVal pSucursalID As Integer) As List(Of TRegEcoMenu)
        Try
            Dim Menu As List(Of TRegEcoMenu) = New List(Of TRegEcoMenu)

            Dim Join1 = New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "AxS", True)
            Join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            Join1.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalID))
            Join1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            Join1.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            Dim Join2 = New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C", True)
            Join2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Join2.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            ' Departments are matched on company and department id only; the category join stays
            ' independent of the department.
            Dim Join3 = New TJoin(TTipoJoin.Left, "Eco_Departamento", "D", True)
            Join3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Join3.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))

            Dim TQ_Searh As TQuery = New TQuery(_Transaccion.Conexion)
            TQ_Searh.Selected(New TField("A", "Depto_Id"))
            TQ_Searh.Selected(New TField("", "CASE WHEN D.Depto_Etiqueta_Titulo <> '' THEN D.Depto_Etiqueta_Titulo ELSE D.Depto_Nombre END", "Depto_Nombre"))
            TQ_Searh.Selected(New TField("D", "Depto_Imagen_Menu"))
            TQ_Searh.Selected(New TField("D", "Depto_Imagen_Header"))
            TQ_Searh.Selected(New TField("A", "Categoria_Id"))
            TQ_Searh.Selected(New TField("", "CASE WHEN C.Categoria_Etiqueta_Titulo <> '' THEN C.Categoria_Etiqueta_Titulo ELSE C.Categoria_Nombre END", "Categoria_Nombre"))
            TQ_Searh.From(New TFrom("Eco_Articulo", "A", True))
            TQ_Searh.From(Join1)
            TQ_Searh.From(Join2)
            TQ_Searh.From(Join3)

            TQ_Searh.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaID))
            TQ_Searh.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Mayor, New TValue("''"))
            TQ_Searh.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            TQ_Searh.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.En, New TConjunto("'CB', 'BU'"))
            TQ_Searh.Where(New TField("C", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' Both the category and the department must be active. These WHERE tests also drop
            ' articles lacking either row.
            TQ_Searh.Where(New TField("D", "Depto_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            TQ_Searh.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            TQ_Searh.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing),
                             New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing), True)
            TQ_Searh.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing), Nothing, False)

            ' Grouping again lists every selected base column so each department and category pair
            ' appears once.
            TQ_Searh.GroupBy("A", "Depto_Id")
            TQ_Searh.GroupBy("D", "Depto_Nombre")
            TQ_Searh.GroupBy("D", "Depto_Etiqueta_Titulo")
            TQ_Searh.GroupBy("D", "Depto_Imagen_Menu")
            TQ_Searh.GroupBy("D", "Depto_Imagen_Header")
            TQ_Searh.GroupBy("A", "Categoria_Id")
            TQ_Searh.GroupBy("C", "Categoria_Nombre")
            TQ_Searh.GroupBy("C", "Categoria_Etiqueta_Titulo")

            ' Rows sort by department name before category name, so entries of one department are
            ' adjacent.
            TQ_Searh.OrdenBy("D", "Depto_Nombre", TipoOrden.Ascendente)
            TQ_Searh.OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)

            ' Nothing on failed Open, empty list when nothing matched.
            If TQ_Searh.Open() Then
                For Each Row As DataRow In TQ_Searh.Data.Rows
                    Dim Reg = New TRegEcoMenu()
                    Reg.ID = Row.Item("Depto_Id")
                    Reg.Nombre = Row.Item("Depto_Nombre")
                    ' Tipo 2 matches the TipoMenu value that selected this builder.
                    Reg.Tipo = 2
                    Reg.Imagen_Menu = Row.Item("Depto_Imagen_Menu")
                    Reg.Imagen_Header = Row.Item("Depto_Imagen_Header")

                    Dim SubReg = New TRegEcoSubMenu()
                    SubReg.ID = Row.Item("Categoria_Id")
                    SubReg.Nombre = Row.Item("Categoria_Nombre")
                    Reg.SubMenu = SubReg

                    Menu.Add(Reg)
                Next
            Else
                Menu = Nothing
            End If

            Return Menu
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

#Region "Independientes"
    ''' <summary>
    ''' Insert, Modify and Remove return False without touching the database, so the menu cannot be
    ''' written through this manager.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Unlike TEcoSucursal in Lista, ListKey here never loads a row; Lista is the only way to read
    ''' menu data.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Generic filtered listing is also disabled, always returning False.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return False
    End Function
#End Region

#Region "Dependientes"
    ''' <summary>
    ''' Clears the record buffer when the base class asks for a load.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Constant 1, since no rows are ever inserted through this class.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

End Class
