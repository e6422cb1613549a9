' Maintains one company's tax catalogue in the Impuesto table: it inserts, updates and deletes tax
' rows, loads a single tax into the Col register, and runs several filtered listings by customer,
' customer type, article, expense and branch. Each operation builds its SQL through the TInsert,
' TUpdate, TDelete and TQuery builders on the connection held by the inherited _Transaccion.
' Failures come back as False, 0 or Nothing, with the message stored in _MsgError and usually
' passed to Save_Msg. Remove and the bulk save methods open a transaction, run their dependent
' deletes or inserts in a fixed order, and commit or roll back as one unit. Listing methods that
' fill _Data usually reset Col afterwards, so callers read their results from the data table;
' ListKey is the one that fills Col through Record_Load.
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.BITACORASQL
''' <summary>
''' A tax is identified by the pair Emp_Id and Impuesto_Id, and every update, delete and key lookup
''' here filters on both columns.
''' </summary>
Public Class TImpuesto
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Working register shared by the methods: Insert, Modify, ListKey and the delete helpers read
    ''' the key and values from it, Record_Load writes into it, and most listing methods reset it
    ''' with Initialize.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegImpuesto
    ''' <summary>
    ''' Collects the text of the delete statement run by Eliminar_Impuesto and saves it as a log
    ''' entry.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL
    ''' <summary>
    ''' The connection goes to the base class, which supplies the _Transaccion whose Conexion every
    ''' query in this class uses.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new register replaces _Cols entirely, so the Emp_Id and Impuesto_Id set on it
    ''' become the key for the next ListKey, Modify or Remove.
    ''' </summary>
    Property Col() As WELVAVEX.AccesoTablas.TRegImpuesto
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegImpuesto)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The new id is computed before the insert and written back into Col, so after a successful
    ''' call Col.Impuesto_Id holds the key of the new row. For example, if the company's highest id
    ''' is 7, the row is stored with 8. A query failure inside GetNext_Identity throws and is turned
    ''' into False by the Catch.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TInsert
        Try
            _Cols.Impuesto_Id = GetNext_Identity()
            Sql = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Impuesto"
            Sql.Into("Emp_Id", _Cols.Emp_Id)
            Sql.Into("Impuesto_Id", _Cols.Impuesto_Id)
            Sql.Into("Impuesto_Nombre", _Cols.Nombre)
            Sql.Into("Impuesto_Porcentaje", _Cols.Porcentaje)
            ' The update timestamp comes from the local clock through Now, not from the database
            ' server.
            Sql.Into("Impuesto_Fec_Actualizacion", Now)
            Sql.Into("Impuesto_Aplica_Venta", _Cols.Aplica_Venta)
            Sql.Into("Impuesto_Aplica_Compra", _Cols.Aplica_Compra)

            ' Execute reports a failed statement through its return value and MSG_Error rather
            ' than by throwing, so both this branch and the Catch leave a message in _MsgError.
            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the name, percentage, timestamp and the two apply flags of the one row matched by
    ''' company and tax id; the key columns themselves are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TUpdate
        Try
            Sql = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Impuesto"

            Sql.SetValue("Impuesto_Nombre", _Cols.Nombre)
            Sql.SetValue("Impuesto_Porcentaje", _Cols.Porcentaje)
            Sql.SetValue("Impuesto_Fec_Actualizacion", Now)
            Sql.SetValue("Impuesto_Aplica_Venta", _Cols.Aplica_Venta)
            Sql.SetValue("Impuesto_Aplica_Compra", _Cols.Aplica_Compra)

            ' The empty middle argument leaves the comparison at the builder's default, and
            ' together with the next condition it limits the update to this company's row with
            ' this tax id.
            Sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), , _Cols.Emp_Id)
            Sql.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Id"), , _Cols.Impuesto_Id)
            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the tax and its dependent rows in one transaction: accounting links, customer and
    ''' customer-type exemptions, article assignments, branch copies, service assignments, and the
    ''' tax row last. Each helper returns False with _MsgError set; throwing that message sends
    ''' control to the Catch, which rolls back every delete already done.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Eliminar_Impuesto_Cuenta_Conta() Then Throw New Exception(_MsgError)
            If Not Eliminar_Impuesto_x_Exento() Then Throw New Exception(_MsgError)
            If Not Eliminar_Impuesto_x_Articulo() Then Throw New Exception(_MsgError)
            If Not Eliminar_Impuesto_x_Sucursal() Then Throw New Exception(_MsgError)
            If Not Eliminar_Impuesto_x_Servicio() Then Throw New Exception(_MsgError)
            ' Passing True tells Eliminar_Impuesto that a transaction is already open, so it
            ' neither begins nor commits one around its log save.
            If Not Eliminar_Impuesto(True) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the single tax keyed by Col.Emp_Id and Col.Impuesto_Id. With a row, _Eof is False and
    ''' Record_Load copies it into Col. With none, _Eof is True, _MsgError reads "No hay datos" and
    ''' Col is reset. Either way a missing tax and a failed query both return False, so callers must
    ''' look at _Eof or the message to tell them apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Impuesto_Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre"))
            Sql.Selected(New TField("A", "Impuesto_Porcentaje"))
            Sql.Selected(New TField("A", "Impuesto_Aplica_Venta"))
            Sql.Selected(New TField("A", "Impuesto_Aplica_Compra"))
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), , _Cols.Emp_Id)
            Sql.Where(New TField("A", "Impuesto_Id"), , _Cols.Impuesto_Id)

            ' Open returns False on a query error; RowCount is read only after the query has run.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so this result has to be the first table in
                    ' _Data after Clear.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns id and name pairs, aliased Id and Nombre and ordered by name, for Param.Empresa.
    ''' TipoFiltro TParam.Id filters on the exact id, TParam.Nombre applies a Parecido comparison on
    ''' the name, and any other value lists every tax of the company. An empty result still returns
    ''' True with _Eof set.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' Col is reset because the rows stay in _Data and are not loaded into the
                ' register.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filter rules as List and also reads the percentage, but it returns the rows as
    ''' a new list instead of storing them. _Data and Col keep their current contents. On failure it
    ''' returns Nothing rather than an empty list, so callers must test for Nothing. Each register
    ''' gets only Impuesto_Id, Nombre and Porcentaje; its other fields keep their defaults.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpuesto)
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of WELVAVEX.AccesoTablas.TRegImpuesto)
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Impuesto_Porcentaje", "Porcentaje"))
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                ' Row cells are untyped, so each assignment depends on implicit conversion of the
                ' column value to the register property's type.
                Lst = (From A In Sql.Data.Rows
                       Select New WELVAVEX.AccesoTablas.TRegImpuesto With {
                           .Impuesto_Id = A("Id"),
                           .Nombre = A("Nombre"),
                           .Porcentaje = A("Porcentaje")
                       }).ToList
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
            Return Lst
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the company's taxes, excluding id 0, with an Exonerado flag for one customer,
    ''' Param.Cliente. The left join to Impuesto_Exento_Cliente finds that customer's own exemption
    ''' row, if any. The join to Cliente supplies the customer's Tipo_Id. A NOT EXISTS subquery then
    ''' drops taxes already exempted for that whole customer type. On failure it returns Nothing.
    ''' </summary>
    Public Function ObtenerListaImpuestosXCliente(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpuesto)
        Try
            Dim Lst As New List(Of WELVAVEX.AccesoTablas.TRegImpuesto)
            ' The CASE tests ISNULL(B.Cliente_Id, 0). When no exemption row joined, the value is 0
            ' and the added When maps it to False. Any real customer id falls to the True passed
            ' to the constructor. For example, customer 15 with an exemption row yields 15, so
            ' Exonerado is True.
            Dim C As New WELVAVEX.AccesoDatos.TCase(New TIsNull(New TField("B", "Cliente_Id"), New TValue(0)), New TValue(True), "Exonerado")
            Dim Sql1 As New TExists(_Transaccion.Conexion)
            Dim Jo1, Jo2 As TJoin

            C.AddWhen(New TValue(0), New TValue(False))

            Jo1 = New TJoin(TTipoJoin.Left, "Impuesto_Exento_Cliente", "B", True)
            Jo1.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Jo1.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Jo1.Where(New TField("B", "Cliente_Id"), , Param.Cliente)

            ' This join is restricted to the customer in Param.Cliente and exists to expose
            ' C.Tipo_Id to the subquery.
            Jo2 = New TJoin(TTipoJoin.Right, "Cliente", "C", True)
            Jo2.Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
            Jo2.Where(New TField("C", "Cliente_Id"), , Param.Cliente)

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.Selected(C)
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.From(Jo1)
            Sql.From(Jo2)
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            ' Rows with Impuesto_Id 0 are left out of the customer, customer-type, article and
            ' expense listings.
            Sql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' Setting NotExits makes the subquery a NOT EXISTS test. It matches on company, tax
            ' and the customer's type, so any tax with a type-level exemption for that type is
            ' removed from the list.
            Sql1.NotExits = True
            Sql1.From(New TFrom("Impuesto_Exento_Tipo_Cliente", "E", True))
            Sql1.Where(New TField("E", "Emp_Id"), , New TField("A", "Emp_Id"))
            Sql1.Where(New TField("E", "Impuesto_ID"), , New TField("A", "Impuesto_ID"))
            Sql1.Where(New TField("E", "Tipo_Id"), , New TField("C", "Tipo_Id"))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' The subquery is attached after the optional TipoFiltro condition, so it applies
            ' whether the list is filtered by id, by name or not at all.
            Sql.AndExits(Sql1)
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                Lst = (From A In Sql.Data.Rows
                       Select New WELVAVEX.AccesoTablas.TRegImpuesto With {
                           .Emp_Id = A("Emp_Id"),
                           .Impuesto_Id = A("Id"),
                           .Nombre = A("Nombre"),
                           .Exonerar = A("Exonerado")
                       }).ToList
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
            Return Lst
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works like the customer version, but for the customer type Param.TipoCliente, and has no
    ''' subquery. Taxes exempted for the type appear with Exonerado True instead of being hidden.
    ''' Results go into _Data, and an empty result still returns True with _Eof set.
    ''' </summary>
    Public Function ObtenerListaImpuestosXTipoCliente(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' ISNULL(B.Tipo_Id, 0) is 0 when the type has no exemption row for the tax; AddWhen
            ' maps that 0 to False, and any other value gets True.
            Dim C As New WELVAVEX.AccesoDatos.TCase(New TIsNull(New TField("B", "Tipo_Id"), New TValue(0)), New TValue(True), "Exonerado")
            Dim Jo As TJoin

            C.AddWhen(New TValue(0), New TValue(False))

            Jo = New TJoin(TTipoJoin.Left, "Impuesto_Exento_Tipo_Cliente", "B", True)
            Jo.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Jo.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Jo.Where(New TField("B", "Tipo_Id"), , Param.TipoCliente)

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.Selected(C)
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.From(Jo)
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            Sql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ObtenerListaImpuestosXTipoCliente")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the company's taxes with a left join to Impuesto_Article rows for Param.Articulo,
    ''' selecting only company, id and name from the tax table. Results go into _Data with _Eof
    ''' showing whether any row came back, and Col is reset.
    ''' </summary>
    Public Function ObtenerListaImpuestosXArticulo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Jo1 As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "B", True)

            Jo1.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Jo1.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Jo1.Where(New TField("B", "Articulo_Id"), , Param.Articulo)

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.From(Jo1)
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            Sql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ObtenerListaImpuestosXArticulo")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function ObtenerListaImpuestosXGasto(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' Activo is True when a Gasto_Impuesto row links the tax to Param.Gasto, because the
            ' joined B.Emp_Id is then non-zero. With no link the ISNULL yields 0, which maps to
            ' False. For example, tax 3 linked to expense 10 is listed with Activo True for Gasto
            ' 10.
            Dim C As New WELVAVEX.AccesoDatos.TCase(New TIsNull(New TField("B", "Emp_Id"), New TValue(0)), New TValue(True), "Activo")
            Dim Jo As TJoin

            C.AddWhen(New TValue(0), New TValue(False))

            Jo = New TJoin(TTipoJoin.Left, "Gasto_Impuesto", "B", True)
            Jo.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Jo.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Jo.Where(New TField("B", "Gasto_Id"), , Param.Gasto)

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Impuesto_Id", "Id"))
            Sql.Selected(New TField("A", "Impuesto_Nombre", "Nombre"))
            Sql.Selected(C)
            Sql.From(New TFrom("Impuesto", "A", True))
            Sql.From(Jo)
            Sql.Where(New TField("A", "Emp_Id"), , Param.Empresa)
            Sql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                Sql.Where(New TField("A", "Impuesto_Id"), , Param.Id)
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                Sql.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Sql.OrdenBy(New TField("A", "Impuesto_Nombre"))
            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ObtenerListaImpuestosXGasto")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Totals the tax percentages assigned to one article. When pSuc_Id is greater than 0, the
    ''' percentages come from that branch's copies in Impuesto_Sucursal; otherwise they come from
    ''' the company-wide Impuesto rows. The result is one row whose PorcImpuesto is the sum. For
    ''' example, taxes of 13 and 2 give 15. Its Impuesto_Id column is the sum of the matched ids,
    ''' and is 0 when no tax matched.
    ''' </summary>
    Public Function ObtenerPorcentajeImpuestoXArticulo(ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            ' The branch is loaded through TSucursal.ListKey; an unknown branch or a failed lookup
            ' returns False with the branch object's message.
            If pSuc_Id > 0 Then
                Dim O As New TSucursal(_Transaccion.Conexion)
                O.Col.Emp_Id = pEmpId
                O.Col.Suc_Id = pSuc_Id
                If Not O.ListKey Then
                    _MsgError = O.MSG_Error
                    Return False
                End If
                ' A branch of type Impresora gets no tax result. Col is reset and False is
                ' returned with _Data unchanged, and _MsgError is not set on this path.
                If O.Col.Tipo = WELVAVEX.AccesoTablas.TTipo_Suc.Impresora Then
                    _Cols.Initialize()
                    Return False
                End If
            End If

            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' SUM over no rows is NULL, so ISNULL turns an article without taxes into a 0
            ' percentage.
            Sql.Selected(New TIsNull(New TSum(New TField("B", "Impuesto_Porcentaje")), New TValue(0), "PorcImpuesto"))
            Sql.Selected(New TIsNull(New TSum(New TField("B", "Impuesto_Id")), New TValue(0), "Impuesto_Id"))
            Sql.From(New TFrom("Impuesto_Articulo", "A", True))
            ' The two From entries are joined only through the Where conditions below: same
            ' company, the same tax id, and the branch when one is given.
            If pSuc_Id > 0 Then
                Sql.From(New TFrom("Impuesto_Sucursal", "B", True))
            Else
                Sql.From(New TFrom("Impuesto", "B", True))
            End If

            Sql.Where(New TField("A", "Emp_Id"), , New TValue(pEmpId))
            Sql.Where(New TField("A", "Articulo_Id"), , New TValue(pArticuloId))
            Sql.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            If pSuc_Id > 0 Then Sql.Where(New TField("B", "Suc_Id"), , New TValue(pSuc_Id))
            Sql.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))

            If Sql.Open Then
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ObtenerPorcentajeImpuestoXArticulo")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same branch check and table choice as ObtenerPorcentajeImpuestoXArticulo, but
    ''' returns one row per tax with its id and percentage instead of a total. For example, taxes of
    ''' 13 and 2 give two rows. An article without taxes gives an empty table and still returns
    ''' True.
    ''' </summary>
    Public Function ObtenerImpuestoXArticulo(ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As Boolean
        Dim Sql As WELVAVEX.AccesoDatos.TQuery
        Try
            If pSuc_Id > 0 Then
                Dim O As New TSucursal(_Transaccion.Conexion)
                O.Col.Emp_Id = pEmpId
                O.Col.Suc_Id = pSuc_Id
                If Not O.ListKey Then
                    _MsgError = O.MSG_Error
                    Return False
                End If
                If O.Col.Tipo = WELVAVEX.AccesoTablas.TTipo_Suc.Impresora Then
                    _Cols.Initialize()
                    Return False
                End If
            End If

            Sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("B", "Impuesto_Id", "Impuesto_Id"))
            Sql.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje"), New TValue(0), "Impuesto_Porcentaje"))
            Sql.From(New TFrom("Impuesto_Articulo", "A", True))
            If pSuc_Id > 0 Then
                Sql.From(New TFrom("Impuesto_Sucursal", "B", True))
            Else
                Sql.From(New TFrom("Impuesto", "B", True))
            End If

            Sql.Where(New TField("A", "Emp_Id"), , New TValue(pEmpId))
            Sql.Where(New TField("A", "Articulo_Id"), , New TValue(pArticuloId))
            Sql.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            If pSuc_Id > 0 Then Sql.Where(New TField("B", "Suc_Id"), , New TValue(pSuc_Id))
            Sql.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))

            If Sql.Open Then
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ObtenerPorcentajeImpuestoXArticulo")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites customer exemptions from a table with Emp_Id, Impuesto_Id, Cliente_Id and Exonerado
    ''' columns. For each row it logs the existing record, removes it, and inserts it again only
    ''' when Exonerado is true. A cleared row therefore ends up deleted, and a checked row ends up
    ''' as a freshly inserted record. Everything runs in one transaction, and any failure rolls back
    ''' every row.
    ''' </summary>
    Public Function SalvarImpuestosExoneradosXCliente(ByVal pDt As DataTable) As Boolean
        Try
            Dim Imp As New TImpuestoExcentoCliente(_Transaccion.Conexion)

            _Transaccion.BeginTransaction()
            For Each R As DataRow In pDt.Rows
                ' A fresh register for each row keeps the previous row's values out of Remove and
                ' Insert.
                Imp.Col = New WELVAVEX.AccesoTablas.TRegImpuestoExcentoCliente
                Imp.Col.Emp_ID = R("Emp_Id")
                Imp.Col.Impuesto_ID = R("Impuesto_Id")
                Imp.Col.Cliente_ID = R("Cliente_Id")
                ' Logging must come before Remove, because it reads the Consecutivo of the very
                ' record that Remove deletes.
                If Not GuardarBitacoraBorrar(Imp.Col) Then Throw New Exception(_MsgError)
                If Not Imp.Remove Then Throw New Exception(Imp.MSG_Error)
                If R("Exonerado") Then
                    If Not Imp.Insert Then Throw New Exception(Imp.MSG_Error)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the Consecutivo of the exemption record matching company, tax and customer, and writes
    ''' a TBitTablaBorrar entry with the table name and that number. When no record exists, as for a
    ''' first-time exemption, it returns True without logging. Only the first matching row is used.
    ''' </summary>
    Private Function GuardarBitacoraBorrar(ByVal pImp As WELVAVEX.AccesoTablas.TRegImpuestoExcentoCliente) As Boolean
        Try
            Dim Bt As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("Consecutivo"))
            Sql.From(New TFrom("Impuesto_Exento_Cliente", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), , pImp.Emp_ID)
            Sql.Where(New TField("A", "Impuesto_Id"), , pImp.Impuesto_ID)
            Sql.Where(New TField("A", "Cliente_Id"), , pImp.Cliente_ID)
            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then
                    Bt.Col.Tabla_Nombre = "Impuesto_Exento_Cliente"
                    Bt.Col.Consecutivo = Sql.Data.Rows(0)("Consecutivo")
                    If Not Bt.Insert Then Throw New Exception(Bt.MSG_Error)
                End If
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same replace-and-reinsert cycle as SalvarImpuestosExoneradosXCliente, keyed by Tipo_Id
    ''' instead of Cliente_Id and working on Impuesto_Exento_Tipo_Cliente, all in one transaction.
    ''' </summary>
    Public Function SalvarImpuestosExoneradosXTipoCliente(ByVal pDt As DataTable) As Boolean
        Try
            Dim Imp As New TImpuestoExcentoTipoCliente(_Transaccion.Conexion)

            _Transaccion.BeginTransaction()
            For Each R As DataRow In pDt.Rows
                Imp.Col = New WELVAVEX.AccesoTablas.TRegImpuestoExcentoTipoCliente
                Imp.Col.Emp_ID = R("Emp_Id")
                Imp.Col.Impuesto_ID = R("Impuesto_Id")
                Imp.Col.Tipo_ID = R("Tipo_Id")
                ' Logs the record before it is removed, for the same reason as in the customer
                ' version.
                If Not GuardarBitacoraBorrarTipoCliente(Imp.Col) Then Throw New Exception(_MsgError)
                If Not Imp.Remove Then Throw New Exception(Imp.MSG_Error)
                If R("Exonerado") Then
                    If Not Imp.Insert Then Throw New Exception(Imp.MSG_Error)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Type-level counterpart of GuardarBitacoraBorrar: logs the Consecutivo of the matching
    ''' Impuesto_Exento_Tipo_Cliente record if one exists, and returns True when none does.
    ''' </summary>
    Private Function GuardarBitacoraBorrarTipoCliente(ByVal pImp As WELVAVEX.AccesoTablas.TRegImpuestoExcentoTipoCliente) As Boolean
        Try
            Dim Bt As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("Consecutivo"))
            Sql.From(New TFrom("Impuesto_Exento_Tipo_Cliente", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), , pImp.Emp_ID)
            Sql.Where(New TField("A", "Impuesto_Id"), , pImp.Impuesto_ID)
            Sql.Where(New TField("A", "Tipo_Id"), , pImp.Tipo_ID)
            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then
                    Bt.Col.Tabla_Nombre = "Impuesto_Exento_Tipo_Cliente"
                    Bt.Col.Consecutivo = Sql.Data.Rows(0)("Consecutivo")
                    If Not Bt.Insert Then Throw New Exception(Bt.MSG_Error)
                End If
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Replaces the tax assignments of one article from pDt. Company and article are read from the
    ''' first row only, and every insert uses that article whatever the other rows hold. Existing
    ''' Impuesto_Articulo rows for the article, and for its Codigo_Hijo if one is set, are deleted
    ''' first. Each row with Activo true is then inserted for both. An empty table commits without
    ''' changes and returns True.
    ''' </summary>
    Public Function SalvarImpuestosXArticulo(ByVal pDt As DataTable) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Impart As New TImpuestoArticulo(_Transaccion.Conexion)
            Dim O As New TArticulo(_Transaccion.Conexion)

            'Primer Prod
            If pDt.Rows.Count > 0 Then
                O.Col.Emp_Id = pDt.Rows(0)("Emp_Id")
                O.Col.Articulo_Id = pDt.Rows(0)("Articulo_Id")
                ' An article that cannot be loaded rolls back and returns False with the article
                ' object's message.
                If O.ListKey Then
                    'Borrar impuestos actuales.
                    Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                    Sql.Table = "Impuesto_Articulo"
                    Sql.Where(New TField("Emp_Id"), , O.Col.Emp_Id)
                    Sql.Where(New TField("Articulo_Id"), , O.Col.Articulo_Id)
                    If Sql.Execute Then
                        ' Trim treats a blank or whitespace-only Codigo_Hijo as no linked article,
                        ' so only a real code triggers the second delete and the mirrored inserts.
                        If Trim(O.Col.Codigo_Hijo) <> "" Then
                            ' Clear drops the first statement's table and conditions so the child
                            ' delete does not also carry the parent's Articulo_Id filter.
                            Sql.Clear()
                            Sql.Table = "Impuesto_Articulo"
                            Sql.Where(New TField("Emp_Id"), , O.Col.Emp_Id)
                            Sql.Where(New TField("Articulo_Id"), , O.Col.Codigo_Hijo)
                            If Not Sql.Execute Then
                                _Transaccion.RollBack()
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "SalvarImpuestosXArticulo")
                                _MsgError = Sql.MSG_Error
                                Return False
                            End If
                        End If
                        'Crear los impuestos nuevos.
                        Impart.Col = New WELVAVEX.AccesoTablas.TRegImpuestoArticulo
                        ' One register is reused for all inserts; every field is overwritten
                        ' before each Insert, so nothing carries over from the previous row.
                        For Each R As DataRow In pDt.Rows
                            If R("Activo") Then
                                Impart.Col.Emp_Id = R("Emp_Id")
                                Impart.Col.Impuesto_Id = R("Impuesto_Id")
                                Impart.Col.Articulo_Id = O.Col.Articulo_Id
                                ' The row's Porcentaje is stored in the assignment's Monto field,
                                ' for the parent article and for the child alike.
                                Impart.Col.Monto = R("Porcentaje")
                                If Not Impart.Insert() Then Throw New Exception(Impart.MSG_Error)
                                If Trim(O.Col.Codigo_Hijo) <> "" Then
                                    Impart.Col.Emp_Id = R("Emp_Id")
                                    Impart.Col.Impuesto_Id = R("Impuesto_Id")
                                    Impart.Col.Articulo_Id = O.Col.Codigo_Hijo
                                    Impart.Col.Monto = R("Porcentaje")
                                    If Not Impart.Insert() Then Throw New Exception(Impart.MSG_Error)
                                End If
                            End If
                        Next
                    Else
                        _Transaccion.RollBack()
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "SalvarImpuestosXArticulo")
                        _MsgError = Sql.MSG_Error
                        Return False
                    End If
                Else
                    _Transaccion.RollBack()
                    _MsgError = O.MSG_Error
                    Return False
                End If
            End If

            ' Reached both after a full rewrite and when pDt has no rows.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums Impuesto_Porcentaje over every tax of Col.Emp_Id, so Col.Emp_Id must be set first. For
    ''' example, taxes of 13 and 2 give 15. A failed query returns 0. A company with no taxes gives
    ''' a NULL sum, whose conversion to Double throws, so it also ends at 0 through the Catch.
    ''' </summary>
    Public Function Obtener_Porcentaje_General_X_Empresa() As Double
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Porc As New WELVAVEX.AccesoDatos.TSum(New TField("Impuesto_Porcentaje"), "Porcentaje")
            Sql.Selected(Porc)
            Sql.From(New TFrom("Impuesto", True))
            Sql.Where(New TField("Emp_Id"), , _Cols.Emp_Id)
            If Sql.Open Then
                Return Sql.Data.Rows(0)("Porcentaje")
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Obtener_Porcentaje_General_X_Empresa")
                _MsgError = Sql.MSG_Error
                Return 0
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns one company's branch-specific taxes for an article, limited to those whose
    ''' Impuesto_Aplica_Compra is 1 in Impuesto_Sucursal. Unlike the sale-side lookups, it does no
    ''' branch-type check and always reads the branch table, so pSuc_Id selects branch rows
    ''' directly. Col is not reset here.
    ''' </summary>
    Public Function ObtenerImpuestoArticuloCompra(ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("B", "Impuesto_Id", "Impuesto_Id"))
            Sql.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje"), New TValue(0), "Impuesto_Porcentaje"))
            Sql.From(New TFrom("Impuesto_Articulo", "A", True))
            Sql.From(New TFrom("Impuesto_Sucursal", "B", True))
            Sql.Where(New TField("A", "Emp_Id"), , New TValue(pEmpId))
            Sql.Where(New TField("A", "Articulo_Id"), , New TValue(pArticuloId))
            Sql.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Suc_Id"), , New TValue(pSuc_Id))
            Sql.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Sql.Where(New TField("B", "Impuesto_Aplica_Compra"), , New TValue(1))
            If Sql.Open Then
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                Return True
            Else
                Throw New Exception(Sql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ObtenerImpuestoArticuloCompra")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Called by ListKey only after at least one row came back, so Rows(0) exists. The key columns
    ''' are copied as they are; NULL name, percentage and flags become an empty string, 0 and True.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Impuesto_Id = .Item("Impuesto_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Impuesto_Nombre")), .Item("Impuesto_Nombre"), "")
            _Cols.Porcentaje = IIf(Not IsDBNull(.Item("Impuesto_Porcentaje")), .Item("Impuesto_Porcentaje"), 0)
            _Cols.Aplica_Venta = IIf(Not IsDBNull(.Item("Impuesto_Aplica_Venta")), .Item("Impuesto_Aplica_Venta"), True)
            _Cols.Aplica_Compra = IIf(Not IsDBNull(.Item("Impuesto_Aplica_Compra")), .Item("Impuesto_Aplica_Compra"), True)
        End With
    End Sub
    ''' <summary>
    ''' Returns MAX(Impuesto_Id) + 1 within Col.Emp_Id, so ids are numbered per company. A company
    ''' with no taxes has a NULL maximum and gets 1; existing ids 1, 2 and 5 give 6. A query failure
    ''' throws, which Insert catches.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Impuesto_id"), "Maximo"))
        Sql.From(New TFrom("Impuesto", "A", True))
        Sql.Where(New TField("A", "Emp_Id"), , _Cols.Emp_Id)
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Deletes this tax's per-branch copies from Impuesto_Sucursal, matching Col's company and tax
    ''' id; the result of Execute decides success.
    ''' </summary>
    Private Function Eliminar_Impuesto_x_Sucursal() As Boolean
        Try
            Dim Gi As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Gi.Table = "Impuesto_Sucursal"
            Gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If Gi.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Gi.MSG_Error, "Eliminar_Impuesto_x_Sucursal")
                _MsgError = Gi.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every article assignment of this tax from Impuesto_Articulo for Col's company.
    ''' </summary>
    Private Function Eliminar_Impuesto_x_Articulo() As Boolean
        Try
            Dim Gi As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Gi.Table = "Impuesto_Articulo"
            Gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If Gi.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Gi.MSG_Error, "Eliminar_Impuesto_x_Articulo")
                _MsgError = Gi.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the service assignments of this tax from PV_Servicio_Impuesto for Col's company.
    ''' </summary>
    Private Function Eliminar_Impuesto_x_Servicio() As Boolean
        Try
            Dim Gi As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Gi.Table = "PV_Servicio_Impuesto"
            Gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If Gi.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Gi.MSG_Error, "Eliminar_Impuesto_x_Servicio")
                _MsgError = Gi.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears both exemption tables for this tax: customer-level first, then customer-type level.
    ''' The second delete runs only if the first succeeded.
    ''' </summary>
    Private Function Eliminar_Impuesto_x_Exento() As Boolean
        Try
            Dim Gi As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Gi.Table = "Impuesto_Exento_Cliente"
            Gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If Gi.Execute Then
                ' Clear resets table and conditions so the second statement is built with only its
                ' own company and tax filters.
                Gi.Clear()
                Gi.Table = "Impuesto_Exento_Tipo_Cliente"
                Gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                Gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
                If Gi.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Gi.MSG_Error, "Eliminar_Impuesto_x_Exento")
                    _MsgError = Gi.MSG_Error
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Gi.MSG_Error, "Eliminar_Impuesto_x_Exento")
                _MsgError = Gi.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the accounting links of this tax from Cadena_Impuesto_Cuenta_Conta; Remove runs it
    ''' first among the dependent deletes.
    ''' </summary>
    Private Function Eliminar_Impuesto_Cuenta_Conta() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Cadena_Impuesto_Cuenta_Conta"
            Sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Eliminar_Impuesto_Cuenta_Conta")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the tax row, then records the executed statement through _Bitacora. With
    ''' _TieneTransaccion False, the log save gets its own transaction; Remove passes True so the
    ''' caller's transaction is used. An error while saving the log is caught inside and does not
    ''' change the True result.
    ''' </summary>
    Private Function Eliminar_Impuesto(Optional ByVal _TieneTransaccion As Boolean = False) As Boolean
        Try
            ' The concept is the runtime type name, so an instance of a derived class logs under
            ' that class's name.
            _Bitacora.Concepto = Me.GetType.Name
            Dim gi As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            gi.Table = "Impuesto"
            gi.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            gi.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            If gi.Execute Then
                ' Records the text of the generated delete statement against the company.
                _Bitacora.Add("Impuesto", gi.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                Try
                    If Not _TieneTransaccion Then _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
                    If Not _TieneTransaccion Then _Transaccion.Commit()
                Catch ex As Exception
                    If Not _TieneTransaccion Then _Transaccion.RollBack()
                End Try
                Return True
            Else
                Dim I As Integer = -1
                ' InStr returns a 1-based position, or 0 when not found, and CompareMethod.Text
                ' ignores case. A match on either the ticket-detail or the invoice-detail foreign
                ' key name means the tax is still referenced, and the raw error becomes a message
                ' that the tax has related transactions. Any other error is passed through
                ' unchanged.
                I = InStr(gi.MSG_Error, "FK_Ticket_Detalle_Impuestos_Impuesto", CompareMethod.Text)
                If I > 0 Then
                    _MsgError = "No se puede eliminar el impuesto ya que tiene transacciones relacionadas"
                Else
                    I = -1
                    I = InStr(gi.MSG_Error, "FK_Factura_Detalle_Impuestos_Impuesto", CompareMethod.Text)
                    If I > 0 Then
                        _MsgError = "No se puede eliminar el impuesto ya que tiene transacciones relacionadas"
                    Else
                        _MsgError = gi.MSG_Error
                    End If
                End If
                I = -1
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
