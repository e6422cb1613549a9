' Maintains rows of the Monedero_Plan_Articulos table, each keyed by company, Monedero_Id and
' article and carrying a Monedero_Porcentaje and an update timestamp. Every method takes its key
' and values from the shared _Cols record, so callers fill Col before calling Insert, Modify,
' Remove or Lista. All SQL runs on the connection of _Transaccion. Ejecutar_Articulos_Wizard is
' the bulk path. Inside one transaction it re-prices the plan's existing rows that match a filter,
' inserts the matching catalog articles, and then stamps the plan, its TMonederoPlanSucursal rows
' and the detail rows with one shared date. Failures go to Save_Msg and are kept in _MsgError for
' the caller.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Torverix
Imports Welvavex.Parametros
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Precio
Imports System.Security.Cryptography
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES


''' <summary>
''' Works on one plan/article key at a time, and that key is whatever Col holds when a method runs.
''' </summary>
Public Class TMonederoPlanArticulo
    Inherits TManagerTable
    ''' <summary>
    ''' Shared by every method. Insert writes all four values, Modify, Remove, Lista and
    ''' ExisteArticulo filter on its key columns, and the wizard reads only Monedero_Id and
    ''' Empresa_Id from it.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanArticulo
    Dim _Bitacora As New TBitacoraSQL
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The record set here supplies the key and percentage for every later call until it is
    ''' replaced.
    ''' </summary>
    Public Property Col() As TRegMonederoPlanArticulo
        Set(ByVal value As TRegMonederoPlanArticulo)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    Protected Overrides Function GetNext_Identity() As Int64

    End Function

    ''' <summary>
    ''' Adds one row from _Cols and returns True only if the INSERT runs. The builder's error text
    ''' is logged and kept in _MsgError, and exceptions are handled the same way, so the caller
    ''' always gets a Boolean rather than an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            With Sql
                .Table = "Monedero_Plan_Articulos"
                .Into("Emp_Id", New TValue(_Cols.Empresa_Id))
                .Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Monedero_Porcentaje", New TValue(_Cols.Porcentaje))
                ' The timestamp is taken from the clock at the time of the call, not from a value
                ' in _Cols.
                .Into("Monedero_Fec_Actualizacion", New TValue(Now))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean


    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    ''' <summary>
    ''' Changes only the percentage and timestamp of the row matching all three key columns. Returns
    ''' True whenever the UPDATE runs, even if no row matched the key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            With Sql
                .Table = "Monedero_Plan_Articulos"
                .SetValue("Monedero_Porcentaje", New TValue(_Cols.Porcentaje))
                .SetValue("Monedero_Fec_Actualizacion", New TValue(Now))
                ' All three conditions together select at most one row of the composite key.
                ' Dropping one would re-price every article of the plan or company.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Writes one deletion-log entry for each matching row before deleting, so each deleted row
    ''' leaves a trace.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            ' Takes the same connection as the delete, so the log entries and the delete run on
            ' one connection.
            Dim Bita As New TBitTablaBorrar(Me._Transaccion.Conexion)
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("Monedero_Id"))
                .From(New TFrom("Monedero_Plan_Articulos", "A"))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                ' An open failure becomes an exception so the catch block logs it under "Remove"
                ' and nothing is deleted.
                If Not .Open Then Throw New Exception(.MSG_Error)

            End With
            ' If no row matches the key, no log entry is written, but the DELETE below still runs
            ' and affects nothing. With a full key this loop runs at most once.
            For Each fila As DataRow In Sql.Data.Rows
                Bita.Col.Tabla_Nombre = "Monedero_Plan_Articulos"
                Bita.Col.Consecutivo = fila.Item("Monedero_Id")
                ' A failed log insert aborts before the DELETE, so a row is never removed without
                ' its log entry.
                If Not Bita.Insert Then Throw New Exception(Bita.MSG_Error)
            Next

            ' The delete uses the same three conditions as the query above, so it removes exactly
            ' the rows that were just logged.
            Dim Del As New TDelete(Me._Transaccion.Conexion)
            With Del
                .Table = "Monedero_Plan_Articulos"
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the articles of the plan in _Cols for its company, with each article's name from the
    ''' Articulo table. An empty list means no articles, and Nothing means the query failed, so
    ''' callers must tell the two apart.
    ''' </summary>
    Public Function Lista() As List(Of TRegMonederoPlanArticulo)
        Try
            Dim Lst As New List(Of TRegMonederoPlanArticulo)
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Monedero_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Monedero_Porcentaje"))
                .From(New TFrom("Monedero_Plan_Articulos", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                ' These two conditions link plan rows to catalog articles by article and company.
                ' An article missing from Articulo is therefore left out of the result.
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                If Not .Open Then Throw New Exception(.MSG_Error)
                ' The built records carry only Monedero_Id, Articulo_Id, Articulo_Nombre and
                ' Porcentaje, and Empresa_Id is left at its default.
                If .Data.Rows.Count > 0 Then
                    Lst = (From DtRow In .Data.Rows
                           Select New TRegMonederoPlanArticulo With {
                               .Monedero_Id = DtRow("Monedero_Id"),
                               .Articulo_Id = DtRow("Articulo_Id"),
                               .Articulo_Nombre = DtRow("Articulo_Nombre"),
                               .Porcentaje = DtRow("Monedero_Porcentaje")
                              }).ToList
                End If

                Return Lst
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks whether an article is already in a plan, with the key given as arguments instead of
    ''' from _Cols.
    ''' </summary>
    Private Function YaFueAgregado(pEmpId As Integer, pMonederoId As Integer, pArticuloId As String) As Boolean

        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Articulo_id"))
                .From(New TFrom("Monedero_Plan_Articulos", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonederoId))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
                ' A failed query also returns False, so "not present" and "could not check" look
                ' the same to the caller. _MsgError is not set here.
                If Not .Open Then
                    Save_Msg(Me, .MSG_Error, "YaFueAgregado")
                    Return False
                Else
                    Return If(.RowCount > 0, True, False)

                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    Public Function Ejecutar_Articulos_Wizard(pPorcentaje As Double, Param As ParamFilter) As Boolean


        Try
            ' Captured once so that the plan header, its branch rows and every detail row end with
            ' the same timestamp.
            Dim mFechaAct = Now
            ' The transaction opens before any builder is created. Every exit path below must
            ' commit or roll back.
            _Transaccion.BeginTransaction()
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Dim Reg As New TRegParamGenerales
            Dim Param_Gen As New TParametrosGeneral(_Transaccion.Conexion)
            Dim Mon As New TMonederoPlan(_Transaccion.Conexion)
            Mon.Col.Monedero_id = _Cols.Monedero_Id
            Mon.Col.Emp_id = _Cols.Empresa_Id

            ' If loading fails, Reg keeps the values of a newly built TRegParamGenerales.
            ' SubNivelesCategoria then decides which category levels are joined.
            If Param_Gen.Load Then Reg = Param_Gen.Param
            ' Joins Articulo A to the plan rows aliased B in the UPDATE. Every later category join
            ' hangs off A through A1.
            Dim TmpArticulos As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            With TmpArticulos
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            End With
            ' The category joins form a chain A1 to B1 to C1 to D1 to E1, each keyed to the
            ' previous alias. They must be added to a query in that order, and a deeper level can
            ' only be added if all the levels above it are present.
            Dim TmpArticulosCat1 As New TJoin(TTipoJoin.Left, "Categoria_Articulo", "A1", True)
            With TmpArticulosCat1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("A1", "Emp_Id"))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A1", "Categoria_Id"))

            End With

            Dim TmpArticulosCat2 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "B1", True)
            With TmpArticulosCat2
                .Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))

            End With
            Dim TmpArticulosCat3 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "C1", True)
            With TmpArticulosCat3
                .Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                .Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))

            End With
            Dim TmpArticulosCat4 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "D1", True)
            With TmpArticulosCat4
                .Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                .Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                .Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                .Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))

            End With
            Dim TmpArticulosCat5 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "E1", True)
            With TmpArticulosCat5
                .Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                .Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                .Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                .Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                .Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
            End With

            ' This is an inner join, so when it is used only articles that have a row for one of
            ' the chosen suppliers are updated.
            Dim TmpArticulosProv As New TJoin(TTipoJoin.Inner, "Articulo_X_Proveedor", "C", True)

            With TmpArticulosProv
                .Where(New TField("C", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With


            ' Step one re-prices rows of this plan that already exist. Articles not yet in the
            ' plan are added by the insert further down.
            With Upd
                .Table = "Monedero_Plan_Articulos"
                .SetValue("Monedero_Porcentaje", New TValue(pPorcentaje))
                .SetValue("Monedero_Fec_Actualizacion", New TValue(Now))

                ' The plan table is both the UPDATE target and the source aliased B, so the WHERE
                ' conditions on B choose which target rows change.
                .From(New TFrom("Monedero_Plan_Articulos", "B", True))
                .From(TmpArticulos)
                .From(TmpArticulosCat1)
                .From(TmpArticulosCat2)

                ' Category levels 3 to 5 are joined only when the configured depth reaches them.
                ' For example, with SubNivelesCategoria = 4, C1 and D1 are joined and E1 is not.
                If Not (Reg.SubNivelesCategoria < 3) Then .From(TmpArticulosCat3)
                If Not (Reg.SubNivelesCategoria < 4) Then .From(TmpArticulosCat4)
                If Not (Reg.SubNivelesCategoria < 5) Then .From(TmpArticulosCat5)

                If Param.Proveedores <> "Todos" Then
                    .From(TmpArticulosProv)
                End If

                ' The company comes from Param.Empresa while the plan id comes from Col, and the
                ' date updates below use _Cols.Empresa_Id. All of these must name the same
                ' company.
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("B", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Col.Monedero_Id))
                ' Ties each article to the deepest joined category level by matching its full
                ' category path. With depth 3, A must match C1 on company, category, SubCategoria
                ' and SubCategoria2. For any depth other than 2 to 5, no article-to-category
                ' condition is added.
                Select Case Reg.SubNivelesCategoria
                    Case 5
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                        .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                    Case 4
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                    Case 3
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                    Case 2
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                End Select

                ' Each filter applies only when its parameter is not the sentinel. Article ids go
                ' through TConjuntoString while houses, categories and suppliers go through
                ' TConjunto.
                If Param.Casas <> "Todas" Then .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
                If Param.Articulos <> "Todos" Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                ' The category filter is applied to the Consecutivo of the deepest joined level,
                ' so Param.Categorias must hold values of that level. With any depth outside 2 to
                ' 5, this filter is skipped.
                If Param.Categorias <> "Todas" Then
                    Select Case Reg.SubNivelesCategoria
                        Case 5
                            .Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 4
                            .Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 3
                            .Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 2
                            .Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    End Select
                End If


                ' Success does not commit here, because the insert and the date updates still have
                ' to run in the same transaction.
                If .Execute() Then
                    .Clear()

                Else
                    Save_Msg(Me, .MSG_Error, "Actualizar_Monedero_Plan_Articulos")
                    _MsgError = .MSG_Error
                    ' On failure the transaction is rolled back before returning, since the catch
                    ' block is not reached on this path.
                    _Transaccion.RollBack()
                    Return False
                End If
            End With

            ' Inner join from article A to the plan rows C of this plan, used as the source of the
            ' insert below.
            Dim TmpjMPA As New TJoin(TTipoJoin.Inner, "Monedero_Plan_Articulos", "C", True)
            With TmpjMPA
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                .Where(New TField("C", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Col.Monedero_Id))

            End With

            Dim TmpjMPA2 As New TJoin(TTipoJoin.Inner, "Monedero_Plan_Articulos", "C", True)
            With TmpjMPA2
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                .Where(New TField("C", "Monedero_id"), OperadoresFiltros.Igual, New TValue(Col.Monedero_Id))

            End With

            ' Builds the SELECT that feeds the INSERT, listing article id, name and
            ' external-service flag under the aliases Id, Nombre and Servicio_externo.
            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' Articulo A is joined to the deepest category level by the same path conditions used
            ' in the UPDATE. Here, though, the conditions live on the join itself and not in the
            ' WHERE clause.
            Dim TmpAu As New TJoin(TTipoJoin.Left, "Articulo", "A", True)

            Select Case Reg.SubNivelesCategoria
                Case 5
                    TmpAu.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                    TmpAu.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                Case 4
                    TmpAu.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                    TmpAu.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                Case 3
                    TmpAu.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                    TmpAu.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))

                Case 2
                    TmpAu.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    TmpAu.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                    TmpAu.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End Select

            ' The two branches differ only in the supplier restriction and in DISTINCT. The
            ' category chain, the filters and the plan join are the same.
            If Param.Proveedores <> "Todos" Then
                With Sql
                    ' An article linked to more than one chosen supplier would otherwise come out
                    ' once per supplier row. For example, an article with suppliers 3 and 7 both
                    ' chosen gives two rows before DISTINCT and one after it, so the insert does
                    ' not repeat the article.
                    .Distinct = True
                    .Selected(New TField("A", "Articulo_Id", "Id"))
                    .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                    .Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                    ' Categoria_Articulo A1 is the starting table here, so the chain order is A1,
                    ' then B1 through E1, then A.
                    .From(New TFrom("Categoria_Articulo", "A1", True))
                    .From(TmpArticulosCat2)
                    If Not (Reg.SubNivelesCategoria < 3) Then .From(TmpArticulosCat3)
                    If Not (Reg.SubNivelesCategoria < 4) Then .From(TmpArticulosCat4)
                    If Not (Reg.SubNivelesCategoria < 5) Then .From(TmpArticulosCat5)

                    .From(TmpAu)
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


                    If Param.Casas <> "Todas" Then .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
                    If Param.Categorias <> "Todas" Then
                        Select Case Reg.SubNivelesCategoria
                            Case 5
                                .Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 4
                                .Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 3
                                .Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 2
                                .Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        End Select
                    End If

                    If Param.Articulos <> "Todos" Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(""))
                    .Where(New TField("C", "Monedero_id"), OperadoresFiltros.Diferente, New TValue(Col.Monedero_Id))

                    .From(TmpjMPA)


                    ' Supplier links are joined as alias B with conditions in WHERE. Only articles
                    ' of the listed suppliers remain.
                    .From(New TFrom("Articulo_X_Proveedor", "B", True))
                    .Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                End With
            Else
                ' Without a supplier filter no supplier table is joined, so each article comes out
                ' at most once per category match and DISTINCT is not set.
                With Sql
                    .Selected(New TField("A", "Articulo_Id", "Id"))
                    .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                    .Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))
                    .From(New TFrom("Categoria_Articulo", "A1", True))
                    .From(TmpArticulosCat2)
                    If Not (Reg.SubNivelesCategoria < 3) Then .From(TmpArticulosCat3)
                    If Not (Reg.SubNivelesCategoria < 4) Then .From(TmpArticulosCat4)
                    If Not (Reg.SubNivelesCategoria < 5) Then .From(TmpArticulosCat5)

                    .From(TmpAu)
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


                    If Param.Casas <> "Todas" Then .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
                    If Param.Categorias <> "Todas" Then
                        Select Case Reg.SubNivelesCategoria
                            Case 5
                                .Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 4
                                .Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 3
                                .Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                            Case 2
                                .Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        End Select
                    End If

                    If Param.Articulos <> "Todos" Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(""))
                    .Where(New TField("C", "Monedero_id"), OperadoresFiltros.Diferente, New TValue(_Cols.Monedero_Id))

                    .From(TmpjMPA)

                End With
            End If

            ' Step two inserts one plan row per selected article, with the company and plan id
            ' from the arguments and _Cols, the article id from the subquery column Id, and
            ' pPorcentaje.
            Dim UpdIns As New TInsert(_Transaccion.Conexion)

            If Param.Proveedores = "Todos" Then
                With UpdIns
                    .Clear()
                    .Table = "Monedero_Plan_Articulos"
                    ' Wraps the SELECT as derived table "tmp", so the inserted article ids come
                    ' from the query and not from fixed values.
                    .From(New TFrom(Sql, "tmp"))
                    .Into("Emp_id", New TValue(Param.Empresa))
                    .Into("Monedero_id", New TValue(_Cols.Monedero_Id))
                    .Into("Articulo_Id", New TField("tmp", "Id"))
                    .Into("Monedero_Porcentaje", New TValue(pPorcentaje))
                    .Into("Monedero_Fec_Actualizacion", New TValue(Now))

                    ' A failed insert throws, which rolls back the earlier UPDATE in the catch
                    ' block.
                    If Not .Execute Then Throw New Exception(.MSG_Error)
                End With
            Else
                With UpdIns
                    .Clear()
                    .Table = "Monedero_Plan_Articulos"
                    .From(New TFrom(Sql, "tmp"))
                    .Into("Emp_id", New TValue(Param.Empresa))
                    .Into("Monedero_id", New TValue(_Cols.Monedero_Id))
                    .Into("Articulo_Id", New TField("tmp", "Id"))
                    .Into("Monedero_Porcentaje", New TValue(pPorcentaje))
                    .Into("Monedero_Fec_Actualizacion", New TValue(Now))
                    If Not .Execute Then Throw New Exception(.MSG_Error)
                End With
            End If
            ' Step three stamps the plan header with the shared date, and a failure throws to undo
            ' everything done so far.
            If Not Mon.Modificar_Fecha_Monedero(mFechaAct) Then Throw New Exception(Mon.MSG_Error)


            Mon.Col.Emp_id = _Cols.Empresa_Id
            ' The branch-level rows of the same plan and company get the same date inside the same
            ' transaction.
            Dim MonSuc As New TMonederoPlanSucursal(_Transaccion.Conexion)

            MonSuc.Col.Monedero_Id = _Cols.Monedero_Id
            MonSuc.Col.Empresa_Id = _Cols.Empresa_Id

            If Not MonSuc.Modificar_Sucursal_Monedero(mFechaAct) Then Throw New Exception(MonSuc.MSG_Error)


            ' Modificar_Detalle_Monedero leaves its error in _MsgError and does not log it, so the
            ' message is passed on here through the exception.
            If Not Modificar_Detalle_Monedero(mFechaAct) Then Throw New Exception(_MsgError)
            ' The commit comes only after the update, the insert and all three date stamps have
            ' succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The rollback undoes every step taken since BeginTransaction, including the
            ' re-pricing and the inserted rows.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the timestamp of every row of the plan for the company in _Cols, not only the
    ''' rows the wizard touched. This replaces the per-statement Now values with pFecha_Act. Errors
    ''' are only stored in _MsgError, and the caller is expected to report them.
    ''' </summary>
    Private Function Modificar_Detalle_Monedero(pFecha_Act As Date) As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            With Sql
                .Table = "Monedero_Plan_Articulos"

                .SetValue("Monedero_Fec_Actualizacion", New TValue(pFecha_Act))
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                .Where(New TField("Monedero_id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Entry point for the wizard. Note that it takes the filter first and the percentage second,
    ''' the reverse of Ejecutar_Articulos_Wizard. It turns a False result into an exception carrying
    ''' _MsgError.
    ''' </summary>
    Public Function Salvar_Articulos_Wizard(pParam As ParamFilter, pPorcentaje As Double) As Boolean
        Try

            If Not Ejecutar_Articulos_Wizard(pPorcentaje, pParam) Then Throw New Exception(_MsgError)


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Ejecutar_Articulos_Wizard has already rolled back by the time control reaches here,
            ' so this rollback runs on a transaction that has already been ended.
            _Transaccion.RollBack()

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports whether the article is in the plan in _Cols for its company. A failed query logs,
    ''' sets _MsgError and returns False.
    ''' </summary>
    Private Function ExisteArticulo(pArticulo_Id As String) As Boolean
        Dim Existe As Boolean = False
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("Monedero_Plan_Articulos", "A", True))
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa_Id))
                If .Open Then
                    ' Any matching row counts. The composite key allows at most one.
                    Existe = If(.RowCount > 0, True, False)
                Else
                    Save_Msg(Me, .MSG_Error, "Existe Articulo")
                    _MsgError = .MSG_Error
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        ' Existe starts as False, so both an exception and a failed open return False.
        Return Existe
    End Function
End Class
