' Maps the Tipo_Mov_Inventario table of inventory movement types, keyed by company (Emp_Id) and
' Tipo_Id, onto the query and command builders of the data access layer. A single
' TRegTipoMovimiento buffer carries the state: callers fill its keys and values, then call Insert,
' Modify or Remove, and ListKey fills it back from the row it finds through Record_Load. The
' Boolean list methods leave their result table in the inherited _Data and reset the buffer. Lista
' and Lista_Todos instead return a list of records. Failures are logged through Save_Msg and the
' text is kept in _MsgError, apart from Tipo_Mov_Nombre and GetNext_Identity, which throw.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTipoMovimiento : Inherits TManagerTable

    ''' <summary>
    ''' Shared record buffer: Insert, Modify and Remove read keys and values from it, ListKey
    ''' refills it, and the list methods reset it through Initialize, so what it holds after a call
    ''' depends on which method ran last.
    ''' </summary>
    Private _Cols As New TRegTipoMovimiento
    Public Property Col() As TRegTipoMovimiento
        Get
            Col = _Cols
        End Get
        Set(ByVal Value As TRegTipoMovimiento)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Every command and query below is built on Me._Transaccion.Conexion rather than on pConexion
    ''' directly.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Writes the buffer as a new row. A Tipo_Id set by the caller is not used: the next identity
    ''' for the buffer's company replaces it in _Cols before the insert, so after a True return the
    ''' buffer holds the key actually written. Emp_Id must be set first, because GetNext_Identity
    ''' filters on it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim cmd As New TInsert(Me._Transaccion.Conexion)
            cmd.Table = "Tipo_Mov_Inventario"
            '--------------------------------------------------
            _Cols.Tipo_Id = Me.GetNext_Identity
            cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            cmd.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            cmd.Into("Tipo_Nombre", New TValue(_Cols.Nombre))
            cmd.Into("Tipo_Estadistica", New TValue(_Cols.Estadistica))
            cmd.Into("Tipo_Tipo_Movimiento", New TValue(_Cols.Tipo_Movimiento))
            cmd.Into("Tipo_InterBodega", New TValue(_Cols.InterBodega))
            cmd.Into("Tipo_Suma_Inventario", New TValue(_Cols.Suma_Inventario))
            ' The update stamp is this machine's Now, not a value taken from the buffer.
            cmd.Into("Tipo_Fec_Actualizacion", New TValue(Now))
            cmd.Into("Tipo_Mov_Merma", New TValue(_Cols.Tipo_Mov_Merma))
            cmd.Into("Tipo_Activo", New TValue(_Cols.Activo))

            ' A failed execute does not throw. The command's message is logged under the tag
            ' "Insert" and kept in _MsgError, and the caller sees only False.
            If cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, cmd.MSG_Error, "Insert")
                Me._MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions end up here, including the one GetNext_Identity raises when its MAX query
            ' fails. They are logged with the exception's Source instead of a method tag.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every non-key column of the row that matches the buffer's Emp_Id and Tipo_Id. The
    ''' keys are used only in the filter, so this cannot move a type to another company or id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim cmd As New TUpdate(Me._Transaccion.Conexion)
            cmd.Table = "Tipo_Mov_Inventario"
            '--------------------------------------------------------------
            cmd.SetValue("Tipo_Nombre", New TValue(_Cols.Nombre))
            cmd.SetValue("Tipo_Estadistica", New TValue(_Cols.Estadistica))
            cmd.SetValue("Tipo_InterBodega", New TValue(_Cols.InterBodega))
            cmd.SetValue("Tipo_Suma_Inventario", New TValue(_Cols.Suma_Inventario))
            cmd.SetValue("Tipo_Tipo_Movimiento", New TValue(_Cols.Tipo_Movimiento))
            ' The update stamp is refreshed on each modify, the same way Insert sets it.
            cmd.SetValue("Tipo_Fec_Actualizacion", New TValue(Now))
            cmd.SetValue("Tipo_Activo", New TValue(_Cols.Activo))
            cmd.SetValue("Tipo_Mov_Merma", New TValue(_Cols.Tipo_Mov_Merma))
            '-----------------------------------------
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            '-----------------------------------------
            If cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, cmd.MSG_Error, "Modify")
                Me._MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the same two keys that Modify filters on; all other buffer fields are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim cmd As New TDelete(Me._Transaccion.Conexion)

            '-----------------------------------------
            cmd.Table = "Tipo_Mov_Inventario"
            ' Emp_Id is filtered as well as Tipo_Id because GetNext_Identity numbers Tipo_Id per
            ' company, so the same id can exist under several companies.
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            '-----------------------------------------
            If cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, cmd.MSG_Error, "Remove")
                Me._MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one type by the buffer's Emp_Id and Tipo_Id, first into _Data and then into the
    ''' buffer. There are three outcomes. True means the buffer is filled. False with _Eof set and
    ''' _MsgError empty means no row matched. False with _MsgError set means the query failed.
    ''' Tipo_Mov_Nombre relies on the empty message to tell the second case from the third.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)

            ' Columns keep their raw table names because Record_Load reads them by those names;
            ' giving them aliases here would break the load.
            qDatos.Selected(New TField("A", "Emp_Id"))
            qDatos.Selected(New TField("A", "Tipo_Id"))
            qDatos.Selected(New TField("A", "Tipo_Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Estadistica"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento"))
            qDatos.Selected(New TField("A", "Tipo_InterBodega"))
            qDatos.Selected(New TField("A", "Tipo_Suma_Inventario"))
            qDatos.Selected(New TField("A", "Tipo_Mov_Merma"))
            qDatos.Selected(New TField("A", "Tipo_Activo"))
            '-----------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qDatos.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            '-----------------------------------------
            If qDatos.Open Then
                ' Record_Load reads only the first row, so any further row with the same keys
                ' would stay in _Data unread.
                If qDatos.RowCount > 0 Then
                    Me._Eof = False
                    ' Record_Load reads only Tables(0), so the query table has to be the first
                    ' table in _Data when it runs; Clear is called before the add.
                    Me.Clear()
                    Me._Data.Tables.Add(qDatos.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = ""
                    ' On a miss the buffer is reset rather than left holding values from an
                    ' earlier load.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qDatos.MSG_Error, "ListKey")
                Me._MsgError = qDatos.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The name of one movement type (ListKey by company and type); "" when there is no such type.
    ''' A failed query throws.
    ''' </summary>
    Public Function Tipo_Mov_Nombre(ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As String
        ' Overwrites the keys of the shared buffer, so any record held in _Cols before the call is
        ' lost.
        _Cols.Emp_Id = pEmp_Id
        _Cols.Tipo_Id = pTipo_Id
        If ListKey() Then Return _Cols.Nombre
        If _MsgError <> "" Then Throw New Exception(_MsgError)
        Return ""
    End Function
    ''' <summary>
    ''' Fills _Data with ID and Nombre columns for one company, narrowed by Param.TipoFiltro to one
    ''' movement classification or to active types. Any other TipoFiltro value leaves only the
    ''' company filter. Only the CboVNV_Filtro branch checks Tipo_Activo, so the classification
    ''' filters return active and inactive types alike.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)

            '----------------------------------------
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            '-----------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.TipoMovVentas Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Venta))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresos Then
                ' Ingresos is the one filter that matches two classifications, Normal and Orden,
                ' and it adds them with WhereOR rather than Where.
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovEgresos Then
                ' Egresos and Ingresos both accept Normal; Egresos leaves out Orden.
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresoOrden Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovTraslado Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            ElseIf Param.TipoFiltro = TParam.CboVNV_Filtro Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
            End If

            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)

            If qDatos.Open Then
                ' An empty result still counts as success: _Eof is set and True is returned, so
                ' callers must check _Eof, not the return value, to detect no rows.
                Me._Eof = qDatos.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qDatos.Data)
                Me._MsgError = ""
                ' The buffer is reset, not loaded, and callers read the rows from _Data.
                ' Record_Load cannot be used on this result, since the aliases ID and Nombre are
                ' not the column names it reads.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qDatos.MSG_Error, "List")
                Me._MsgError = qDatos.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses the same company and TipoFiltro selection as List, but each classification branch also
    ''' requires Tipo_Activo = 1. Rows are returned as TRegTipoMovimiento objects; _Data, _Eof and
    ''' the buffer are left untouched. Returns an empty list when nothing matches, and Nothing, with
    ''' the message in _MsgError, when the query fails or building the list throws.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegTipoMovimiento)
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)
            Dim Lista_R As New List(Of TRegTipoMovimiento)

            '-------------------------------------------------------
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento", "Tipo"))
            qDatos.Selected(New TField("A", "Tipo_Mov_Merma", "Merma"))
            qDatos.Selected(New TField("A", "Tipo_Activo", "Activo"))
            '--------------------------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.TipoMovVentas Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Venta))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresos Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovEgresos Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresoOrden Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovTraslado Then
                qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            Else
                ' This If nested under Else behaves like one more ElseIf branch. It adds only the
                ' active filter, with no classification.
                If Param.TipoFiltro = TParam.CboVNV_Filtro Then
                    qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                End If
            End If

            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)
            If qDatos.Open Then
                ' Only the five selected columns are mapped, by their aliases. Emp_Id,
                ' Estadistica, InterBodega and Suma_Inventario keep whatever a new
                ' TRegTipoMovimiento starts with. Values are assigned as read, with none of the
                ' DBNull substitution that Record_Load does.
                Lista_R = (From A In qDatos.Data.Rows Select New TRegTipoMovimiento With {.Tipo_Id = A("ID"), .Nombre = A("Nombre"), .Tipo_Movimiento = A("Tipo"), .Tipo_Mov_Merma = A("Merma"), .Activo = A("Activo")}).ToList
            Else
                ' Throwing here routes the query error into the Catch below, so the caller gets
                ' Nothing rather than an exception.
                Throw New Exception(qDatos.MSG_Error)
            End If

            Return Lista_R

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as Lista except that the classification branches do not require Tipo_Activo, so
    ''' inactive types come back too; only CboVNV_Filtro limits the result to active ones. The
    ''' filter set is List's, with Lista's fuller column mapping.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ParamFilter) As List(Of TRegTipoMovimiento)
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)
            Dim Lista_R As New List(Of TRegTipoMovimiento)

            '------------------------------------------------------- 
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento", "Tipo"))
            qDatos.Selected(New TField("A", "Tipo_Mov_Merma", "Merma"))
            qDatos.Selected(New TField("A", "Tipo_Activo", "Activo"))
            '--------------------------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.TipoMovVentas Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Venta))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresos Then
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovEgresos Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresoOrden Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovTraslado Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            Else
                If Param.TipoFiltro = TParam.CboVNV_Filtro Then
                    qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
                End If
            End If

            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)

            If qDatos.Open Then
                Lista_R = (From A In qDatos.Data.Rows Select New TRegTipoMovimiento With {.Tipo_Id = A("ID"), .Nombre = A("Nombre"), .Tipo_Movimiento = A("Tipo"), .Tipo_Mov_Merma = A("Merma"), .Activo = A("Activo")}).ToList
            Else
                Throw New Exception(qDatos.MSG_Error)
            End If

            Return Lista_R

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the same columns as List plus Tipo, for active types only under every TipoFiltro.
    ''' The Tipo_Activo condition sits after the classification branches, outside them. There is no
    ''' CboVNV_Filtro branch, because every row is already limited to active types.
    ''' </summary>
    Public Function List_TipoSuma(ByVal Param As ParamFilter) As Boolean
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)

            '----------------------------------------
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento", "Tipo"))
            '-----------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.TipoMovVentas Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Venta))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresos Then
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovEgresos Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresoOrden Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovTraslado Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            End If
            qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))
            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)

            If qDatos.Open Then
                Me._Eof = qDatos.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qDatos.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qDatos.MSG_Error, "List_TipoSuma")
                Me._MsgError = qDatos.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists the active movement types linked to one warehouse. Tipo_Mov_Sucursal_Bodega is joined
    ''' on company and type, and its Emp_Id, Suc_Id and Bodega_Id must equal Param.Empresa,
    ''' Param.Sucursal and Param.Bodega. The company is checked on the joined table, which the join
    ''' ties to the type's own company.
    ''' </summary>
    Public Function List_TipoxBodega(ByVal Param As ParamFilter) As Boolean
        Try

            ' The join conditions compare a column of each table (a TField on both sides) instead
            ' of a value, which pairs each type with its own warehouse rows.
            Dim jExis As New TJoin(TTipoJoin.Left, "Tipo_Mov_Sucursal_Bodega", "B", True)
            With jExis
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TField("A", "Tipo_Id"))
            End With

            Dim qDatos As New TQuery(Me._Transaccion.Conexion)
            Dim Lista_R As New List(Of TRegTipoMovimiento)

            '----------------------------------------
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento", "Tipo"))
            '-----------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.From(jExis)
            qDatos.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qDatos.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            qDatos.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            qDatos.Where(New TField("Tipo_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Param.TipoFiltro = TParam.TipoMovVentas Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Venta))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresos Then
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
                qDatos.WhereOR(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovEgresos Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Normal))
            ElseIf Param.TipoFiltro = TParam.TipoMovIngresoOrden Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Orden))
            ElseIf Param.TipoFiltro = TParam.TipoMovTraslado Then
                qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            End If

            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)

            If qDatos.Open Then
                ' As in List, an empty result returns True with _Eof set.
                Me._Eof = qDatos.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qDatos.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qDatos.MSG_Error, "List_TipoSumaxBodega")
                Me._MsgError = qDatos.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This Catch has no Return, so the function falls off the end and yields False, the
            ' Boolean default.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns every type of the company except those classified as Traslado, active or not.
    ''' TipoFiltro is not read; only Param.Empresa is used.
    ''' </summary>
    Public Function List_TipoSinCosto(ByVal Param As ParamFilter) As Boolean
        Try
            Dim qDatos As New TQuery(Me._Transaccion.Conexion)

            '----------------------------------------
            qDatos.Selected(New TField("A", "Tipo_Id", "ID"))
            qDatos.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            qDatos.Selected(New TField("A", "Tipo_Tipo_Movimiento", "Tipo"))
            '-----------------------------------------
            qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
            qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qDatos.Where(New TField("Tipo_Tipo_Movimiento"), OperadoresFiltros.Diferente, New TValue(Tipo_Mov_Clasificacion.Traslado))
            qDatos.OrdenBy(New TField("Tipo_Nombre"), TipoOrden.Ascendente)

            If qDatos.Open Then
                Me._Eof = qDatos.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(qDatos.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qDatos.MSG_Error, "List_TipoSuma")
                Me._MsgError = qDatos.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into the buffer by raw column name, so it
    ''' fits ListKey's result only. Null columns become "", False or 0 depending on the field.
    ''' Emp_Id and Tipo_Id are copied without a null check because they are the key that matched.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so any buffer property not among these columns starts from its
        ' default instead of an earlier record's value.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            ' IIf evaluates both branches. That does no harm here, because reading a null column
            ' through .Item returns DBNull rather than failing.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Tipo_Nombre")), .Item("Tipo_Nombre"), "")
            _Cols.Estadistica = IIf(Not IsDBNull(.Item("Tipo_Estadistica")), .Item("Tipo_Estadistica"), False)
            _Cols.Tipo_Movimiento = IIf(Not IsDBNull(.Item("Tipo_Tipo_Movimiento")), .Item("Tipo_Tipo_Movimiento"), 0)
            _Cols.InterBodega = IIf(Not IsDBNull(.Item("Tipo_InterBodega")), .Item("Tipo_InterBodega"), False)
            _Cols.Suma_Inventario = IIf(Not IsDBNull(.Item("Tipo_Suma_Inventario")), .Item("Tipo_Suma_Inventario"), False)
            _Cols.Activo = IIf(Not IsDBNull(.Item("Tipo_Activo")), .Item("Tipo_Activo"), False)
            _Cols.Tipo_Mov_Merma = IIf(Not IsDBNull(.Item("Tipo_Mov_Merma")), .Item("Tipo_Mov_Merma"), False)
        End With
    End Sub

    ''' <summary>
    ''' Next Tipo_Id within the company is the highest existing value plus one, so 7 gives 8. A
    ''' company with no types yields a null MAX and starts at 1. If the query itself fails its
    ''' error is raised.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qDatos As New TQuery(Me._Transaccion.Conexion)

        qDatos.Selected(New TMax(New TField("A", "Tipo_Id"), "Maximo"))
        qDatos.From(New TFrom("Tipo_Mov_Inventario", "A", True))
        ' Filtered on the buffer's Emp_Id, so ids are numbered per company and two companies can
        ' each have a type with Tipo_Id 1.
        qDatos.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If qDatos.Open Then
            If IsDBNull(qDatos.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return qDatos.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(qDatos.MSG_Error)
        End If

    End Function

End Class
