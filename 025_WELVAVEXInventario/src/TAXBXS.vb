' Reads article stock, price and cost data for a company's branches and warehouses, building each
' SQL statement with the TQuery, TJoin and TField builders and placing the result tables in the
' inherited _Data set. Each lookup first passes the requested article through
' Determina_Equivalente, so an article listed as an equivalent is queried under the id it maps to.
' The key-based methods take their filters from the shared _Cols record, and ListKey and
' ListKeyXSucursal copy the first result row back into it through Record_Load. List instead takes
' a ParamFilter and widens or narrows the set of branches using parameters read for the branch's
' chain. The query methods record failures through Save_Msg and _MsgError and report them to the
' caller as a False return rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TAXBXS
    Inherits TManagerTable


    ''' <summary>
    ''' Shared record that carries the keys in (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id) for the
    ''' key-based methods and carries loaded values out after Record_Load. ListKey, ListKeyXSucursal
    ''' and AXBXS_Consulta_Compras overwrite its Articulo_Id with the equivalent id.
    ''' </summary>
    Private _Cols As New TRegAXBXS
    ''' <summary>
    ''' Passes the connection to the base class; every query below is opened on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Assigning through the setter swaps the instance that every method reads its keys from and
    ''' that Record_Load writes into.
    ''' </summary>
    Public Property Col As TRegAXBXS
        Get
            Return _Cols
        End Get
        Set(value As TRegAXBXS)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Lists, for one article, each branch and warehouse row with stock, committed quantity, price,
    ''' current cost, in-transit quantity and the Obtener_Vales value. It first reads the requested
    ''' branch to learn its chain and levels, then reads two chain parameters that set how wide the
    ''' branch scope is, and finally builds and opens the main query.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        ' Any exception here ends in the Catch with False, including a CInt on a null Cadena_Id.
        Try
            Dim Sql_Cadena_x_Pais As String = Nothing
            Dim Sql_Nivel_Pais As String = Nothing
            ' Fetches only the requested branch row. Its Cadena_Id and Nivel1_Id to Nivel3_Id are
            ' reused below, both to read the chain parameters and as filter values.
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("Cadena_Id"))
            Consulta.Selected(New TField("Nivel1_Id"))
            Consulta.Selected(New TField("Nivel2_Id"))
            Consulta.Selected(New TField("Nivel3_Id"))
            Consulta.From(New TFrom("Sucursal", True))
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Consulta.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Reads Parametro_Valor rows from Parametro_Generales by a name match on "Nivel". They
            ' are compared by position below against the chain's Consulta_Existencia_Ubicacion
            ' value.
            Dim Consulta_x_Parametro As New TQuery(_Transaccion.Conexion)
            Consulta_x_Parametro.Selected(New TField("Parametro_Valor"))
            Consulta_x_Parametro.From(New TFrom("Parametro_Generales", True))
            Consulta_x_Parametro.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Parecido, New TField("Nivel"))
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    Dim Parametro As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
                    ' Both parameter values are read for the chain of the first branch row.
                    ' Consulta_Existencia_Relacion yields the scope keyword (EMP, CAD or SUC) that
                    ' is matched in the Select Case further down.
                    Sql_Cadena_x_Pais = Parametro.ParametroValor(Param.Empresa, CInt(Consulta.Data.Rows(0).Item("Cadena_Id")), "Consulta_Existencia_Relacion")
                    Sql_Nivel_Pais = Parametro.ParametroValor(Param.Empresa, CInt(Consulta.Data.Rows(0).Item("Cadena_Id")), "Consulta_Existencia_Ubicacion")

                    Dim oQuery As New TQuery(_Transaccion.Conexion)
                    ' The article id is swapped for its equivalent before it goes into the
                    ' Articulo_x_Sucursal join and the final Where, so both filters use the same
                    ' id.
                    Param.Articulo = Determina_Equivalente(Param.Empresa, Param.Articulo)
                    ' Join conditions refer to alias S, the Sucursal table added by the first From
                    ' below. Inner joins drop any branch that lacks the warehouse row, the
                    ' article-per-branch row or the article-per-warehouse row.
                    Dim Join_SXB As New TJoin(TTipoJoin.Inner, "Bodega", "B", True)
                    Join_SXB.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    Join_SXB.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

                    Dim Join_AXS As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
                    Join_AXS.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))

                    ' Join_S ties AXS to the requested article, so only branches that carry the
                    ' article in Articulo_x_Sucursal survive the inner join.
                    Dim Join_S As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AXS", True)
                    Join_S.Where(New TField("AXS", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    Join_S.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                    Join_S.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))


                    Dim Join_B As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "AB", True)
                    Join_B.Where(New TField("AB", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    Join_B.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                    Join_B.Where(New TField("AB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
                    Join_B.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                    ' The purchase join is LEFT, so a warehouse without an Articulo_x_Compra row
                    ' still appears. Its AxC_Transito then comes back null and is turned into 0 by
                    ' the ISNULL column selected below.
                    Dim Join_C As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "AC", True)
                    Join_C.Where(New TField("AC", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    Join_C.Where(New TField("AC", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                    Join_C.Where(New TField("AC", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
                    Join_C.Where(New TField("AC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                    oQuery.Selected(New TField("S", "Suc_Id"))
                    oQuery.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
                    oQuery.Selected(New TField("B", "Bodega_Id"))
                    oQuery.Selected(New TField("B", "Bodega_Nombre"))
                    oQuery.Selected(New TField("A", "Articulo_Id"))
                    oQuery.Selected(New TField("A", "Articulo_Nombre"))
                    oQuery.Selected(New TField("AB", "AXB_Existencia", "Existencia"))
                    oQuery.Selected(New TField("AXS", "AXS_Precio1", "Precio"))
                    oQuery.Selected(New TField("AXS", "AxS_Costo_Actual", "Costo"))
                    oQuery.Selected(New TField("AB", "AxB_Comprometido", "Comprometido"))
                    ' Raw expression text rather than a qualified TField, so the unqualified
                    ' AxC_Transito must be unambiguous across all joined tables for the statement
                    ' to run.
                    oQuery.Selected(New TField("ISNULL(AxC_Transito,0) Transito"))
                    oQuery.Selected(New TField("A", "Articulo_Servicio_Externo"))
                    oQuery.Selected(New TField("A", "Articulo_Aplica_Lote"))
                    ' Param.Empresa is concatenated into the call text, while S.Suc_Id and
                    ' A.Articulo_Id come from each row, so the function is evaluated per branch
                    ' and article. A null result is reported as 0 in the Vales column.
                    oQuery.Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & Param.Empresa & ",S.Suc_Id,A.Articulo_Id)"), New TValue(0), "Vales"))

                    oQuery.From(New TFrom("Sucursal", "S", True))
                    oQuery.From(Join_SXB)
                    oQuery.From(Join_AXS)
                    oQuery.From(Join_S)
                    oQuery.From(Join_B)
                    oQuery.From(Join_C)

                    ' Sets the scope by keyword. "EMP" keeps every branch of the company except
                    ' Suc_Id 0, "CAD" keeps every branch in the same chain except Suc_Id 0, and
                    ' "SUC" keeps only the requested branch. Any other value, including Nothing,
                    ' adds no branch filter here.
                    Select Case Sql_Cadena_x_Pais
                        Case "EMP"
                            oQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            oQuery.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                        Case "CAD"
                            oQuery.Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Cadena_Id")))
                            oQuery.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                        Case "SUC"
                            oQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            oQuery.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                    End Select

                    ' Narrows by location level. If the chain's Consulta_Existencia_Ubicacion
                    ' value equals the first parameter row, branches must share Nivel1_Id with the
                    ' requested branch; a match on the second row also requires Nivel2_Id, and a
                    ' match on the third also requires Nivel3_Id. Case expressions are evaluated
                    ' in order and stop at the first match, so a later row is only read when the
                    ' earlier ones do not match. A value that matches none leaves the scope as set
                    ' above.
                    If Consulta_x_Parametro.Open Then
                        If Consulta_x_Parametro.RowCount > 0 Then
                            Select Case Sql_Nivel_Pais
                                Case Consulta_x_Parametro.Data.Rows(0).Item(0).ToString
                                    oQuery.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel1_Id")))
                                Case Consulta_x_Parametro.Data.Rows(1).Item(0).ToString
                                    oQuery.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel1_Id")))
                                    oQuery.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel2_Id")))
                                Case Consulta_x_Parametro.Data.Rows(2).Item(0).ToString
                                    oQuery.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel1_Id")))
                                    oQuery.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel2_Id")))
                                    oQuery.Where(New TField("S", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(Consulta.Data.Rows(0).Item("Nivel3_Id")))
                            End Select
                        End If
                    Else
                        ' A failed parameter query aborts the whole list, even though the scope
                        ' keyword filter has already been added to oQuery.
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta_x_Parametro.MSG_Error, "List")
                        _MsgError = Consulta_x_Parametro.MSG_Error
                        Return False
                    End If
                    ' Filters A to the possibly substituted article. AXS is already tied to it by
                    ' Join_S, and AB and AC join on A.Articulo_Id, so every joined table refers to
                    ' the same article.
                    oQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

                    ' Rows come back sorted by branch name, then by warehouse name within each
                    ' branch.
                    oQuery.OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
                    oQuery.OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)

                    If oQuery.Open Then
                        _Eof = False

                        ' The result table is added to _Data. Unlike ListKey, nothing is copied
                        ' into _Cols.
                        Clear()
                        _Data.Tables.Add(oQuery.Data)
                        Return True
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "List")
                        _MsgError = oQuery.MSG_Error
                        Return False
                    End If
                Else
                    ' Reached when the branch lookup returns no rows, before any parameter query
                    ' or the main query runs.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, "No Existe la Sucursal", "List")
                    _MsgError = "No Existe la Sucursal"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "List")
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' The exception's Source, not the method name, is passed to Save_Msg here.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps an article id to the Articulo_Id of the first Articulo_Equivalente row for that company
    ''' whose Equivalente_Id equals it. For example, if a row stores Articulo_Id "A1" with
    ''' Equivalente_Id "B7", passing "B7" returns "A1". With no matching row, a failed query or an
    ''' exception, the input id comes back unchanged; only the failure cases set _MsgError.
    ''' </summary>
    Public Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Articulo_Id"))
            oQuery.From(New TFrom("Articulo_Equivalente", "A", True))
            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            oQuery.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    ' Assigns the function's return value instead of returning. Control leaves the
                    ' Try, and the function ends with this value.
                    Determina_Equivalente = CStr(oQuery.Data.Rows(0).Item("Articulo_Id"))
                Else
                    Return pArt_id
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Determina_Equivalente")
                _MsgError = oQuery.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Loads one article at one branch and warehouse from Articulo, Articulo_x_Sucursal and
    ''' Articulo_x_Bodega, joined through Where equalities on Emp_Id, Suc_Id and Articulo_Id, and
    ''' copies the first row into _Cols. For a composite article it also loads the components. It
    ''' returns False with "No hay datos" and sets _Eof to True when no row matches.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            ' These aliases must match the column names Record_Load reads (Existencia,
            ' Costo_Actual, Precio, Ultimo_Costo, Comprometido, Activo_Compra, Activo_Venta,
            ' Aplica_Lote and others). Renaming one makes Record_Load throw, and ListKey then
            ' returns False through its Catch.
            Consulta.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Consulta.Selected(New TField("B", "Suc_Id", "Suc_Id"))
            Consulta.Selected(New TField("C", "Bodega_Id", "Bodega_Id"))
            Consulta.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            Consulta.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Codigo_Principal"))
            Consulta.Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            Consulta.Selected(New TField("A", "Articulo_Compuesto", "Articulo_Compuesto"))
            Consulta.Selected(New TField("B", "AXS_Costo_Actual", "Costo_Actual"))
            Consulta.Selected(New TField("A", "Articulo_Ultimo_costo", "Ultimo_Costo"))
            Consulta.Selected(New TField("C", "AXB_Existencia", "Existencia"))
            Consulta.Selected(New TField("B", "AXS_Precio1", "Precio"))
            Consulta.Selected(New TField("A", "Articulo_Decimales"))
            Consulta.Selected(New TField("A", "Articulo_DevuelveProveedor"))
            Consulta.Selected(New TField("C", "AxB_Comprometido", "Comprometido"))
            Consulta.Selected(New TField("B", "AxS_Activo", "Activo_Compra"))
            Consulta.Selected(New TField("B", "AxS_Activo_Venta", "Activo_Venta"))
            Consulta.Selected(New TField("A", "Articulo_Aplica_Lote", "Aplica_Lote"))
            Consulta.Selected(New TField("A", "Articulo_Vence", "Articulo_Vence"))
            Consulta.Selected(New TField("A", "Articulo_Dias_Vence", "Articulo_Dias_Vence"))
            Consulta.Selected(New TField("A", "Articulo_Compuesto", "Articulo_Compuesto"))
            Consulta.Selected(New TField("A", "Articulo_Activo", "Articulo_Activo"))

            Consulta.From(New TFrom("Articulo", "A", True))
            Consulta.From(New TFrom("Articulo_x_Sucursal", "B", True))
            Consulta.From(New TFrom("Articulo_x_Bodega", "C", True))

            ' Runs before the Where clauses are added, so they use the equivalent id. The
            ' substituted id is written back into _Cols itself, not only into the query.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Consulta.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Consulta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            ' Unlike ListKeyXSucursal, this filters C by Bodega_Id, so only rows for that one
            ' warehouse can come back.
            Consulta.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Consulta.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Consulta.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))


            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    ' Record_Load reads row 0 of _Data.Tables(0), so it runs only after the table
                    ' has been added and the row count checked to be above 0. It also sets
                    ' _Cols.Compuesto, which the next test depends on.
                    Record_Load()

                    'Se verifica si es compuesto
                    If _Cols.Compuesto Then
                        ' The same TQuery object is cleared and rebuilt for the component query.
                        ' Its earlier Data table has already been added to _Data above.
                        Consulta.Clear()

                        ' Returns one row per component. Articulo_Composicion A gives Primario_Id
                        ' and its quantity for the composite, B gives the component's current cost
                        ' at the same branch, and C gives the component's own attributes from
                        ' Articulo.
                        Consulta.Selected(New TField("A", "Primario_Id", "Articulo_Id_Primario"))
                        Consulta.Selected(New TField("C", "Articulo_Nombre", "Articulo_Nombre_Primario"))
                        Consulta.Selected(New TField("A", "Composicion_Cantidad", "Ajuste_Composicion_Cantidad"))
                        Consulta.Selected(New TField("B", "AxS_Costo_Actual", "Costo_Actual"))

                        Consulta.Selected(New TField("C", "Articulo_Aplica_Lote", "Aplica_Lote"))
                        Consulta.Selected(New TField("C", "Articulo_Vence", "Articulo_Vence"))
                        Consulta.Selected(New TField("C", "Articulo_Dias_Vence", "Articulo_Dias_Vence"))
                        Consulta.Selected(New TField("C", "Articulo_Decimales", "Articulo_Decimales"))
                        Consulta.Selected(New TField("C", "Articulo_Activo", "Articulo_Activo"))

                        Consulta.From(New TFrom("Articulo_Composicion", "A", True))
                        Consulta.From(New TFrom("Articulo_x_Sucursal", "B", True))
                        Consulta.From(New TFrom("Articulo", "C", True))

                        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                        Consulta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        Consulta.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        Consulta.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Primario_Id"))


                        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                        Consulta.Where(New TField("A", "Primario_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

                        ' If this query does not open, ListKey still returns True without setting
                        ' Detalle_Composicion.
                        If Consulta.Open Then
                            ' The table is named Detalle_Composicion and placed in a new DataSet
                            ' of its own, separate from _Data.
                            Consulta.Data.TableName = "Detalle_Composicion"
                            _Cols.Detalle_Composicion = New System.Data.DataSet
                            _Cols.Detalle_Composicion.Tables.Add(Consulta.Data)
                        End If
                    End If
                    Return True
                Else
                    ' Setting _Eof to True and calling Initialize on _Cols mark that no article
                    ' was loaded.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the available quantity, AxB_Existencia minus AxB_Comprometido, together with the
    ''' branch name, for the _Cols article and warehouse; for example, 50 in stock with 12 committed
    ''' gives 38. Suc_Id is not filtered, so each branch with a warehouse of that Bodega_Id holding
    ''' the article yields a row. _Cols.Articulo_Id is used as it stands, with no equivalence
    ''' lookup. The method returns True even when no row matches.
    ''' </summary>
    Public Function AxB_Existencia() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TExpOperation(New TField("A", "AxB_Existencia"), OperacionExp.Resta, New TField("A", "AxB_Comprometido"), "Disponible"))
            Consulta.Selected(New TField("B", "Suc_Nombre", "Suc_Nombre"))

            Consulta.From(New TFrom("Articulo_x_Bodega", "A", True))
            Consulta.From(New TFrom("Sucursal", "B", True))
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Consulta.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Consulta.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

            If Consulta.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(Consulta.Data)
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "AxB_Existencia")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same columns and joins as ListKey but has no Bodega_Id filter, so it matches every
    ''' warehouse of the branch that holds the article. Record_Load copies only the first row, and
    ''' with no ORDER BY the database decides which warehouse that is. Components of a composite
    ''' article are not loaded here.
    ''' </summary>
    Public Function ListKeyXSucursal() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Consulta.Selected(New TField("B", "Suc_Id", "Suc_Id"))
            Consulta.Selected(New TField("C", "Bodega_Id", "Bodega_Id"))
            Consulta.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            Consulta.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Codigo_Principal"))
            Consulta.Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            Consulta.Selected(New TField("A", "Articulo_Compuesto", "Articulo_Compuesto"))
            Consulta.Selected(New TField("B", "AXS_Costo_Actual", "Costo_Actual"))
            Consulta.Selected(New TField("A", "Articulo_Ultimo_costo", "Ultimo_Costo"))
            Consulta.Selected(New TField("C", "AXB_Existencia", "Existencia"))
            Consulta.Selected(New TField("B", "AXS_Precio1", "Precio"))
            Consulta.Selected(New TField("A", "Articulo_Decimales"))
            Consulta.Selected(New TField("A", "Articulo_DevuelveProveedor"))
            Consulta.Selected(New TField("C", "AxB_Comprometido", "Comprometido"))
            Consulta.Selected(New TField("B", "AxS_Activo", "Activo_Compra"))
            Consulta.Selected(New TField("B", "AxS_Activo_Venta", "Activo_Venta"))
            Consulta.Selected(New TField("A", "Articulo_Aplica_Lote", "Aplica_Lote"))
            Consulta.Selected(New TField("A", "Articulo_Vence", "Articulo_Vence"))
            Consulta.Selected(New TField("A", "Articulo_Dias_Vence", "Articulo_Dias_Vence"))
            Consulta.Selected(New TField("A", "Articulo_Activo", "Articulo_Activo"))

            Consulta.From(New TFrom("Articulo", "A", True))
            Consulta.From(New TFrom("Articulo_x_Sucursal", "B", True))
            Consulta.From(New TFrom("Articulo_x_Bodega", "C", True))

            ' Substitutes the equivalent id in _Cols before the filters are built, as ListKey
            ' does.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Consulta.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Consulta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            Consulta.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Consulta.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))


            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Consulta.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' Only the Open result and the row count decide success; a DBNull in a column that
            ' Record_Load converts directly throws into the Catch.
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()


                    Return True
                Else
                    ' No row for the article at that branch in any of its warehouses leads here.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "ListKeyXSucursal")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls the stored procedure DemeExistenciaxArticulo with the company, the branch and the
    ''' equivalent article id, in that order. Its table is added to _Data only when it has rows, and
    ''' Clear() is not called first as in the other methods. Zero rows still return True.
    ''' </summary>
    Public Function DemeArtxTipoSucursal() As Boolean
        Try
            Dim Consulta As New TStoreProcedure(_Transaccion.Conexion)
            Consulta.SpName = "DemeExistenciaxArticulo"
            Consulta.ResultData = True
            Consulta.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            Consulta.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            ' The equivalence lookup is done inline, and the result is not written back to _Cols.
            Consulta.Param(New TValue(Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)), TTipoParamSP.Input)

            If Consulta.Execute Then
                If Consulta.Data.Rows.Count > 0 Then
                    _Data.Tables.Add(Consulta.Data)
                End If
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "DemeArtxTipoSucursal")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists historic stock-queue entries of document type "EXT" for the _Cols company, branch,
    ''' warehouse and article between the two dates, with both bounds inclusive. Each entry carries
    ''' the article name, Cubicaje, unit name and supplier name, and the list is ordered newest
    ''' first.
    ''' </summary>
    Public Function AXBXS_Consulta_Compras(pFecha_Inicio As Date, pFecha_Fin As Date) As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("B", "Articulo_Id"))
            oQuery.Selected(New TField("B", "Articulo_Nombre"))
            oQuery.Selected(New TField("A", "Cola_Fecha", "Fecha"))
            oQuery.Selected(New TField("A", "Cola_Cantidad", "Cantidad"))
            oQuery.Selected(New TField("A", "Cola_Costo_Neto", "Costo_Neto"))
            oQuery.Selected(New TField("D", "Unidad_Nombre", "Unidad"))
            oQuery.Selected(New TField("B", "Articulo_Cubicaje_Producto", "Cubicaje"))
            oQuery.Selected(New TField("C", "Prov_Nombre"))

            oQuery.From(New TFrom("inv_cola_existencias_histo", "A", True))
            oQuery.From(New TFrom("Articulo_info", "B", True))
            oQuery.From(New TFrom("Proveedor", "C", True))
            oQuery.From(New TFrom("Unidad", "D", True))

            ' Writes the equivalent id back to _Cols before it is used as a filter.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            oQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            oQuery.Where(New TField("A", "Cola_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicio))  ' <--- Fecha Inicio  
            oQuery.Where(New TField("A", "Cola_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Fin))  ' <--- Fecha Fin  
            oQuery.Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.Igual, New TValue("EXT"))

            'Relacionar la Empresa
            oQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            'Relacionar el Codigo de Producto
            oQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            'Relacionar la Empresa
            oQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))

            'Relacionar el Codigo del Proveedor
            oQuery.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))


            'Relacionar la Unidad
            oQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' The unit is matched through the supplier's Emp_Id and the article's Unidad_Id. These
            ' Where equalities behave as inner joins, so a history row whose article, supplier or
            ' unit has no matching row is dropped.
            oQuery.Where(New TField("D", "Unidad_Id"), OperadoresFiltros.Igual, New TField("B", "Unidad_Id"))


            ' Descending date order puts the latest entries first.
            oQuery.OrdenBy("A", "Cola_Fecha", TipoOrden.Descendente)


            If oQuery.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(oQuery.Data)
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "AXBXS_Consulta_Compras")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds articles whose stock at the _Cols branch and warehouse exceeds their rotation limit.
    ''' An article qualifies only if it also exists in the given CEDI warehouse and its first
    ''' purchase is at least pCantidadDias days from today. It returns one row per article with the
    ''' excess quantity in Detalle_Exceso, sorted by name.
    ''' </summary>
    Public Function Consulta_Articulos_Excesos(pSuc_Cedi As Integer, pBodega_Cedi As Integer, pCantidadDias As Integer) As Boolean
        Try
            ' Builds the Detalle_Exceso CASE. With AxC_Rotacion_Dias = 1 the ceiling is
            ' Rotacion_Maximo times Promedio_Diario. Stock above the ceiling gives Floor(stock
            ' minus ceiling) when Cantidad_Minima is below the ceiling, and Floor(stock minus
            ' Cantidad_Minima) otherwise. Example: maximum 10 and daily average 3 give a ceiling
            ' of 30. Stock 47.5 with minimum 20 yields Floor(17.5) = 17; with minimum 35 it yields
            ' Floor(12.5) = 12.
            Dim oCase As New TCase(New TField("", ""), New TValue(0), "Detalle_Exceso")
            oCase.AddWhen(New TField("", "AxC.AxC_Rotacion_Dias = 1 And AxC.AxC_Existencia_Total > (AxC.AxC_Rotacion_Maximo * AxC.AxC_Promedio_Diario) And AxC.AxC_Cantidad_Minima < (AxC.AxC_Rotacion_Maximo * AxC.AxC_Promedio_Diario)"), New TField("", "Floor(AxC.AxC_Existencia_Total - (AxC.AxC_Rotacion_Maximo * AxC.AxC_Promedio_Diario))"))
            oCase.AddWhen(New TField("", "AxC.AxC_Rotacion_Dias = 1 And AxC.AxC_Existencia_Total > (AxC.AxC_Rotacion_Maximo * AxC.AxC_Promedio_Diario) And AxC.AxC_Cantidad_Minima >= (AxC.AxC_Rotacion_Maximo * AxC.AxC_Promedio_Diario)"), New TField("", "Floor(AxC.AxC_Existencia_Total - AxC.AxC_Cantidad_Minima)"))

            ' With AxC_Rotacion_Dias = 0 the ceiling is Rotacion_Maximo itself. Example: maximum
            ' 40, stock 55 and minimum 10 yield Floor(15) = 15; with minimum 45 the result is
            ' Floor(55 - 45) = 10.
            oCase.AddWhen(New TField("", "AxC.AxC_Rotacion_Dias = 0 And AxC.AxC_Existencia_Total > (AxC.AxC_Rotacion_Maximo) And AxC.AxC_Cantidad_Minima < (AxC.AxC_Rotacion_Maximo)"), New TField("", "Floor(AxC.AxC_Existencia_Total - (AxC.AxC_Rotacion_Maximo))"))
            oCase.AddWhen(New TField("", "AxC.AxC_Rotacion_Dias = 0 And AxC.AxC_Existencia_Total > (AxC.AxC_Rotacion_Maximo) And AxC.AxC_Cantidad_Minima >= (AxC.AxC_Rotacion_Maximo)"), New TField("", "Floor(AxC.AxC_Existencia_Total - AxC.AxC_Cantidad_Minima)"))


            ' The join conditions carry constant filters: the purchase row must be at the _Cols
            ' branch and warehouse. AxB and AxS are then tied to that same purchase row.
            Dim Join_Compra As New TJoin(TTipoJoin.Inner, "Articulo_x_Compra", "AxC", True)
            Join_Compra.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
            Join_Compra.Where(New TField("AxC", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Join_Compra.Where(New TField("AxC", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Join_Compra.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxC", "Articulo_Id"))

            Dim Join_AxB As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "AxB", True)
            Join_AxB.Where(New TField("AxC", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            Join_AxB.Where(New TField("AxC", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxB", "Suc_Id"))
            Join_AxB.Where(New TField("AxC", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxB", "Bodega_Id"))
            Join_AxB.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))

            Dim Join_AxS As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            Join_AxS.Where(New TField("AxC", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            Join_AxS.Where(New TField("AxC", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
            Join_AxS.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))

            ' A second alias on Articulo_x_Bodega for the CEDI warehouse. Nothing is selected from
            ' it, so the inner join only requires the article to have a row there.
            Dim Join_AxBAux As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "AxBAux", True)
            Join_AxBAux.Where(New TField("AxC", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxBAux", "Emp_Id"))
            Join_AxBAux.Where(New TField("AxBAux", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Cedi))
            Join_AxBAux.Where(New TField("AxBAux", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Cedi))
            Join_AxBAux.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxBAux", "Articulo_Id"))

            Dim oQueryExceso As New TQuery(_Transaccion.Conexion)
            oQueryExceso.Selected(New TField("A", "Articulo_Id"))
            oQueryExceso.Selected(New TField("A", "Articulo_Nombre"))
            oQueryExceso.Selected(New TField("AxB", "AxB_Existencia"))
            ' The current cost is returned twice, under Detalle_Costo_Unitario_Ant and
            ' Detalle_Costo_Unitario. Detalle_Cantidad and Detalle_Cantidad_Consignacion are the
            ' constants 1 and 0.
            oQueryExceso.Selected(New TField("AxS", "AxS_Costo_Actual", "Detalle_Costo_Unitario_Ant"))
            oQueryExceso.Selected(New TField("AxS", "AxS_Costo_Actual", "Detalle_Costo_Unitario"))
            oQueryExceso.Selected(New TField("A", "Articulo_Decimales"))
            oQueryExceso.Selected(New TField("A", "Articulo_Codigo_Principal"))
            oQueryExceso.Selected(New TField("A", "Articulo_Aplica_Lote"))
            oQueryExceso.Selected(New TField("A", "Articulo_Dias_Vence"))
            oQueryExceso.Selected(New TField("A", "Articulo_Vence"))

            oQueryExceso.Selected(New TField("AxS", "AxS_Precio1", "Detalle_Precio_Unitario"))
            oQueryExceso.Selected(New TValue(1, "Detalle_Cantidad"))
            oQueryExceso.Selected(New TValue(0, "Detalle_Cantidad_Consignacion"))
            oQueryExceso.Selected(oCase)
            oQueryExceso.From(New TFrom("Articulo", "A", True))
            oQueryExceso.From(Join_Compra)
            oQueryExceso.From(Join_AxB)
            oQueryExceso.From(Join_AxS)
            oQueryExceso.From(Join_AxBAux)
            oQueryExceso.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Excludes articles that have a non-empty Articulo_Codigo_Padre, external services,
            ' zero total stock, and first-purchase dates at or before the fixed lower bound below.
            oQueryExceso.Where(New TField("A", "Articulo_Codigo_Padre"), OperadoresFiltros.Igual, New TValue(""))
            oQueryExceso.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(0))
            oQueryExceso.Where(New TField("AxC", "AxC_Existencia_Total"), OperadoresFiltros.Diferente, New TValue(0))
            oQueryExceso.Where(New TField("AxC", "AxC_Fec_Primera_Compra"), OperadoresFiltros.Mayor, New TValue("19000101"))
            ' Abs makes the day count the same whichever side of today the first purchase falls.
            ' With pCantidadDias 90, a first purchase 120 days ago passes and one 30 days ago does
            ' not.
            oQueryExceso.Where(New TField(" ", "Abs(Datediff(dd, GetDate(), AxC.AxC_Fec_Primera_Compra))"), OperadoresFiltros.MayorOIgual, New TValue(pCantidadDias))

            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("Tmp", "Articulo_Id"))
            oQuery.Selected(New TField("Tmp", "Articulo_Nombre"))
            oQuery.Selected(New TField("Tmp", "Articulo_Aplica_Lote"))
            oQuery.Selected(New TField("Tmp", "Articulo_Dias_Vence"))
            oQuery.Selected(New TField("Tmp", "Articulo_Vence"))
            oQuery.Selected(New TField("Tmp", "AxB_Existencia"))
            oQuery.Selected(New TField("Tmp", "Detalle_Costo_Unitario_Ant"))
            oQuery.Selected(New TField("Tmp", "Detalle_Costo_Unitario"))
            oQuery.Selected(New TField("Tmp", "Articulo_Decimales"))
            oQuery.Selected(New TField("Tmp", "Articulo_Codigo_Principal"))
            oQuery.Selected(New TField("Tmp", "Detalle_Precio_Unitario"))
            oQuery.Selected(New TField("Tmp", "Detalle_Cantidad"))
            oQuery.Selected(New TField("Tmp", "Detalle_Cantidad_Consignacion"))
            oQuery.Selected(New TField("Tmp", "Detalle_Exceso"))
            ' The excess query becomes derived table Tmp because SQL cannot use a SELECT-list
            ' alias in the WHERE of the same level. Wrapping it lets the Detalle_Exceso <> 0
            ' filter drop articles with no excess.
            oQuery.From(New TFrom(oQueryExceso, "Tmp"))
            oQuery.Where(New TField("Tmp", "Detalle_Exceso"), OperadoresFiltros.Diferente, New TValue(0))
            oQuery.OrdenBy("Tmp", "Articulo_Nombre", TipoOrden.Ascendente)

            If oQuery.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(oQuery.Data)
                Return True
            Else
                ' The failure is thrown so the Catch below records it. The message carries the
                ' method name because ex.Source, not a name, is what reaches Save_Msg.
                Throw New Exception("Consulta_Articulos_Excesos: " & oQuery.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols after calling Initialize, and it needs the column
    ''' aliases used by ListKey and ListKeyXSucursal. Every column except Articulo_Nombre and
    ''' Articulo_DevuelveProveedor is converted directly with CInt, CDbl, CStr or CBool. A DBNull in
    ''' one of them throws, and the calling method then returns False through its Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim Row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(Row.Item("Emp_Id"))
        _Cols.Suc_Id = CInt(Row.Item("Suc_Id"))
        _Cols.Bodega_Id = CInt(Row.Item("Bodega_Id"))
        _Cols.Articulo_Id = CStr(Row.Item("Articulo_Id"))
        ' A null name becomes an empty string.
        _Cols.Articulo_Nombre = CStr(IIf(Not IsDBNull(Row.Item("Articulo_Nombre")), Row.Item("Articulo_Nombre"), ""))
        _Cols.Existencia = CDbl(Row.Item("Existencia"))
        _Cols.Costo_Actual = CDbl(Row.Item("Costo_Actual"))
        _Cols.Articulo_Vence = CBool(Row.Item("Articulo_Vence"))
        _Cols.Compuesto = CBool(Row.Item("Articulo_Compuesto"))

        _Cols.Precio = CDbl(Row.Item("Precio"))
        _Cols.Ultimo_Costo = CDbl(Row.Item("Ultimo_Costo"))
        _Cols.Codigo_Principal = CStr(Row.Item("Articulo_Codigo_Principal"))
        _Cols.Articulo_Decimales = CBool(Row.Item("Articulo_Decimales"))
        ' A null DevuelveProveedor becomes True. IIf evaluates both branches before choosing,
        ' which does no harm here because both are plain values.
        _Cols.Articulo_DevuelveProveedor = CBool(IIf(Not IsDBNull(Row.Item("Articulo_DevuelveProveedor")), Row.Item("Articulo_DevuelveProveedor"), True))
        _Cols.Comprometido = CDbl(Row.Item("Comprometido"))
        _Cols.Articulo_Dias_Vence = CInt(Row.Item("Articulo_Dias_Vence"))
        _Cols.Compuesto = CBool(Row.Item("Articulo_Compuesto"))
        ' Articulo_Activo is True when the article is active for purchase or for sale at the
        ' branch; for example, Activo_Compra False with Activo_Venta True gives True. The line
        ' after Aplica_Lote then assigns Articulo_Activo again from the article's own
        ' Articulo_Activo column, and that later value is the one that remains.
        If CBool(Row.Item("Activo_Compra")) Or CBool(Row.Item("Activo_Venta")) Then
            _Cols.Articulo_Activo = True
        Else
            _Cols.Articulo_Activo = False
        End If
        _Cols.Aplica_Lote = CBool(Row.Item("Aplica_Lote"))
        _Cols.Articulo_Activo = CBool(Row.Item("Articulo_Activo"))

        Row = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function
End Class
