' Queries the available stock of a set of articles for one company, call center and zone. It
' builds nested queries with the WELVAVEX query-builder types rather than SQL text.
' Consultar_Existencia_Articulos composes two subqueries: one finds the chains of branches that
' serve the zone, the other finds each branch's billing warehouse. It joins these to the
' article-per-warehouse rows and maps the grouped result into TRegArticuloExistencia records.
' Errors are logged through Save_Msg and kept in _MsgError for the caller to read.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TArticuloExistencia
    Inherits TManagerTable

    ''' <summary>
    ''' Typed record for this manager. List resets it with Initialize, and the Col property exposes
    ''' it.
    ''' </summary>
    Private _Cols As New TRegArticuloExistencia

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Shadows hides the base Col, so callers get the typed TRegArticuloExistencia instance instead
    ''' of the base class type.
    ''' </summary>
    Public Shadows Property Col() As TRegArticuloExistencia
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegArticuloExistencia)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Each override follows the same pattern: an exception is logged with Save_Msg and its message
    ''' is stored in _MsgError before False is returned.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            _Cols.Initialize()


            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one record for each requested article that has positive availability. When the query
    ''' fails to open or an exception occurs, no Return runs, so the caller receives Nothing and
    ''' must read _MsgError. An empty list means no stock was found.
    ''' </summary>
    Public Function Consultar_Existencia_Articulos(pEmpresaId As Integer, pCallCenterId As Integer, pZonaId As Integer, pArticulos As String) As List(Of TRegArticuloExistencia)
        Try

            'OBTENEMOS LOS PARAMETROS DE LAS BODEGAS PARA VALIDAR EXISTENCIA
            Dim _Filtro_Bod As New TCase(New TField("ISNUMERIC(Parametro_Valor)"), New TValue(0), "Bodega_Id")
            ' Bodega_Id is a CASE on ISNUMERIC(Parametro_Valor). Only the branch where it yields 1
            ' casts the value to smallint, so a non-numeric parameter value is never cast.
            _Filtro_Bod.AddWhen(New TValue(1), New TCast(New TField("Parametro_Valor"), TypeField.Smallint))
            Dim _Join_Sucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            _Join_Sucursal.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            _Join_Sucursal.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
            _Join_Sucursal.Where(New TField("S", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

            ' This join links to SU, the alias inside the chain subquery, not to the outer P.
            Dim _Join_Expreso As New TJoin(TTipoJoin.Left, "Exp_Sucursal_x_Zona", "SZ", True)
            _Join_Expreso.Where(New TField("SZ", "Emp_id"), OperadoresFiltros.Igual, New TField("SU", "Emp_Id"))
            _Join_Expreso.Where(New TField("SZ", "Suc_id"), OperadoresFiltros.Igual, New TField("SU", "Suc_Id"))

            ' Distinct subquery that yields each Emp_Id and Cadena_Id pair once. It covers active
            ' branches flagged for express delivery and home invoicing that serve the given call
            ' center and zone. Because each pair appears once, joining it as C does not duplicate
            ' parameter rows.
            Dim _Qry_Cadena As New TQuery(_Transaccion.Conexion)
            _Qry_Cadena.Distinct = True
            _Qry_Cadena.Selected(New TField("SU", "Emp_Id"))
            _Qry_Cadena.Selected(New TField("SU", "Cadena_Id"))
            _Qry_Cadena.From(New TFrom("Sucursal", "SU", True))
            _Qry_Cadena.From(_Join_Expreso)
            _Qry_Cadena.Where(New TField("SU", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            _Qry_Cadena.Where(New TField("SU", "Suc_Express_Reparto"), OperadoresFiltros.Igual, New TValue(1))
            _Qry_Cadena.Where(New TField("SU", "Suc_Express_Factura_Domicilio"), OperadoresFiltros.Igual, New TValue(1))
            _Qry_Cadena.Where(New TField("SZ", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            _Qry_Cadena.Where(New TField("SZ", "Zona_id"), OperadoresFiltros.Igual, New TValue(pZonaId))

            ' The join conditions refer to S, so _Join_Sucursal must be added to _Qry_Bod's From
            ' list before this join.
            Dim _join_Cadena As New TJoin(TTipoJoin.Left, _Qry_Cadena, "C")
            _join_Cadena.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            _join_Cadena.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))

            Dim _Join_Zona As New TJoin(TTipoJoin.Left, "Exp_Sucursal_x_Zona", "Z", True)
            _Join_Zona.Where(New TField("Z", "Emp_id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            _Join_Zona.Where(New TField("Z", "Suc_id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))

            ' Lists each branch's warehouse from Parametro_Sucursal rows named Bodega_Facturacion
            ' for the requested company.
            Dim _Qry_Bod As New TQuery(_Transaccion.Conexion)
            _Qry_Bod.Selected(New TField("P", "Emp_Id"))
            _Qry_Bod.Selected(New TField("P", "Suc_Id"))
            _Qry_Bod.Selected(_Filtro_Bod)
            _Qry_Bod.From(New TFrom("Parametro_Sucursal", "P", True))
            _Qry_Bod.From(_Join_Sucursal)
            _Qry_Bod.From(_join_Cadena)
            _Qry_Bod.From(_Join_Zona)
            _Qry_Bod.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            _Qry_Bod.Where(New TField("P", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
            ' These WHERE conditions on Z drop parameter rows that have no zone match. The left
            ' join to Z therefore acts as a filter to branches serving this call center and zone.
            _Qry_Bod.Where(New TField("Z", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            _Qry_Bod.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TValue(pZonaId))

            ' Matches article-warehouse rows to the warehouse subquery on company, branch and
            ' warehouse.
            Dim _join_bodega As New TJoin(TTipoJoin.Left, _Qry_Bod, "B")
            _join_bodega.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _join_bodega.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _join_bodega.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            Dim _Join_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "D", True)
            _Join_Articulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            _Join_Articulo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim _QryExistencia As New TQuery(_Transaccion.Conexion)
            _QryExistencia.Selected(New TField("A", "Articulo_Id"))
            ' Disponible sums existence minus committed for each article. For example, rows 10-4
            ' and 3-5 give 6, not 4, because the filter on 147 removes the negative row before
            ' summing.
            _QryExistencia.Selected(New TSum(New TExpOperation(New TField("A", "AxB_Existencia"), OperacionExp.Resta, New TField("A", "AxB_Comprometido")), "Disponible"))
            _QryExistencia.Selected(New TField("D", "Articulo_Limite_Cantidad_Eco", "Limite_Cantidad"))


            _QryExistencia.From(New TFrom("Articulo_x_Bodega", "A", True))
            _QryExistencia.From(_join_bodega)
            _QryExistencia.From(_Join_Articulo)
            ' pArticulos goes to TConjunto as a single string to form the IN list.
            _QryExistencia.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))
            _QryExistencia.Where(New TExpOperation(New TField("A", "AxB_Existencia"), OperacionExp.Resta, New TField("A", "AxB_Comprometido")), OperadoresFiltros.Mayor, New TValue(0))
            _QryExistencia.GroupBy("A", "Articulo_Id")
            ' The limit column is selected without an aggregate, so it must also appear in the
            ' grouping.
            _QryExistencia.GroupBy("D", "Articulo_Limite_Cantidad_Eco")


            If _QryExistencia.Open Then
                If _QryExistencia.Data.Rows.Count > 0 Then
                    ' Each row is read by the column aliases set on 138 to 140.
                    Return (From DataRow In _QryExistencia.Data.Rows
                            Select New TRegArticuloExistencia With {.Articulo_Id = DataRow("Articulo_Id"), .Disponible = DataRow("Disponible"), .Limite_Cantidad = DataRow("Limite_Cantidad")}).ToList
                Else
                    Return New List(Of TRegArticuloExistencia)
                End If
            Else
                ' The method name is passed as the source. Execution then falls through to the end
                ' of the function without a return value.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _QryExistencia.MSG_Error, "Consultar_Existencia_Articulo")
                _MsgError = _QryExistencia.MSG_Error
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Returns 0 without querying.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Protected Overrides Sub Record_Load()

    End Sub
End Class
