' Checks how much of an article can be sold from a branch's invoicing warehouse. The warehouse id
' comes from the branch parameter "Bodega_Facturacion". Stock and committed quantities are read
' from Articulo_X_Bodega joined to Articulo. Amounts waiting in two queue tables are then added or
' subtracted. Lista_Existencia checks one article against a requested quantity and leaves the
' result in Col, while Lista_Existencia_Articulos returns a list for a set of articles. Both rely
' on the caller first setting Col.Emp_Id and Col.Suc_Id, and Lista_Existencia also needs
' Col.Articulo_Id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Public Class TExpArticuloExistencia
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the input keys for a lookup and, after Lista_Existencia, its result.
    ''' </summary>
    Private _Cols As New TRegExpArticuloExistencia
    Public Property Col() As TRegExpArticuloExistencia
        Set(ByVal value As TRegExpArticuloExistencia)
            _Cols = value
        End Set
        Get
            Col = _Cols
        End Get
    End Property
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function
    ''' <summary>
    ''' Returns True only when the article row exists. Col then holds the available quantity and
    ''' "SI" or "NO" for whether it covers pCantidad. Example: existencia 10, comprometido 3, queued
    ''' existencia 2, queued comprometido 4 gives 10-3+2-4 = 5. A pCantidad of 5 answers "SI" and 6
    ''' answers "NO".
    ''' </summary>
    Public Function Lista_Existencia(ByVal pCantidad As Decimal) As Boolean
        Try
            ' Resetting to zero first means a missing or failed parameter lookup is caught by the
            ' zero check below.
            _Cols.Bodega_Id = 0
            Dim pParametro As New TParametrosSucursal(_Transaccion.Conexion)

            If pParametro.ObtieneParametroSucursal(_Cols.Emp_Id, _Cols.Suc_Id, "Bodega_Facturacion") Then
                ' The parameter lookup returns its value through MSG_Error, so that text is
                ' converted to the warehouse id.
                _Cols.Bodega_Id = CInt(pParametro.MSG_Error)
            End If

            If _Cols.Bodega_Id = 0 Then
                ' Thrown into the local Catch, so the caller sees False with this text in
                ' _MsgError.
                Throw New Exception("No se ha definido la bodega de facturación")
            End If

            ' The inner join drops stock rows whose article has no Articulo record, and it
            ' supplies Limite_Cantidad.
            Dim Art As TJoin = New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            Art.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Art.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Bodega_Id"))
            query.Selected(New TField("A", "Articulo_Id"))
            query.Selected(New TField("A", "AxB_Existencia"))
            query.Selected(New TField("A", "AxB_Comprometido"))
            query.Selected(New TField("B", "Articulo_Limite_Cantidad_Eco", "Limite_Cantidad"))

            query.From(New TFrom("Articulo_X_Bodega", "A", True))
            query.From(Art)

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If query.Open Then
                If query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(query.Data)

                    ' The queue totals are read before Col is reset at the next step, because they
                    ' take their keys from Col's fields. The queue helpers throw on query failure,
                    ' which ends in the Catch below.
                    Dim vComprometido_Cola As Decimal = Consultar_Cola_Comprometido(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Bodega_Id, _Cols.Articulo_Id)
                    Dim vExistencia_Cola As Decimal = Consultar_Cola_Existencia(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Bodega_Id, _Cols.Articulo_Id)

                    _Cols.Initialize()
                    With _Data.Tables(0).Rows(0)
                        _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                        _Cols.Suc_Id = CInt(.Item("Suc_Id"))
                        _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
                        _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
                        ' Only the first row is used, since the filter names one company, branch,
                        ' warehouse and article.
                        _Cols.Disponible = CDec(((.Item("AxB_Existencia") - .Item("AXB_Comprometido")) + vExistencia_Cola) - vComprometido_Cola)
                        _Cols.Respuesta_Codigo = CStr(IIf(_Cols.Disponible >= pCantidad, "SI", "NO"))
                        _Cols.Respuesta_Mensaje = ""
                        'Adición Limite_Cantidad
                        _Cols.Limite_Cantidad = CDec(.Item("Limite_Cantidad"))
                    End With
                    Return True
                Else
                    ' Not found leaves _MsgError empty, while the exception path stores its
                    ' message there.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed query logs the error and falls through to Return False.
                Save_Msg(Me, query.MSG_Error, "Lista_Existencia")
            End If

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one record per matching article in the invoicing warehouse. It returns Nothing when
    ''' the query fails or an exception occurs, and an empty list when nothing matches. Unlike
    ''' Lista_Existencia, it fills neither _Data nor _Eof, and it adds no SI/NO answer.
    ''' </summary>
    Public Function Lista_Existencia_Articulos(ByVal pArticulos As String) As List(Of TRegExpArticuloExistencia)
        Dim Lista As List(Of TRegExpArticuloExistencia) = Nothing

        Try
            ' The same warehouse resolution as Lista_Existencia, and it overwrites Col.Bodega_Id
            ' as a side effect.
            _Cols.Bodega_Id = 0
            Dim pParametro As New TParametrosSucursal(_Transaccion.Conexion)

            If pParametro.ObtieneParametroSucursal(_Cols.Emp_Id, _Cols.Suc_Id, "Bodega_Facturacion") Then
                _Cols.Bodega_Id = CInt(pParametro.MSG_Error)
            End If

            If _Cols.Bodega_Id = 0 Then
                Throw New Exception("No se ha definido la bodega de facturación")
            End If

            Dim Art As TJoin = New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            Art.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Art.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Bodega_Id"))
            query.Selected(New TField("A", "Articulo_Id"))
            query.Selected(New TField("A", "AxB_Existencia"))
            query.Selected(New TField("A", "AxB_Comprometido"))
            query.Selected(New TField("B", "Articulo_Limite_Cantidad_Eco", "Limite_Cantidad"))

            query.From(New TFrom("Articulo_X_Bodega", "A", True))
            query.From(Art)

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            ' pArticulos is passed unchanged to TConjunto to build the IN set of article ids.
            query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))

            If query.Open Then
                If query.Data.Rows.Count > 0 Then
                    ' Each row runs two more queue queries, so a set of n articles costs 2n extra
                    ' round trips. If one of them throws, the whole list is discarded and Nothing
                    ' is returned.
                    Lista = (From A In query.Data.Rows
                             Select New TRegExpArticuloExistencia With {
                                 .Emp_Id = CInt(A("Emp_Id")),
                                 .Suc_Id = CInt(A("Suc_Id")),
                                 .Bodega_Id = CInt(A("Bodega_Id")),
                                 .Articulo_Id = CStr(A("Articulo_Id")),
                                 .Disponible = CDec(((A("AxB_Existencia") - A("AXB_Comprometido")) + Consultar_Cola_Existencia(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Bodega_Id, CStr(A("Articulo_Id")))) - Consultar_Cola_Comprometido(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Bodega_Id, CStr(A("Articulo_Id")))),
                                 .Limite_Cantidad = CDec(A("Limite_Cantidad"))
                             }).ToList
                Else
                    ' An empty list, rather than Nothing, marks a successful query with no
                    ' matches.
                    Lista = New List(Of TRegExpArticuloExistencia)
                End If
            Else
                Save_Msg(Me, query.MSG_Error, "Lista_Existencia_Articulos")
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return Lista
    End Function

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    ' Esta funcion consulta la cola de comprometidos
    Private Function Consultar_Cola_Comprometido(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer,
                                                 ByVal pArticulo_Id As String) As Decimal
        ' Totals Cola_Cantidad in Inv_Cola_Comprometido for one article in one warehouse; this
        ' amount is subtracted from the available quantity.
        Dim vCantidad As Decimal = 0

        Dim query As New TQuery(_Transaccion.Conexion)
        ' IsNull around the sum turns an empty queue into 0 instead of a null value that CDec
        ' would reject.
        query.Selected(New TIsNull(New TSum(New TField("A", "Cola_Cantidad")), New TValue(0), "Cantidad"))
        query.From(New TFrom("Inv_Cola_Comprometido", "A", True))
        query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
        query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

        If query.Open Then
            If query.RowCount > 0 Then
                vCantidad = CDec(query.Data.Rows(0)("Cantidad"))
            End If
        Else
            ' Throwing rather than returning 0 keeps a failed query from looking like an empty
            ' queue; the callers' Catch blocks handle it.
            Throw New Exception(query.MSG_Error)
        End If

        Return vCantidad
    End Function

    ' Esta funcion consulta la cola de existencias
    Private Function Consultar_Cola_Existencia(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer,
                                               ByVal pArticulo_Id As String) As Decimal
        ' Totals Cola_Cantidad in Inv_Cola_Existencias for one article in one warehouse; this
        ' amount is added to the available quantity. It follows the same null-to-zero and
        ' throw-on-failure rules as the comprometido query.
        Dim vCantidad As Decimal = 0

        Dim query As New TQuery(_Transaccion.Conexion)
        query.Selected(New TIsNull(New TSum(New TField("A", "Cola_Cantidad")), New TValue(0), "Cantidad"))
        query.From(New TFrom("Inv_Cola_Existencias", "A", True))
        query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
        query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

        If query.Open Then
            If query.RowCount > 0 Then
                vCantidad = CDec(query.Data.Rows(0)("Cantidad"))
            End If
        Else
            Throw New Exception(query.MSG_Error)
        End If

        Return vCantidad
    End Function

End Class
