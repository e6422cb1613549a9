' Reads, deletes and updates rows of Mov_Inventario_Detalle, with the _Cols record serving as both
' the key or filter input and the output of a single-row read. ListKey fetches one row by its five
' key columns, puts the result table in _Data and calls Record_Load to copy row 0 into _Cols.
' Lista and Lista_Movimiento_Orden_SubOrden_Detalle map every returned row into a new list
' instead. BorrarDetalle and Modificar_Totales act on the row whose keys are currently in _Cols.
' On failure the implemented methods log through Save_Msg, store the text in _MsgError and return
' False or Nothing.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports System.Linq

''' <summary>
''' Overrides ListKey and Record_Load of TManagerTable and relies on base state (_Transaccion,
''' _Data, _Eof, _MsgError). Each Detalle_ column maps to a property without the prefix, for example
''' Detalle_Fecha to Fecha. Adding a column means editing the select lists in ListKey, Lista and
''' Lista_Movimiento_Orden_SubOrden_Detalle, both LINQ mappings, and Record_Load.
''' </summary>
Public Class TMov_Inventario_Detalle
    Inherits TManagerTable

#Region "Propiedades"

    ''' <summary>
    ''' Current record. The caller writes the key values here before calling ListKey, BorrarDetalle
    ''' or Modificar_Totales, and sets filter values here before calling Lista. ListKey overwrites
    ''' it with the row it reads, or resets it when nothing matches.
    ''' </summary>
    Private _Cols As New TRegMov_Inventario_Detalle

    ''' <summary>
    ''' Exposes _Cols. The setter replaces the whole record, so every later call reads its keys and
    ''' filters from the assigned value.
    ''' </summary>
    Public Property Col() As TRegMov_Inventario_Detalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMov_Inventario_Detalle)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Constructores"
    ''' <summary>
    ''' The connection goes to the base constructor. The queries below take their connection from
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos"
    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Loads one detail line by its full key. It returns True and fills _Cols when a row exists. It
    ''' returns False with _Eof set when none matches, and False with _MsgError set when the query
    ''' fails or throws.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            ' These columns must keep the names Record_Load reads with .Item, or Record_Load fails
            ' while copying row 0.
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Mov_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Fecha"))
                .Selected(New TField("A", "Detalle_Bulto"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Cantidad_Consignacion"))
                .Selected(New TField("A", "Detalle_Cantidad_Firme"))
                .Selected(New TField("A", "Detalle_Costo_Bruto_Unitario"))
                .Selected(New TField("A", "Detalle_Costo_Unitario"))
                .Selected(New TField("A", "Detalle_Precio_Unitario"))
                .Selected(New TField("A", "Detalle_SubTotal"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Ant"))
                .Selected(New TField("A", "Detalle_Costo_Bruto_Anterior"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Dolar"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Ant_Dolar"))
                .Selected(New TField("A", "Detalle_Tipo_Cambio"))
                .Selected(New TField("A", "Detalle_Cantidad_Recibida"))
                .Selected(New TField("A", "Detalle_Desc_Porc_Venta"))
                .Selected(New TField("A", "Detalle_Exceso"))

                .From(New TFrom("Mov_Inventario_Detalle", "A", True))

                ' All five keys are always filtered, even when a key is zero. This differs from
                ' Lista, which skips key filters whose value is not positive.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                .Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            End With

            If Query.Open() Then
                ' Record_Load indexes Rows(0), so it runs only after this check confirms at least
                ' one row.
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs before the query's table is
                    ' added.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' When nothing matches, Initialize wipes _Cols, including the keys the caller
                    ' set. A retry has to assign those keys again.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed Open is logged under the name "ListKey", and the query's own error text
                ' is kept in _MsgError for the caller.
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Deletes the detail line whose five key values are in _Cols. It returns True when Execute
    ''' succeeds and False, with _MsgError set, on failure or an exception.
    ''' </summary>
    Public Function BorrarDetalle() As Boolean
        Try
            Dim borrar As New TDelete(_Transaccion.Conexion)
            With borrar
                .Table = "Mov_Inventario_Detalle"

                ' TDelete targets a single table, so the fields carry no alias, unlike the aliased
                ' TField("A", ...) used in the queries.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                If .Execute Then

                    Return True

                Else
                    Save_Msg(Me, borrar.MSG_Error, "BorrarDetalle")
                    _MsgError = borrar.MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every detail line that matches the filters set in _Cols. The result is an empty list
    ''' when no rows match and Nothing when the query fails or throws, so callers must test for
    ''' Nothing apart from Count = 0. _Cols itself is left unchanged.
    ''' </summary>
    Public Function Lista() As List(Of TRegMov_Inventario_Detalle)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Mov_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Fecha"))
                .Selected(New TField("A", "Detalle_Bulto"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("A", "Detalle_Cantidad_Consignacion"))
                .Selected(New TField("A", "Detalle_Cantidad_Firme"))
                .Selected(New TField("A", "Detalle_Costo_Bruto_Unitario"))
                .Selected(New TField("A", "Detalle_Costo_Unitario"))
                .Selected(New TField("A", "Detalle_Precio_Unitario"))
                .Selected(New TField("A", "Detalle_SubTotal"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Ant"))
                .Selected(New TField("A", "Detalle_Costo_Bruto_Anterior"))
                .Selected(New TField("A", "Detalle_Estado"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Dolar"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Ant_Dolar"))
                .Selected(New TField("A", "Detalle_Tipo_Cambio"))
                .Selected(New TField("A", "Detalle_Cantidad_Recibida"))
                .Selected(New TField("A", "Detalle_Desc_Porc_Venta"))
                .Selected(New TField("A", "Detalle_Exceso"))

                .From(New TFrom("Mov_Inventario_Detalle", "A", True))

                ' The company filter is always applied. Each of the four narrower keys below is
                ' added only when it is greater than zero.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                ' Example: with Emp_Id=1, Suc_Id=2, Bodega_Id=0, Mov_Id=15 and Detalle_Id=0, the
                ' query filters on Emp_Id, Suc_Id and Mov_Id only. It returns every line of
                ' movement 15 in branch 2 from any Bodega_Id.
                If _Cols.Suc_Id > 0 Then
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                End If

                If _Cols.Bodega_Id > 0 Then
                    .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                End If

                If _Cols.Mov_Id > 0 Then
                    .Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                End If

                If _Cols.Detalle_Id > 0 Then
                    .Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
                End If

            End With

            If Query.Open Then
                If Query.Data.Rows.Count > 0 Then
                    ' Each DataRow becomes a new record by assigning the raw column values
                    ' straight to the properties, so the whole result is built in memory with
                    ' ToList.
                    Return (From row In Query.Data.Rows
                            Select New TRegMov_Inventario_Detalle With {
                                .Emp_Id = row("Emp_Id"),
                                .Suc_Id = row("Suc_Id"),
                                .Bodega_Id = row("Bodega_Id"),
                                .Mov_Id = row("Mov_Id"),
                                .Detalle_Id = row("Detalle_Id"),
                                .Articulo_Id = row("Articulo_Id"),
                                .Fecha = row("Detalle_Fecha"),
                                .Bulto = row("Detalle_Bulto"),
                                .Cantidad = row("Detalle_Cantidad"),
                                .Cantidad_Consignacion = row("Detalle_Cantidad_Consignacion"),
                                .Cantidad_Firme = row("Detalle_Cantidad_Firme"),
                                .Costo_Bruto_Unitario = row("Detalle_Costo_Bruto_Unitario"),
                                .Costo_Unitario = row("Detalle_Costo_Unitario"),
                                .Precio_Unitario = row("Detalle_Precio_Unitario"),
                                .SubTotal = row("Detalle_SubTotal"),
                                .Costo_Unitario_Ant = row("Detalle_Costo_Unitario_Ant"),
                                .Costo_Bruto_Anterior = row("Detalle_Costo_Bruto_Anterior"),
                                .Estado = row("Detalle_Estado"),
                                .Costo_Unitario_Dolar = row("Detalle_Costo_Unitario_Dolar"),
                                .Costo_Unitario_Ant_Dolar = row("Detalle_Costo_Unitario_Ant_Dolar"),
                                .Tipo_Cambio = row("Detalle_Tipo_Cambio"),
                                .Cantidad_Recibida = row("Detalle_Cantidad_Recibida"),
                                .Desc_Porc_Venta = row("Detalle_Desc_Porc_Venta"),
                                .Exceso = row("Detalle_Exceso")}).ToList
                Else
                    ' An empty list rather than Nothing, so a successful query with no matches can
                    ' be told apart from a failed one.
                    Return New List(Of TRegMov_Inventario_Detalle)
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "Lista")
                _MsgError = Query.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the inventory detail lines reached from one order. The path runs from the order
    ''' header A, through its suborders B and the movement header C that each suborder points to, to
    ''' C's detail lines D. Nothing is returned both when no rows come back and on failure;
    ''' _MsgError, set to "No hay datos" in the first case, tells them apart.
    ''' </summary>
    Public Function Lista_Movimiento_Orden_SubOrden_Detalle(pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long) As List(Of TRegMov_Inventario_Detalle)
        Try
            ' Links each suborder to the order on company, CC_ID and Orden_Id. Because the join is
            ' inner, an order with no suborders yields no rows.
            Dim JTmpSubOrden As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "B", True)
            With JTmpSubOrden

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TField("B", "CC_ID"))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))

            End With

            ' The suborder names its movement by Suborden_Mov_Bodega and Suborden_Mov_Id. These
            ' are matched to C's Bodega_Id and Mov_Id together with company and branch.
            Dim JTmpMovEncabezado As New TJoin(TTipoJoin.Inner, "Mov_Inventario_Encabezado", "C", True)
            With JTmpMovEncabezado


                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                .Where(New TField("B", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
                .Where(New TField("B", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TField("C", "Mov_Id"))

            End With

            ' Attaches every detail line of the matched movement header on the four shared
            ' movement keys. A movement with three lines therefore contributes three rows.
            Dim JTmpMovDetalle As New TJoin(TTipoJoin.Inner, "Mov_Inventario_Detalle", "D", True)
            With JTmpMovDetalle


                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
                .Where(New TField("C", "Mov_Id"), OperadoresFiltros.Igual, New TField("D", "Mov_Id"))

            End With

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query

                ' Only D's columns are selected, so the result columns keep their plain names.
                ' This lets the same row-to-record mapping as Lista work unchanged.
                .Selected(New TField("D", "Emp_Id"))
                .Selected(New TField("D", "Suc_Id"))
                .Selected(New TField("D", "Bodega_Id"))
                .Selected(New TField("D", "Mov_Id"))
                .Selected(New TField("D", "Detalle_Id"))
                .Selected(New TField("D", "Articulo_Id"))
                .Selected(New TField("D", "Detalle_Fecha"))
                .Selected(New TField("D", "Detalle_Bulto"))
                .Selected(New TField("D", "Detalle_Cantidad"))
                .Selected(New TField("D", "Detalle_Cantidad_Consignacion"))
                .Selected(New TField("D", "Detalle_Cantidad_Firme"))
                .Selected(New TField("D", "Detalle_Costo_Bruto_Unitario"))
                .Selected(New TField("D", "Detalle_Costo_Unitario"))
                .Selected(New TField("D", "Detalle_Precio_Unitario"))
                .Selected(New TField("D", "Detalle_SubTotal"))
                .Selected(New TField("D", "Detalle_Costo_Unitario_Ant"))
                .Selected(New TField("D", "Detalle_Costo_Bruto_Anterior"))
                .Selected(New TField("D", "Detalle_Estado"))
                .Selected(New TField("D", "Detalle_Costo_Unitario_Dolar"))
                .Selected(New TField("D", "Detalle_Costo_Unitario_Ant_Dolar"))
                .Selected(New TField("D", "Detalle_Tipo_Cambio"))
                .Selected(New TField("D", "Detalle_Cantidad_Recibida"))
                .Selected(New TField("D", "Detalle_Desc_Porc_Venta"))
                .Selected(New TField("D", "Detalle_Exceso"))

                ' The joins are added after the base table in the order A, B, C, D, because each
                ' join condition refers to the alias introduced just before it.
                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(JTmpSubOrden)
                .From(JTmpMovEncabezado)
                .From(JTmpMovDetalle)

                ' The caller's parameters filter only the order header. The suborders, movements
                ' and details follow from the joins.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(pCallCenter))
                .Where(New TField("A", "Orden_ID"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Query.Open() Then
                If Query.Data.Rows.Count > 0 Then
                    Return (From row In Query.Data.Rows
                            Select New TRegMov_Inventario_Detalle With {
                                .Emp_Id = row("Emp_Id"),
                                .Suc_Id = row("Suc_Id"),
                                .Bodega_Id = row("Bodega_Id"),
                                .Mov_Id = row("Mov_Id"),
                                .Detalle_Id = row("Detalle_Id"),
                                .Articulo_Id = row("Articulo_Id"),
                                .Fecha = row("Detalle_Fecha"),
                                .Bulto = row("Detalle_Bulto"),
                                .Cantidad = row("Detalle_Cantidad"),
                                .Cantidad_Consignacion = row("Detalle_Cantidad_Consignacion"),
                                .Cantidad_Firme = row("Detalle_Cantidad_Firme"),
                                .Costo_Bruto_Unitario = row("Detalle_Costo_Bruto_Unitario"),
                                .Costo_Unitario = row("Detalle_Costo_Unitario"),
                                .Precio_Unitario = row("Detalle_Precio_Unitario"),
                                .SubTotal = row("Detalle_SubTotal"),
                                .Costo_Unitario_Ant = row("Detalle_Costo_Unitario_Ant"),
                                .Costo_Bruto_Anterior = row("Detalle_Costo_Bruto_Anterior"),
                                .Estado = row("Detalle_Estado"),
                                .Costo_Unitario_Dolar = row("Detalle_Costo_Unitario_Dolar"),
                                .Costo_Unitario_Ant_Dolar = row("Detalle_Costo_Unitario_Ant_Dolar"),
                                .Tipo_Cambio = row("Detalle_Tipo_Cambio"),
                                .Cantidad_Recibida = row("Detalle_Cantidad_Recibida"),
                                .Desc_Porc_Venta = row("Detalle_Desc_Porc_Venta"),
                                .Exceso = row("Detalle_Exceso")}).ToList
                Else
                    ' Unlike Lista, an empty result returns Nothing here, so callers need to check
                    ' for Nothing even when the query succeeded.
                    _MsgError = "No hay datos"
                    Return Nothing
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "Lista")
                _MsgError = Query.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Verificar_Movimiento_Aplicado")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes only Detalle_SubTotal, Detalle_Cantidad and Detalle_Cantidad_Firme for the row keyed
    ''' by _Cols, and ignores every other field in _Cols. A typical caller loads the row with
    ''' ListKey, changes these three values, then calls this.
    ''' </summary>
    Public Function Modificar_Totales() As Boolean
        Try
            Dim Exec As New TUpdate(_Transaccion.Conexion)
            With Exec

                .Table = "Mov_Inventario_Detalle"
                .SetValue("Detalle_SubTotal", New TValue(_Cols.SubTotal))
                .SetValue("Detalle_Cantidad", New TValue(_Cols.Cantidad))
                .SetValue("Detalle_Cantidad_Firme", New TValue(_Cols.Cantidad_Firme))

                ' The update is limited by all five key columns, matching the key ListKey and
                ' BorrarDetalle use.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Exec.MSG_Error, "Modificar_Totales")
                    _MsgError = Exec.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

#Region "Funciones_Protegidas"
    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It expects ListKey to have added a table
    ''' with at least one row and all the columns listed there.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        ' Resetting first means any property not set below keeps its Initialize value rather than
        ' a value left from an earlier record.
        _Cols.Initialize()
        ' Only row 0 is read. Any further rows in the table are ignored.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Mov_Id = .Item("Mov_Id")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Fecha = .Item("Detalle_Fecha")
            _Cols.Bulto = .Item("Detalle_Bulto")
            _Cols.Cantidad = .Item("Detalle_Cantidad")
            _Cols.Cantidad_Consignacion = .Item("Detalle_Cantidad_Consignacion")
            _Cols.Cantidad_Firme = .Item("Detalle_Cantidad_Firme")
            _Cols.Costo_Bruto_Unitario = .Item("Detalle_Costo_Bruto_Unitario")
            _Cols.Costo_Unitario = .Item("Detalle_Costo_Unitario")
            _Cols.Precio_Unitario = .Item("Detalle_Precio_Unitario")
            _Cols.SubTotal = .Item("Detalle_SubTotal")
            _Cols.Costo_Unitario_Ant = .Item("Detalle_Costo_Unitario_Ant")
            _Cols.Costo_Bruto_Anterior = .Item("Detalle_Costo_Bruto_Anterior")
            _Cols.Estado = .Item("Detalle_Estado")
            _Cols.Costo_Unitario_Dolar = .Item("Detalle_Costo_Unitario_Dolar")
            _Cols.Costo_Unitario_Ant_Dolar = .Item("Detalle_Costo_Unitario_Ant_Dolar")
            _Cols.Tipo_Cambio = .Item("Detalle_Tipo_Cambio")
            _Cols.Cantidad_Recibida = .Item("Detalle_Cantidad_Recibida")
            _Cols.Desc_Porc_Venta = .Item("Detalle_Desc_Porc_Venta")
            _Cols.Exceso = .Item("Detalle_Exceso")
        End With
    End Sub
#End Region
End Class
