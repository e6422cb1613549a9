' Reads and writes the lines of a purchase suggestion stored in Sugerido_Detalle, building every
' statement with the TQuery, TInsert, TUpdate, TDelete and TUnion builders on
' _Transaccion.Conexion. The _Cols register is both input and output: callers fill its key columns
' (Emp_ID, Sugerido_ID and, where needed, Linea_ID, Articulo_ID, Proveedor_ID, Suc_ID) before a
' call, ListKey refills it from the loaded row through Record_Load, and the listing methods reset
' it with Initialize once they finish. Query results are placed in _Data, with _Eof marking an
' empty result and _MsgError holding the failure text; every public method catches its exceptions
' and reports failure as False. ModificarCantidades, CambiarProveedor and EliminarDetalle first
' ask TSugerido whether the suggestion was already applied and refuse if it was.
Imports System.Linq
Imports System.Xml
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Table manager for Sugerido_Detalle; _Transaccion, _Data, _Eof, _MsgError, Clear and the
''' overridden members come from TManagerTable, and each method here fills them in the same pattern:
''' build a statement, run it, then store either the data or the error text.
''' </summary>
Public Class TSugeridoDetalle
    Inherits TManagerTable

#Region "Propiedades"

    ''' <summary>
    ''' Single-row register shared by every method. Its key values select or filter rows, and
    ''' ListKey loads all of its columns from the row it finds. List, ListResumido and Estadisticas
    ''' call Initialize on it when they succeed, so keys set before them must be set again before
    ''' any key-based call such as Modify or CambiarProveedor.
    ''' </summary>
    Private _Cols As New TRegSugeridoDetalle

#End Region

#Region "Constructores"

    ''' <summary>
    ''' The base class keeps the connection; every builder below is created on
    ''' _Transaccion.Conexion, so all statements of one instance share it.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Propiedades Publicas"

    ''' <summary>
    ''' Exposes the register so callers can set keys before a call and read values after ListKey;
    ''' assigning a new instance replaces the one every method reads.
    ''' </summary>
    Public Property Col() As TRegSugeridoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSugeridoDetalle)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Operaciones Basicas de Datos"

    ''' <summary>
    ''' Adds one line using all 21 columns from _Cols, including the three-part key Emp_ID,
    ''' Sugerido_ID and Linea_ID, which must already be set. Minimo and Maximo go into
    ''' Minimo_Existencia and Maximo_Existencia. On failure, the builder's message or the exception
    ''' text goes to _MsgError and the method returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Sugerido_Detalle"
            Ins.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            Ins.Into("Sugerido_ID", New TValue(_Cols.Sugerido_ID))
            Ins.Into("Linea_ID", New TValue(_Cols.Linea_ID))
            Ins.Into("Suc_ID", New TValue(_Cols.Suc_ID))
            Ins.Into("Articulo_ID", New TValue(_Cols.Articulo_ID))
            Ins.Into("Proveedor_ID", New TValue(_Cols.Proveedor_ID))
            Ins.Into("Existencia", New TValue(_Cols.Existencia))
            Ins.Into("Transito", New TValue(_Cols.Transito))
            Ins.Into("Comprometido", New TValue(_Cols.Comprometido))
            Ins.Into("Minimo_Existencia", New TValue(_Cols.Minimo))
            Ins.Into("Maximo_Existencia", New TValue(_Cols.Maximo))
            Ins.Into("Rotacion_EnDias", New TValue(_Cols.Rotacion_EnDias))
            Ins.Into("PromedioVentaDiaria", New TValue(_Cols.PromedioVentaDiaria))
            Ins.Into("Sugerido", New TValue(_Cols.Sugerido))
            Ins.Into("Cantidad", New TValue(_Cols.Cantidad))
            Ins.Into("Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            Ins.Into("Bonificado", New TValue(_Cols.Bonificado))
            Ins.Into("Costo", New TValue(_Cols.Costo))
            Ins.Into("ProntoPago", New TValue(_Cols.ProntoPago))
            Ins.Into("Descuento", New TValue(_Cols.Descuento))
            Ins.Into("ABC", New TValue(_Cols.ABC))

            If Ins.Execute Then
                Return True
            Else
                Me._MsgError = Ins.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the 18 non-key columns of one line. Emp_ID, Sugerido_ID and Linea_ID appear only in
    ''' the filter, so this method cannot change them. To move a line, delete it and insert it
    ''' again.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Sugerido_Detalle"
            Upd.SetValue("Suc_ID", New TValue(_Cols.Suc_ID))
            Upd.SetValue("Articulo_ID", New TValue(_Cols.Articulo_ID))
            Upd.SetValue("Proveedor_ID", New TValue(_Cols.Proveedor_ID))
            Upd.SetValue("Existencia", New TValue(_Cols.Existencia))
            Upd.SetValue("Transito", New TValue(_Cols.Transito))
            Upd.SetValue("Comprometido", New TValue(_Cols.Comprometido))
            Upd.SetValue("Minimo_Existencia", New TValue(_Cols.Minimo))
            Upd.SetValue("Maximo_Existencia", New TValue(_Cols.Maximo))
            Upd.SetValue("Rotacion_EnDias", New TValue(_Cols.Rotacion_EnDias))
            Upd.SetValue("PromedioVentaDiaria", New TValue(_Cols.PromedioVentaDiaria))
            Upd.SetValue("Sugerido", New TValue(_Cols.Sugerido))
            Upd.SetValue("Cantidad", New TValue(_Cols.Cantidad))
            Upd.SetValue("Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            Upd.SetValue("Bonificado", New TValue(_Cols.Bonificado))
            Upd.SetValue("Costo", New TValue(_Cols.Costo))
            Upd.SetValue("ProntoPago", New TValue(_Cols.ProntoPago))
            Upd.SetValue("Descuento", New TValue(_Cols.Descuento))
            Upd.SetValue("ABC", New TValue(_Cols.ABC))

            ' All three conditions are combined, so only lines that match this company, suggestion
            ' and line number are updated.
            Upd.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Upd.Where(New TField("Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            Upd.Where(New TField("Linea_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Linea_ID))

            If Upd.Execute Then
                Return True
            Else
                _MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter uses only Emp_ID and Sugerido_ID, so one call deletes every line of that
    ''' suggestion, whatever Linea_ID holds.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Sugerido_Detalle"
            Del.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Del.Where(New TField("Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))

            If Del.Execute Then
                Return True
            Else
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the line identified by Emp_ID, Sugerido_ID and Linea_ID. It selects the same column
    ''' names Record_Load reads by name, so adding or renaming a column here needs the matching
    ''' change there.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_ID"))
            Qry.Selected(New TField("A", "Sugerido_ID"))
            Qry.Selected(New TField("A", "Linea_ID"))
            Qry.Selected(New TField("A", "Suc_ID"))
            Qry.Selected(New TField("A", "Articulo_ID"))
            Qry.Selected(New TField("A", "Proveedor_ID"))
            Qry.Selected(New TField("A", "Existencia"))
            Qry.Selected(New TField("A", "Transito"))
            Qry.Selected(New TField("A", "Comprometido"))
            Qry.Selected(New TField("A", "Minimo_Existencia"))
            Qry.Selected(New TField("A", "Maximo_Existencia"))
            Qry.Selected(New TField("A", "Rotacion_EnDias"))
            Qry.Selected(New TField("A", "PromedioVentaDiaria"))
            Qry.Selected(New TField("A", "Sugerido"))
            Qry.Selected(New TField("A", "Cantidad"))
            Qry.Selected(New TField("A", "Factor_Empaque"))
            Qry.Selected(New TField("A", "Bonificado"))
            Qry.Selected(New TField("A", "Costo"))
            Qry.Selected(New TField("A", "ProntoPago"))
            Qry.Selected(New TField("A", "Descuento"))
            Qry.Selected(New TField("A", "ABC"))
            Qry.From(New TFrom("Sugerido_Detalle", "A", True))
            Qry.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            Qry.Where(New TField("A", "Linea_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Linea_ID))

            ' There are three outcomes. If rows are found, they go into _Data and are copied into
            ' _Cols, and the method returns True. If no rows are found, _Eof is set, the message
            ' is "No hay datos", _Cols is reset and the method returns False. If the query itself
            ' fails, the method returns False with the builder's message and leaves _Data
            ' untouched.
            If Qry.Open() Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0).Rows(0), so this result must be the first table
                    ' in _Data when it runs.
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid listing of a suggestion. Each line is joined to its article, branch and
    ''' Casa, using display aliases such as Suc, Sug, Cant, Exist, Bon, CB and CN.
    ''' ModificarCantidades later reads Suc, Cant and Bon back by these names from the edited table.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            ' Jn_Proveedor and CaseProvedor are built only when TipoElemento is not Articulo, and
            ' they are used further down only under that same test; both checks must stay in step
            ' or an unassigned variable gets used.
            Dim Jn_Proveedor As TJoin
            Dim CaseProvedor As TCase

            If Not Param.TipoElemento = TParam.Articulo Then
                Jn_Proveedor = New TJoin(TTipoJoin.Left, "Proveedor", "D", True)
                Jn_Proveedor.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Jn_Proveedor.Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Proveedor_Id"))
                '-------------------------caso
                CaseProvedor = New TCase(New TIsNull(New TField("D", "Prov_Nombre"), New TValue("")), New TConcat("A", "Proveedor_Id", "D", "Prov_Nombre", "Prov", "-"), "Prov")
                ' The CASE tests IsNull(Prov_Nombre, ''). An empty result, which the LEFT join
                ' also gives for a line with no matching provider, shows "Sin Asignar". Any other
                ' result shows Proveedor_Id and the provider name joined with "-" in the Prov
                ' column.
                CaseProvedor.AddWhen(New TValue(""), New TValue("Sin Asignar"))
            End If

            '----------
            Dim Jn_Articulos As New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            ' Inner joins drop any line whose article, branch or Casa row is missing, so such
            ' lines never appear in the listing even though they exist in Sugerido_Detalle.
            Jn_Articulos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn_Articulos.Where(New TField("B", "Articulo_ID"), OperadoresFiltros.Igual, New TField("A", "Articulo_ID"))

            Dim Jn_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "C", True)
            Jn_Sucursal.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn_Sucursal.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            ' Casa is matched on the line's own Casa_Id, not on the article's, while the Casa
            ' filter further down tests B.Casa_Id from Articulo.
            Dim Jn_Casa As New TJoin(TTipoJoin.Inner, "Casa", "H", True)
            Jn_Casa.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn_Casa.Where(New TField("H", "Casa_Id"), OperadoresFiltros.Igual, New TField("A", "Casa_Id"))

            Dim ClsPresent As New TQuery(_Transaccion.Conexion)

            ' Suc is Suc_Id and Suc_Nombre joined with "-", so branch 3 gives "3-" followed by its
            ' name. ModificarCantidades recovers the id by taking the text before the first "-",
            ' so this format must stay as it is.
            ClsPresent.Selected(New TConcat("A", "Suc_Id", "C", "Suc_Nombre", "Suc", "-"))
            ClsPresent.Selected(New TField("H", "Casa_Nombre", "Casa"))
            ClsPresent.Selected(New TField("A", "Articulo_ID", "Artículo"))
            ClsPresent.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            ClsPresent.Selected(New TField("A", "Sugerido", "Sug"))
            ClsPresent.Selected(New TField("A", "Detalle_Pedido_Esp", "Esp"))
            ClsPresent.Selected(New TField("A", "Detalle_Demanda", "Dem"))
            ClsPresent.Selected(New TField("A", "Cantidad", "Cant"))
            ClsPresent.Selected(New TField("A", "Existencia", "Exist"))
            ClsPresent.Selected(New TField("A", "Transito", "Trans"))
            ClsPresent.Selected(New TField("A", "PromedioVentaDiaria", "PVD"))
            ClsPresent.Selected(New TField("A", "PVD_Mensual", "PV_Mensual"))
            ClsPresent.Selected(New TField("A", "Minimo_Existencia", "Min"))
            ClsPresent.Selected(New TField("A", "Maximo_Existencia", "Max"))
            ClsPresent.Selected(New TField("A", "Existencia_CEDI", "ExistCEDI"))

            ' The Pol column shows "Días" when Rotacion_EnDias equals 1 and "Cantidad" for any
            ' other value.
            Dim CaseSugerido As New TCase(New TField("A", "Rotacion_EnDias"), New TValue("Cantidad"), "Pol")
            CaseSugerido.AddWhen(New TValue(1), New TValue("Días"))

            ClsPresent.Selected(CaseSugerido)

            ClsPresent.Selected(New TField("A", "Bonificado", "Bon"))
            ClsPresent.Selected(New TField("A", "Precio_IVI", "Precio_IVI"))
            ClsPresent.Selected(New TField("A", "Costo_Promedio", "Costo_Promedio"))
            ClsPresent.Selected(New TField("A", "Costo", "CB"))
            ClsPresent.Selected(New TField("A", "Descuento", "Des"))
            ' CN is the net cost that TCostoNetoCompras builds from Costo, ProntoPago and
            ' Descuento. ListResumido, ObtenerProveedoresXSugerido and ObtenerBonificaciones use
            ' the same builder, so all screens show net cost the same way.
            ClsPresent.Selected(New TCostoNetoCompras("A", "Costo", "A", "ProntoPago", "A", "Descuento", "CN"))
            ClsPresent.Selected(New TField("A", "Bonificacion_Monto", "Bonif"))
            '-------------------------proveedor
            If Param.TipoElemento = TParam.Articulo Then
                ClsPresent.Selected(New TValue("Sin Asignar", "Prov"))
                ClsPresent.Selected(New TField("A", "Factor_Empaque", "Factor"))
            Else
                ClsPresent.Selected(CaseProvedor)
                ClsPresent.Selected(New TField("A", "Factor_Empaque", "Factor"))
            End If

            ClsPresent.From(New TFrom("Sugerido_Detalle", "A", True))
            ClsPresent.From(Jn_Articulos)
            ClsPresent.From(Jn_Sucursal)
            ClsPresent.From(Jn_Casa)

            If Not Param.TipoElemento = TParam.Articulo Then
                ClsPresent.From(Jn_Proveedor)
            End If

            ' Company and suggestion are always filtered. Every other filter applies only when its
            ' value is above zero, and ABC "T" means every class. For example, Sucursal 0 lists
            ' all branches, while Sucursal 4 keeps only branch 4.
            ClsPresent.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.Sucursal > 0 Then
                ClsPresent.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If

            ClsPresent.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Param.Proveedor > 0 Then
                ClsPresent.Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            End If

            If Param.Categoria > 0 Then
                ClsPresent.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            End If

            If Param.Subcategoria > 0 Then
                ClsPresent.Where(New TField("B", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
            End If

            If Param.Casa > 0 Then
                ClsPresent.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Casa))
            End If

            If Not Param.ABC = "T" Then
                ClsPresent.Where(New TField("A", "ABC"), OperadoresFiltros.Igual, New TValue(Param.ABC))
            End If

            ' The single-article filter depends on TipoFiltro, while the provider join above
            ' depends on TipoElemento; the two are separate settings of ParamFilter.
            If Param.TipoFiltro = TParam.Articulo Then
                ClsPresent.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End If

            ' Unlike ListKey, an empty result still returns True, with _Eof set to True; _MsgError
            ' is cleared and _Cols is reset after the data is stored.
            If ClsPresent.Open Then
                _Eof = ClsPresent.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(ClsPresent.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = ClsPresent.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a summarized listing whose column names match List, with Prov and Suc fixed at "0".
    ''' Two queries are joined with UNION ALL: one carries the quantity measures with CB, Des and CN
    ''' at zero, and the other carries average costs with every quantity at "0". The outer query
    ''' then aggregates the union again.
    ''' </summary>
    Public Function ListResumido(Param As ParamFilter) As Boolean
        Try
            ' With As New, each of the two names declared here gets its own TQuery instance.
            Dim ClsPresentEmpty, ClsPresentWithData As New TQuery(_Transaccion.Conexion)
            Dim ClsPresentUnion As New TUnion(_Transaccion.Conexion)
            Dim ClsPresentGeneral As New TQuery(_Transaccion.Conexion)

            '---------------------------------------- Prepara las consultas para unir con un All
            With ClsPresentWithData
                .Selected(New TField("C", "Casa_Nombre"))
                .Selected(New TField("A", "Articulo_ID"))
                .Selected(New TField("B", "Articulo_Nombre"))
                ' This branch sums the quantities, Bon, PV_Mensual and Bonif. It takes the minimum
                ' Factor, the maximum ExistSucursal and ExistCEDI, and the average of PVD, Min,
                ' Max, Precio_IVI and Costo_Promedio. CB, Des and CN are fixed at 0 here.
                .Selected(New TSum(New TField("A", "Sugerido", ""), "Sug"))
                .Selected(New TSum(New TField("A", "Detalle_Pedido_Esp", ""), "Esp"))
                .Selected(New TSum(New TField("A", "Detalle_Demanda", ""), "Dem"))
                .Selected(New TSum(New TField("A", "Cantidad", ""), "Cant"))
                .Selected(New TSum(New TField("A", "Existencia", ""), "Exist"))
                .Selected(New TSum(New TField("A", "Transito", ""), "Trans"))
                .Selected(New TMin(New TField("A", "Factor_Empaque", ""), "Factor"))
                .Selected(New TAVG(New TField("A", "PromedioVentaDiaria", ""), "PVD"))
                .Selected(New TSum(New TField("A", "PVD_Mensual", ""), "PV_Mensual"))
                .Selected(New TAVG(New TField("A", "Minimo_Existencia", ""), "Min"))
                .Selected(New TAVG(New TField("A", "Maximo_Existencia", ""), "Max"))
                .Selected(New TMax(New TField("A", "Existencia_Sucursal", ""), "ExistSucursal"))
                .Selected(New TMax(New TField("A", "Existencia_CEDI", ""), "ExistCEDI"))
                .Selected(New TSum(New TField("A", "Bonificado", ""), "Bon"))
                .Selected(New TAVG(New TField("A", "Precio_IVI", ""), "Precio_IVI"))
                .Selected(New TAVG(New TField("A", "Costo_Promedio", ""), "Costo_Promedio"))
                .Selected(New TValue(0, "CB"))
                .Selected(New TValue(0, "Des"))
                .Selected(New TValue(0, "CN"))
                .Selected(New TSum(New TField("A", "Bonificacion_Monto", ""), "Bonif"))
                .Selected(New TValue("0", "Prov"))
                .Selected(New TValue("0", "Suc"))

                .From(New TFrom("Sugerido_Detalle", "A", True))
                ' Joins are written as extra FROM tables with equality conditions in the WHERE
                ' list. As with the inner joins in List, lines without a matching article or Casa
                ' are excluded.
                .From(New TFrom("Articulo", "B", True))
                .From(New TFrom("Casa", "C", True))

                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.Sucursal > 0 Then .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If Param.Proveedor > 0 Then .Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
                .Where(New TField("B", "Articulo_ID"), OperadoresFiltros.Igual, New TField("A", "Articulo_ID"))
                .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
                .Where(New TField("C", "Casa_Id"), OperadoresFiltros.Igual, New TField("A", "Casa_Id"))

                If Param.Categoria > 0 Then .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                If Param.Subcategoria > 0 Then .Where(New TField("B", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
                If Param.Casa > 0 Then .Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Casa))
                If Not Param.ABC = "T" Then .Where(New TField("A", "ABC"), OperadoresFiltros.Igual, New TValue(Param.ABC))
            End With

            '---------------------------se crea un query vacio para hacer la union
            With ClsPresentEmpty
                ' This branch supplies CB, Des and CN as averages, with every other measure at
                ' "0". Its 25 columns must match the other branch's 25 position by position, or
                ' the union cannot line them up.
                .Selected(New TField("C", "Casa_Nombre"))
                .Selected(New TField("A", "Articulo_ID"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TValue("0", "Sug"))
                .Selected(New TValue("0", "Esp"))
                .Selected(New TValue("0", "Dem"))
                .Selected(New TValue("0", "Cant"))
                .Selected(New TValue("0", "Exist"))
                .Selected(New TValue("0", "Trans"))
                .Selected(New TValue("0", "Factor"))
                .Selected(New TValue("0", "PVD"))
                .Selected(New TValue("0", "PV_Mensual"))
                .Selected(New TValue("0", "Min"))
                .Selected(New TValue("0", "Max"))
                .Selected(New TValue("0", "ExistSucursal"))
                .Selected(New TValue("0", "ExistCEDI"))
                .Selected(New TValue("0", "Bon"))
                .Selected(New TValue("0", "Precio_IVI"))
                .Selected(New TValue("0", "Costo_Promedio"))
                .Selected(New TAVG(New TField("A", "Costo", ""), "CB"))
                .Selected(New TAVG(New TField("A", "Descuento", ""), "Des"))
                .Selected(New TAVG(New TCostoNetoCompras("A", "Costo", "A", "ProntoPago", "A", "Descuento"), "CN"))
                .Selected(New TValue("0", "Bonif"))
                .Selected(New TValue("0", "Prov"))
                .Selected(New TValue("0", "Suc"))

                .From(New TFrom("Sugerido_Detalle", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .From(New TFrom("Casa", "C", True))

                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.Sucursal > 0 Then .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ' Only lines with Cantidad above zero feed the cost averages. For lines with Costo
                ' 10 and quantity 5 plus Costo 14 and quantity 0, CB averages to 10, not 12.
                .Where(New TField("A", "Cantidad"), OperadoresFiltros.Mayor, New TValue(0))

                If Param.Proveedor > 0 Then .Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
                .Where(New TField("B", "Articulo_ID"), OperadoresFiltros.Igual, New TField("A", "Articulo_ID"))
                .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
                .Where(New TField("C", "Casa_Id"), OperadoresFiltros.Igual, New TField("A", "Casa_Id"))

                If Param.Categoria > 0 Then .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                If Param.Subcategoria > 0 Then .Where(New TField("B", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
                If Param.Casa > 0 Then .Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Casa))
                If Not Param.ABC = "T" Then .Where(New TField("A", "ABC"), OperadoresFiltros.Igual, New TValue(Param.ABC))
            End With

            ' UNION ALL keeps rows that happen to be identical in both branches. A plain UNION
            ' could drop one of them and lose its values from the outer totals.
            ClsPresentUnion.Aplicar_Union_All = True
            ClsPresentUnion.AddSql(ClsPresentWithData)
            ClsPresentUnion.AddSql(ClsPresentEmpty)

            '--------------------se arma la consulta padre sumarizando los datos desde la unión
            With ClsPresentGeneral
                ' The outer query aggregates the union: it sums every measure and takes the
                ' minimum for Factor. Apart from Factor, each measure is zero in one of the two
                ' branches, so the sum carries the other branch's value through. For example, Cant
                ' 12 with CB 0 and Cant 0 with CB 4.5 give Cant 12 and CB 4.5.
                .Selected(New TField("tmp", "Casa_Nombre", "Casa"))
                .Selected(New TField("tmp", "Articulo_ID", "Artículo"))
                .Selected(New TField("tmp", "Articulo_Nombre", "Nombre"))
                .Selected(New TSum(New TField("tmp", "Sug", ""), "Sug"))
                .Selected(New TSum(New TField("tmp", "Esp", ""), "Esp"))
                .Selected(New TSum(New TField("tmp", "Dem", ""), "Dem"))
                .Selected(New TSum(New TField("tmp", "Cant", ""), "Cant"))
                .Selected(New TSum(New TField("tmp", "Exist", ""), "Exist"))
                .Selected(New TSum(New TField("tmp", "Trans", ""), "Trans"))
                .Selected(New TMin(New TField("tmp", "Factor", ""), "Factor"))
                .Selected(New TSum(New TField("tmp", "PVD", ""), "PVD"))
                .Selected(New TSum(New TField("tmp", "PV_Mensual", ""), "PV_Mensual"))
                .Selected(New TSum(New TField("tmp", "Min", ""), "Min"))
                .Selected(New TSum(New TField("tmp", "Max", ""), "Max"))
                .Selected(New TSum(New TField("tmp", "ExistSucursal", ""), "ExistSucursal"))
                .Selected(New TSum(New TField("tmp", "ExistCEDI", ""), "ExistCEDI"))
                .Selected(New TSum(New TField("tmp", "Bon", ""), "Bon"))
                .Selected(New TSum(New TField("tmp", "Precio_IVI", ""), "Precio_IVI"))
                .Selected(New TSum(New TField("tmp", "Costo_Promedio", ""), "Costo_Promedio"))
                .Selected(New TSum(New TField("tmp", "CB", ""), "CB"))
                .Selected(New TSum(New TField("tmp", "Des", ""), "Des"))
                .Selected(New TSum(New TField("tmp", "CN", ""), "CN"))
                .Selected(New TSum(New TField("tmp", "Bonif", ""), "Bonif"))
                .Selected(New TValue("0", "Prov"))
                .Selected(New TValue("0", "Suc"))
                .From(New TFrom(ClsPresentUnion, "tmp"))
            End With

            ' Results are handled as in List: an empty result still returns True with _Eof set,
            ' and _Cols is reset afterwards.
            If ClsPresentGeneral.Open Then
                _Eof = ClsPresentGeneral.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(ClsPresentGeneral.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = ClsPresentGeneral.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Retorna las estadisticas para el Grid
    ''' </summary>
    ''' <param name="pTipoFiltro">Por que tipo se filtro</param>
    ''' <param name="pEsTipoCEDI">Si es tipo Sugerido CEDI</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Estadisticas(ByVal pTipoFiltro As Int32, ByVal pEsTipoCEDI As Boolean) As Boolean
        ' Needs _Cols.Emp_ID and _Cols.Sugerido_ID. pTipoFiltro selects the Ubicación label: 0
        ' uses the branch name, 1 uses the provider name (or, for a CEDI suggestion, the branch
        ' stored in Proveedor_ID), and 2 uses the branch name, "/" and that same provider or
        ' branch name. Each case counts distinct articles, sums Cantidad and sums Costo times
        ' Cantidad.
        Try

            Dim Qry As New TQuery(_Transaccion.Conexion)

            Select Case pTipoFiltro
                Case 0
                    Qry.Selected(New TField("B", "Suc_Nombre", "Ubicación"))
                    ' Putting "Distinct" before the alias makes the count skip repeated articles,
                    ' so an article that appears on several lines counts once.
                    Qry.Selected(New TCount(New TField("Distinct A", "Articulo_Id"), "Artículos"))
                    Qry.Selected(New TSum(New TField("A", "Cantidad"), "Cantidad"))
                    ' Costo is the sum of cost times quantity over the lines. For example, lines
                    ' with cost 3.5 and quantity 10 plus cost 2 and quantity 4 give 35 + 8 = 43.
                    Qry.Selected(New TSum(New TExpOperation(New TField("A", "Costo"), OperacionExp.Mult, New TField("A", "Cantidad")), "Costo"))
                    Qry.From(New TFrom("Sugerido_Detalle", "A", True))
                    Qry.From(New TFrom("Sucursal", "B", True))
                    Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                    Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                    Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    Qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                Case 1
                    ' In a CEDI suggestion, Proveedor_ID is matched against Sucursal.Suc_Id, so
                    ' the source of the goods is a branch, and Prov_id then carries that branch
                    ' id.
                    If pEsTipoCEDI Then
                        Dim CaseProveedor As New TCase(New TIsNull(New TField("B", "Suc_Nombre"), New TValue("")), New TField("B", "Suc_Nombre"), "Ubicación")
                        CaseProveedor.AddWhen(New TValue(""), New TValue("Sin Asignar"))
                        Qry.Selected(CaseProveedor)
                        Qry.Selected(New TField("B", "Suc_id", "Prov_id"))
                        Qry.Selected(New TCount(New TField("Distinct A", "Articulo_Id"), "Artículos"))
                        Qry.Selected(New TSum(New TField("A", "Cantidad"), "Cantidad"))
                        Qry.Selected(New TSum(New TExpOperation(New TField("A", "Costo"), OperacionExp.Mult, New TField("A", "Cantidad")), "Costo"))
                        Qry.From(New TFrom("Sugerido_Detalle", "A", True))
                        ' The LEFT join keeps lines whose Proveedor_ID matches no branch; IsNull
                        ' turns the missing name into '' and the CASE shows "Sin Asignar" for
                        ' them.
                        Dim JnProv As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
                        JnProv.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        JnProv.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Proveedor_Id"))
                        Qry.From(JnProv)
                        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                        Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                        Qry.OrdenBy("", "Ubicación", TipoOrden.Ascendente)
                    Else
                        ' The same layout as the CEDI case, but names come from Proveedor through
                        ' a LEFT join, so lines whose provider has no row are labelled "Sin
                        ' Asignar".
                        Dim CaseProveedor As New TCase(New TIsNull(New TField("B", "Prov_Nombre", ""), New TValue("")), New TField("B", "Prov_Nombre"), "Ubicación")
                        CaseProveedor.AddWhen(New TValue(""), New TValue("Sin Asignar"))
                        Qry.Selected(CaseProveedor)
                        Qry.Selected(New TField("B", "Prov_id", "Prov_id"))
                        Qry.Selected(New TCount(New TField("Distinct A", "Articulo_Id"), "Artículos"))
                        Qry.Selected(New TSum(New TField("A", "Cantidad"), "Cantidad"))
                        Qry.Selected(New TSum(New TExpOperation(New TField("A", "Costo"), OperacionExp.Mult, New TField("A", "Cantidad")), "Costo"))
                        Qry.From(New TFrom("Sugerido_Detalle", "A", True))
                        Dim JnProv As New TJoin(TTipoJoin.Left, "Proveedor", "B", True)
                        JnProv.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        JnProv.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Proveedor_Id"))
                        Qry.From(JnProv)
                        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                        Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                        Qry.OrdenBy("", "Ubicación", TipoOrden.Ascendente)
                    End If
                Case 2
                    If pEsTipoCEDI Then
                        ' The branch name comes from A and the source name from C, joined with
                        ' "/"; when no source matches, "Sin Asignar" follows the slash.
                        Dim CaseProveedor As New TCase(New TIsNull(New TField("C", "Suc_Nombre"), New TValue("")), New TField("C", "Suc_Nombre"))
                        CaseProveedor.AddWhen(New TValue(""), New TValue("Sin Asignar"))
                        Qry.Selected(New TConcat(New TField("A", "Suc_Nombre"), CaseProveedor, "Ubicación", "/"))
                        Qry.Selected(New TCount(New TField("Distinct B", "Articulo_Id"), "Artículos"))
                        Qry.Selected(New TSum(New TField("B", "Cantidad"), "Cantidad"))
                        Qry.Selected(New TSum(New TExpOperation(New TField("B", "Costo"), OperacionExp.Mult, New TField("B", "Cantidad")), "Costo"))

                        ' Sucursal A and the detail lines B are linked by the branch conditions at
                        ' the end of this case, so each line is labelled with its own branch.
                        Qry.From(New TFrom("Sucursal", "A", True))
                        Qry.From(New TFrom("Sugerido_Detalle", "B", True))
                        Dim JnProv As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
                        JnProv.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                        JnProv.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Proveedor_Id"))
                        Qry.From(JnProv)
                        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                        Qry.Where(New TField("B", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                        Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        Qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                    Else
                        Dim CaseProveedor As New TCase(New TIsNull(New TField("C", "Prov_Nombre", ""), New TValue("")), New TField("C", "Prov_Nombre"), "")
                        CaseProveedor.AddWhen(New TValue(""), New TValue("Sin Asignar"))

                        Qry.Selected(New TConcat(New TField("A", "Suc_Nombre"), CaseProveedor, "Ubicación", "/"))
                        Qry.Selected(New TCount(New TField("Distinct B", "Articulo_Id"), "Artículos"))
                        Qry.Selected(New TSum(New TField("B", "Cantidad"), "Cantidad"))
                        Qry.Selected(New TSum(New TExpOperation(New TField("B", "Costo"), OperacionExp.Mult, New TField("B", "Cantidad")), "Costo"))
                        Qry.From(New TFrom("Sucursal", "A", True))
                        Qry.From(New TFrom("Sugerido_Detalle", "B", True))
                        Dim JnProv As New TJoin(TTipoJoin.Left, "Proveedor", "C", True)
                        JnProv.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                        JnProv.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Proveedor_Id"))
                        Qry.From(JnProv)
                        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                        Qry.Where(New TField("B", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                        Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        Qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                    End If
            End Select

            If Qry.Open Then
                _Eof = Qry.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Qry.Data)
                ' Clears the ReadOnly flag of Cantidad so a bound grid can edit that column. Every
                ' case above aliases the summed quantity as "Cantidad", so the lookup by name
                ' finds it whichever case ran.
                _Data.Tables(0).Columns("Cantidad").ReadOnly = False
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Cant and Bon from each row of a table shaped like List's output back to
    ''' Sugerido_Detalle. The rows are written one at a time, and the first row that fails stops the
    ''' loop with False; rows already written before it are not undone by this method.
    ''' </summary>
    Public Function ModificarCantidades(pDt As DataTable) As Boolean
        Try
            Dim Clase As New TSugerido(Me._Transaccion.Conexion)

            Clase.Col.Emp_ID = _Cols.Emp_ID
            Clase.Col.Sugerido_ID = _Cols.Sugerido_ID
            ' The check runs before any update, so an applied suggestion is left untouched and the
            ' caller is told to reload it.
            If Clase.EstaAplicado Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If

            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            For Each dr As DataRow In pDt.Rows
                ' One TUpdate is reused for all rows, and Clear runs first on each pass so the
                ' values and filters of the previous row are not carried into the next.
                Upd.Clear()
                Upd.Table = "Sugerido_Detalle"
                Upd.SetValue("Cantidad", New TValue(dr("Cant")))
                Upd.SetValue("Bonificado", New TValue(dr("Bon")))
                Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                ' The branch id is the text of Suc before the first "-", so "3-" followed by a
                ' name gives 3. A Suc value without "-" makes IndexOf return -1, Substring throws,
                ' and the catch returns False.
                Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(CInt(dr("Suc").ToString.Substring(0, dr("Suc").ToString.IndexOf("-")))))
                Upd.Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                Upd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
                If Not Upd.Execute Then
                    _MsgError = Upd.MSG_Error
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Cantidad from Cant for each row's Articulo_Id on every branch line of the suggestion,
    ''' because no branch filter is added. For example, a row with Articulo_Id 501 and Cant 24 sets
    ''' 24 on every line of article 501. Unlike ModificarCantidades, it does not check whether the
    ''' suggestion was applied and it leaves Bonificado unchanged.
    ''' </summary>
    Public Function ModificarCantidadesMasivo(pDt As DataTable) As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            For Each dr As DataRow In pDt.Rows
                Upd.Clear()
                Upd.Table = "Sugerido_Detalle"
                Upd.SetValue("Cantidad", New TValue(dr("Cant")))
                Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                Upd.Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                Upd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(dr("Articulo_Id")))

                If Not Upd.Execute Then
                    _MsgError = Upd.MSG_Error
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the providers offering _Cols.Articulo_ID, limited to the provider ids named in the
    ''' suggestion's stored parameters. For each provider it shows the availability flag, cost,
    ''' financial and commercial discounts, packing factor and CN net cost.
    ''' </summary>
    Public Function ObtenerProveedoresXSugerido() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)

            Qry.Selected(New TField("A", "Prov_Disponible", "Disponible"))
            Qry.Selected(New TField("A", "Prov_Id", "Id"))
            Qry.Selected(New TField("B", "Prov_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Prov_Costo", "CB"))
            Qry.Selected(New TField("A", "Prov_Desc_Financiero", "PP"))
            Qry.Selected(New TField("A", "Prov_Desc_Comercial", "Des"))
            Qry.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))
            Qry.Selected(New TCostoNetoCompras("A", "Prov_Costo", "A", "Prov_Desc_Financiero", "A", "Prov_Desc_Comercial", "CN"))

            Qry.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Qry.From(New TFrom("Proveedor", "B", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
            ' ObtenerProveedores returns a comma-separated list such as "12,40", which serves as
            ' the set for the IN condition.
            Qry.Where(New TField("A", "Prov_Id"), OperadoresFiltros.En, New TConjunto(ObtenerProveedores))
            Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            ' On success the providers replace _Data and _Eof shows whether any were found.
            If Qry.Open Then
                _Eof = Qry.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(Qry.Data)

                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the parameters name no provider, this method returns True and leaves _Data untouched.
    ''' Otherwise _Data gets a "Proveedores" table of the distinct providers on the suggestion that
    ''' are in that list and have Prov_Extranjero = 1. It also gets a "Direcciones" table when
    ''' Consultar_Direcciones returns one, and callers find each table by these names.
    ''' </summary>
    Public Function ObtenerProveedoresExterioresXSugerido() As Boolean
        Try
            Dim ProvsID As String = ObtenerProveedores()
            If Not ProvsID = "" Then
                Dim Qry As New TQuery(Me._Transaccion.Conexion)
                Qry.Distinct = True
                Qry.Selected(New TField("A", "Proveedor_Id", "Id"))
                Qry.Selected(New TField("B", "Prov_Nombre", "Nombre"))
                Qry.From(New TFrom("Sugerido_Detalle", "A", True))
                Qry.From(New TFrom("Proveedor", "B", True))
                Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
                Qry.Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.En, New TConjunto(ProvsID))
                Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Proveedor_Id"))
                Qry.Where(New TField("B", "Prov_Extranjero"), OperadoresFiltros.Igual, New TValue(1))
                If Qry.Open Then
                    _Eof = Qry.RowCount <= 0
                    Me.Clear()
                    Qry.Data.TableName = "Proveedores"
                    _Data.Tables.Add(Qry.Data)
                    Dim DT_Direcciones As DataTable = Consultar_Direcciones()
                    ' A failed address lookup leaves only the providers table; the method still
                    ' returns True, and the address message stays in _MsgError.
                    If Not IsNothing(DT_Direcciones) Then
                        _Data.Tables.Add(DT_Direcciones)
                    End If
                Else
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the provider of the article's line into _Cols.Proveedor_ID; when the article has
    ''' lines in several branches, the first row returned decides.
    ''' </summary>
    Public Function ObtenerProveedorLineaSugerido() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Proveedor_Id", "Prov"))
            Qry.From(New TFrom("Sugerido_Detalle", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
            If Qry.Open Then
                _Cols.Proveedor_ID = Qry.Data.Rows(0).Item("Prov")
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the bonus tiers (quantity and bonus) of every provider for _Cols.Articulo_ID, together
    ''' with that provider's net cost. Rows are ordered by provider name and then by tier quantity,
    ''' and providers without an Articulo_Bonificacion row for the article do not appear.
    ''' </summary>
    Public Function ObtenerBonificaciones() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("P", "Prov_Nombre", "Proveedor"))
            Qry.Selected(New TField("B", "Bonificacion_Cantidad", "Cantidad"))
            Qry.Selected(New TField("B", "Bonificacion_Bonificacion", "Bonificación"))
            Qry.Selected(New TCostoNetoCompras("AXP", "Prov_costo", "AXP", "Prov_Desc_Financiero", "AXP", "Prov_Desc_Comercial", "Costo"))
            Qry.From(New TFrom("Proveedor", "P", True))
            Qry.From(New TFrom("Articulo_x_Proveedor", "AXP", True))
            Qry.From(New TFrom("Articulo_Bonificacion", "B", True))
            Qry.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("AXP", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            Qry.Where(New TField("AXP", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))
            Qry.Where(New TField("AXP", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
            Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXP", "Emp_Id"))
            Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("AXP", "Prov_Id"))
            Qry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXP", "Articulo_Id"))
            Qry.OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)
            Qry.OrdenBy("B", "Bonificacion_Cantidad", TipoOrden.Ascendente)
            If Qry.Open Then
                Me.Clear()
                _Data.Tables.Add(Qry.Data)
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the article's lines in the suggestion to the provider in _Cols.Proveedor_ID. It finds
    ''' that provider's agency, the agency's cost and the total discount, then replaces the
    ''' article's Sugerido_Descuento rows and updates Proveedor_ID, Costo and Descuento on the
    ''' lines. Callers set Emp_ID, Sugerido_ID, Articulo_ID and the new Proveedor_ID, plus Suc_ID
    ''' above zero to limit the change to one branch.
    ''' </summary>
    Public Function CambiarProveedor() As Boolean
        Try
            Dim Clase As New TSugerido(Me._Transaccion.Conexion)

            Clase.Col.Emp_ID = _Cols.Emp_ID
            Clase.Col.Sugerido_ID = _Cols.Sugerido_ID
            If Clase.EstaAplicado Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If

            Dim Qry As New TQuery(me._Transaccion.Conexion)
            Dim QryProv As New TQuery(me._Transaccion.Conexion)
            Dim QryProvFecha As New TQuery(me._Transaccion.Conexion)
            Dim QryUnion As New TUnion(me._Transaccion.Conexion)

            Dim Ins As New TInsert(me._Transaccion.Conexion)
            Dim Upd As New TUpdate(me._Transaccion.Conexion)
            Dim Del As New TDelete(me._Transaccion.Conexion)

            ' These are the fallbacks when nothing is found: with no agency row Agencia_ID stays
            ' 0, with no cost row Costo stays 0, and with no applicable discounts Descuento stays
            ' 0. The later steps then run with these zeros.
            Dim Costo As Double = 0
            Dim Descuento As Double = 0
            Dim Agencia_ID As Integer = 0

            Qry.Selected(New TField("Agencia_Id"))
            Qry.From(New TFrom("Proveedor_Agencia", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_ID))

            If Qry.Open Then
                ' When the provider has several agencies, only the first row returned is used.
                If Qry.RowCount > 0 Then Agencia_Id = Qry.Data.Rows(0).Item("Agencia_Id")
            Else
                ' Builder failures are raised as exceptions so that the single catch turns them
                ' into False with the message, skipping every later step.
                Throw New Exception(Qry.MSG_Error)
            End If

            Qry.Clear()
            Qry.Selected(New TField("AxPA_Costo"))
            Qry.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
            Qry.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_ID))
            Qry.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(Agencia_ID))

            If Qry.Open Then
                ' The cost is the agency-specific AxPA_Costo of this article, provider and agency.
                If Qry.RowCount > 0 Then Costo = Qry.Data.Rows(0).Item("AxPA_Costo")
            Else
                Throw New Exception(Qry.MSG_Error)
            End If

            ' One join object serves both discount queries; it links the discount definitions D to
            ' the per-article details A through DefDesc_Id.
            Dim Jn As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "A", True)
            Jn.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn.Where(New TField("D", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))

            QryProv.Selected(New TField("A", "DefDesc_Id"))
            QryProv.Selected(New TField("A", "Detalle_Porcentaje"))
            QryProv.From(New TFrom("Prov_Def_Descuentos", "D", True))
            QryProv.From(Jn)
            QryProv.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            ' QryProv takes definitions that do not depend on dates (DefDesc_Aplica_Fecha 0).
            ' QryProvFecha takes the dated ones whose range contains today.
            QryProv.Where(New TField("D", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(0))
            QryProv.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_ID))
            QryProv.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Agencia_ID))
            QryProv.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))

            QryProvFecha.Selected(New TField("A", "DefDesc_Id"))
            QryProvFecha.Selected(New TField("A", "Detalle_Porcentaje"))
            QryProvFecha.From(New TFrom("Prov_Def_Descuentos", "D", True))
            QryProvFecha.From(Jn)
            QryProvFecha.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            QryProvFecha.Where(New TField("D", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(1))
            ' Convert with style 112 gives today as yyyymmdd text, which is compared with the
            ' stored start and end dates. Both comparisons include the boundary, so a range that
            ' starts or ends today still applies.
            QryProvFecha.Where(New TField("A", "Detalle_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TField("Convert(varchar(12),getdate(),112)"))
            QryProvFecha.Where(New TField("A", "Detalle_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(varchar(12),getdate(),112)"))
            QryProvFecha.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proveedor_ID))
            QryProvFecha.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Agencia_ID))
            QryProvFecha.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))

            QryUnion.AddSql(QryProv)
            QryUnion.AddSql(QryProvFecha)

            Qry.Clear()

            ' Descuento is the total of all percentages from both queries, or 0 when there are
            ' none; definitions of 5 and 3 percent give 8.
            Qry.Selected(New TIsNull(New TSum(New TField("Detalle_Porcentaje")), New TValue(0), "Porcentaje"))
            Qry.From(New TFrom(QryUnion, "A"))

            If Qry.Open Then
                If Qry.RowCount > 0 Then Descuento = Qry.Data.Rows(0).Item("Porcentaje")
            Else
                Throw New Exception(Qry.MSG_Error)
            End If

            'Sugerido_Descuento
            Del.Clear()
            ' The article's existing discount rows are removed before the new provider's rows are
            ' inserted, so the suggestion keeps no discounts from the previous provider. This
            ' delete has no branch filter, while the update below can be limited to one branch.
            Del.Table = "Sugerido_Descuento"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Del.Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            Del.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))
            If Not Del.Execute Then
                Throw New Exception(Del.MSG_Error)
            End If

            'Sugerido_Detalle
            Upd.Clear()
            Upd.Table = "Sugerido_Detalle"
            Upd.SetValue("Proveedor_ID", New TValue(_Cols.Proveedor_ID))
            Upd.SetValue("Costo", New TValue(Costo))
            Upd.SetValue("Descuento", New TValue(Descuento))
            Upd.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            ' A Suc_ID of 0 or less leaves out the branch filter, so every branch line of the
            ' article changes provider.
            If _Cols.Suc_ID > 0 Then Upd.Where(New TField("Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))
            Upd.Where(New TField("Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            Upd.Where(New TField("Articulo_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_ID))

            If Not Upd.Execute Then
                Throw New Exception(Upd.MSG_Error)
            End If

            'Si el proveedor tiene definiciones de descuentos, ingresarlas en el sugerido
            If Descuento > 0 Then
                ' INSERT ... SELECT over the same union writes one row per discount definition,
                ' with Detalle_Desc_Monto = Costo × percentage / 100. With Costo 200, percentages
                ' of 5 and 3 give amounts of 10 and 6.
                Ins.Clear()
                Ins.Table = "Sugerido_Descuento"
                Ins.Into("Emp_Id", New TValue(_Cols.Emp_ID))
                Ins.Into("Sugerido_Id", New TValue(_Cols.Sugerido_ID))
                Ins.Into("Prov_Id", New TValue(_Cols.Proveedor_ID))
                Ins.Into("Articulo_Id", New TValue(_Cols.Articulo_ID))
                Ins.Into("DefDesc_Id", New TField("A", "DefDesc_Id"))
                Ins.Into("Detalle_Desc_Porc", New TField("A", "Detalle_Porcentaje"))
                Ins.Into("Detalle_Desc_Monto", New TExpOperation(New TValue(Costo), OperacionExp.Mult, New TExpOperation(New TField("A", "Detalle_Porcentaje"), OperacionExp.Div, New TValue(100))))
                Ins.From(New TFrom(QryUnion, "A"))
                If Not Ins.Execute Then
                    Throw New Exception(Ins.MSG_Error)
                End If
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the suggestion lines that match filters like List's, joining Articulo for the
    ''' category, subcategory, Casa and ABC tests. It refuses when the suggestion is already
    ''' applied.
    ''' </summary>
    Public Function EliminarDetalle(pParam As ParamFilter) As Boolean
        Try
            Dim Clase As New TSugerido(Me._Transaccion.Conexion)

            Clase.Col.Emp_ID = pParam.Empresa
            ' Id goes through CInt for TSugerido, so a value that cannot convert throws and the
            ' catch returns False.
            Clase.Col.Sugerido_ID = CInt(pParam.Id)
            If Clase.EstaAplicado Then
                _MsgError = "El sugerido ya fue aplicado, favor volver a cargarlo"
                Return False
            End If

            ' Table names the target, while the two From entries give the aliases A and B used in
            ' the conditions, so the delete can test article columns.
            Dim Del As New TDelete(Me._Transaccion.Conexion)
            Del.Table = "Sugerido_Detalle"
            Del.From(New TFrom("Sugerido_Detalle", "A", True))
            Del.From(New TFrom("Articulo", "B", True))
            Del.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Del.Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(pParam.Id))
            If pParam.Sucursal > 0 Then Del.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            If pParam.Proveedor > 0 Then Del.Where(New TField("A", "Proveedor_ID"), OperadoresFiltros.Igual, New TValue(pParam.Proveedor))
            Del.Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Del.Where(New TField("B", "Articulo_ID"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Subcategoria is applied only together with a Categoria above zero; a subcategory
            ' given on its own is ignored.
            If pParam.Categoria > 0 Then
                Del.Where(New TField("B", "Categoria_ID"), OperadoresFiltros.Igual, New TValue(pParam.Categoria))
                If pParam.Subcategoria > 0 Then Del.Where(New TField("B", "Subcategoria_ID"), OperadoresFiltros.Igual, New TValue(pParam.Subcategoria))
            End If
            If pParam.Casa > 0 Then Del.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(pParam.Casa))
            ' Here the ABC test reads the article's Articulo_ABC column from Articulo.
            If Not pParam.ABC = "T" Then Del.Where(New TField("B", "Articulo_ABC"), OperadoresFiltros.Igual, New TValue(pParam.ABC))

            If Del.Execute Then
                Return True
            Else
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Operaciones Basicas de Datos Externo"

    ''' <summary>
    ''' Returns the company's delivery addresses as a table named "Direcciones". If the query fails,
    ''' or an exception occurs, it returns Nothing and sets _MsgError; an empty result is still
    ''' returned as a table.
    ''' </summary>
    Private Function Consultar_Direcciones() As DataTable
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Entrega_Id", "Id"))
            qry.Selected(New TField("A", "Entrega_Nombre", "Nombre"))
            qry.From(New TFrom("Entrega_Direcciones", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))

            If qry.Open Then
                qry.Data.TableName = "Direcciones"
                Consultar_Direcciones = qry.Data
            Else
                _MsgError = "No hay direcciones"
                Consultar_Direcciones = Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Consultar_Direcciones = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the XML in the suggestion header's Sugerido_Parametros and returns the provider ids it
    ''' lists as comma-separated text, for example "12,40". Any failure, including a missing header
    ''' row or text that is not XML, gives "" instead of an error, and callers treat "" as no
    ''' providers.
    ''' </summary>
    Private Function ObtenerProveedores() As String
        Try
            Dim Documento As New XmlDocument
            Dim Nodo As XmlNode
            Dim Atributos As XmlNamedNodeMap
            Dim SugeridoParametros As String = ""
            Dim Lista As String = ""

            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Sugerido_Parametros"))
            Qry.From(New TFrom("Sugerido_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Qry.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
            If Qry.Open() Then
                ' The parameters are the first column of the first header row.
                SugeridoParametros = Qry.Data.Rows(0).Item(0)
            End If

            Documento.LoadXml(SugeridoParametros)
            ' Walks the children of the document's second top-level node, the one at index 1.
            For Each Nodo In Documento.ChildNodes(1)
                Atributos = Nodo.Attributes
                'Obtener proveedores de un Tipo
                If Nodo.Name = "TipoProveedor" Then
                    If Nodo.HasChildNodes Then
                        ' Only a TipoProveedor node that has children and whose first attribute
                        ' converts to more than 1 contributes ids. A first attribute that does not
                        ' convert to an integer throws, and the method then returns "".
                        If CInt(Atributos.Item(0).Value) > 1 Then
                            For Each ProveedoresList As XmlNode In Nodo
                                Dim AtributosProveedores As XmlNamedNodeMap = ProveedoresList.Attributes
                                Dim ProvId As Long
                                ' Each child's first attribute is parsed as Long, and values that
                                ' do not parse are skipped, so children holding 12, x and 40 give
                                ' "12,40".
                                If Long.TryParse(AtributosProveedores.Item(0).Value, ProvId) Then
                                    ' The comma goes before every id except the first, so the list
                                    ' never starts or ends with a comma.
                                    If Not Lista = "" Then Lista &= ","
                                    Lista &= ProvId.ToString()
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            Return Lista
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols by column name, using ListKey's
    ''' column set. Minimo and Maximo come from Minimo_Existencia and Maximo_Existencia.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so no value from an earlier row survives in the register.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_ID = .Item("Emp_ID")
            _Cols.Sugerido_ID = .Item("Sugerido_ID")
            _Cols.Linea_ID = .Item("Linea_ID")
            _Cols.Suc_ID = .Item("Suc_ID")
            _Cols.Articulo_ID = .Item("Articulo_ID")
            _Cols.Proveedor_ID = .Item("Proveedor_ID")
            _Cols.Existencia = .Item("Existencia")
            _Cols.Transito = .Item("Transito")
            _Cols.Comprometido = .Item("Comprometido")
            _Cols.Minimo = .Item("Minimo_Existencia")
            _Cols.Maximo = .Item("Maximo_Existencia")
            _Cols.Rotacion_EnDias = .Item("Rotacion_EnDias")
            _Cols.PromedioVentaDiaria = .Item("PromedioVentaDiaria")
            _Cols.Sugerido = .Item("Sugerido")
            _Cols.Cantidad = .Item("Cantidad")
            _Cols.Factor_Empaque = .Item("Factor_Empaque")
            _Cols.Bonificado = .Item("Bonificado")
            _Cols.Costo = .Item("Costo")
            _Cols.ProntoPago = .Item("ProntoPago")
            _Cols.Descuento = .Item("Descuento")
            _Cols.ABC = .Item("ABC")
        End With
    End Sub

    ''' <summary>
    ''' Next Linea_Id within the company and suggested order is the current maximum plus 1.
    ''' Example: maximum 7 gives 8. A suggested order without lines gives 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TMax(New TField("A", "Linea_Id"), "Maximo"))
        Qry.From(New TFrom("Sugerido_Detalle", "A", True))
        Qry.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
        Qry.Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))
        If Qry.Open Then
            If IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
                GetNext_Identity = 1
            Else
                GetNext_Identity = (Qry.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(Qry.MSG_Error)
        End If
    End Function

End Class
