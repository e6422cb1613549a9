' Handles web draft orders. Single article lines are added to and removed from Pv_Prefactura_Web,
' and three checks load either the pending lines, the stock shortfalls or the client's credit
' fields into Me._Data. InsertWeb turns a draft into a stored document inside one transaction. The
' queries take their keys from _Cols, while Delete_PrefacturaWeb and Insertar_Bitacora_Pedido take
' them from the first row of the first table in Me._Data and copy them into _Cols, so that table
' must be loaded before those calls. Every method reports failure the same way: it logs through
' Save_Msg, keeps the text in _MsgError and returns False instead of throwing, and InsertWeb turns
' that back into an exception so the whole sequence is rolled back.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoTablas.Metodos
Imports Newtonsoft.Json
Imports WELVAVEX.FacturacionElectronica.Clases
Imports WELVAVEX.FacturacionElectronica.Constantes

Partial Public Class TPrefacProforma
    Inherits TManagerTable
    ''' <summary>
    ''' Header record of the document. Its Emp_Id, Suc_Id, Usuario_Id, Cliente_Id and Bodega_Id are
    ''' the filter keys of the web queries, and its Tipo decides whether InsertWeb updates the
    ''' proforma header. Delete_PrefacturaWeb and Insertar_Bitacora_Pedido overwrite some of its
    ''' keys from Me._Data.
    ''' </summary>
    Private _Cols As New TRegPrefacProforma
    Private _ColsDetalle As New TRegPrefacProformaDet
    Private _ParamEmpresa As TRegParamEmpresa
    Private _Moneda_Tipo_Cambio As TMonedaCambio

    Private _Verificar_Cliente As Boolean = False

    Private _SucursalActual As String
    Private _SucEmail As String
    Private _ClienteActual As String
    Private _DocumentoActual As Integer
    Private _ClienteTelefono As String
    Private _ClienteEmail As String
    Private _DestinoEmail As String
    Private _EmpresaNombre As String

    'Prefactura Email
    Private _CBTotal As Double
    Private _DescTotal As Double
    Private _GastoTotal As Double
    Private _ImpuestoTotal As Double
    Private _CNTotal As Double
    Private _DtDetalle As DataTable
    Private _TituloHtml As String
    Private _Cant_Lineas As Integer
    Private _Esquema_Email_Prefactura As Integer = 6

    ''' <summary>
    ''' Every statement in this file is built on Me._Transaccion.Conexion, so it runs inside
    ''' whatever transaction is open on that connection; InsertWeb is the only method here that
    ''' opens one itself.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Hands out the same _Cols instance the queries read, so setting its keys through Col before a
    ''' call is how callers choose the filters; assigning a new record replaces it for every later
    ''' call.
    ''' </summary>
    Public Property Col() As TRegPrefacProforma
        Get
            Return _Cols
        End Get
        Set(value As TRegPrefacProforma)
            _Cols = value
        End Set
    End Property
    Public Property ColDetalle() As TRegPrefacProformaDet
        Get
            Return _ColsDetalle
        End Get
        Set(value As TRegPrefacProformaDet)
            _ColsDetalle = value
        End Set
    End Property
    Public Property Verificar_Cliente() As Boolean
        Get
            Return _Verificar_Cliente
        End Get
        Set(value As Boolean)
            _Verificar_Cliente = value
        End Set
    End Property

#Region "Web"
    ''' <summary>
    ''' Adds one draft line for one article. Fecha_Actualizacion is stamped with the local clock at
    ''' the moment of writing, while Fecha_Inicio keeps the caller's value. Nothing here looks for
    ''' an existing line of the same article.
    ''' </summary>
    Public Function Insert_PrefacturaWeb(ByVal pPrefacturaWeb As TRegPrefactura_Web) As Boolean
        Try

            Dim Info As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Info.Table = "Pv_Prefactura_Web"
            Info.Into("Emp_id", New TValue(pPrefacturaWeb.Emp_Id))
            Info.Into("Suc_Id", New TValue(pPrefacturaWeb.Suc_Id))
            Info.Into("Usuario_Id", New TValue(pPrefacturaWeb.Usuario_Id))
            Info.Into("Articulo_Id", New TValue(pPrefacturaWeb.Articulo_Id))
            Info.Into("Cliente_Id", New TValue(pPrefacturaWeb.Cliente_Id))
            Info.Into("Cantidad", New TValue(pPrefacturaWeb.Cantidad))
            Info.Into("Fecha_Actualizacion", New TValue(Now))
            Info.Into("Fecha_Inicio", New TValue(pPrefacturaWeb.Fecha_Inicio))

            ' A False result from Execute is handled like an exception: it is logged under the
            ' method name and its text is kept in _MsgError for the caller.
            If Info.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "Insert_PrefacturaWeb")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert_PrefacturaWeb")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the lines of a single article from one user's draft for one client, matching all
    ''' five keys. For example, with articles 10 and 20 in the draft, passing Articulo_Id 10 leaves
    ''' the lines of 20 in place. Unlike Delete_PrefacturaWeb, the keys come from the argument, not
    ''' from Me._Data.
    ''' </summary>
    Public Function Delete_PrefacturaWeb_Detalle(ByVal pPrefacturaWeb As TRegPrefactura_Web) As Boolean
        Try
            Dim Info As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            Info.Table = "Pv_Prefactura_Web"
            Info.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pPrefacturaWeb.Emp_Id))
            Info.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pPrefacturaWeb.Suc_Id))
            Info.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pPrefacturaWeb.Usuario_Id))
            Info.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pPrefacturaWeb.Articulo_Id))
            Info.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(pPrefacturaWeb.Cliente_Id))
            If Info.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "Delete_PrefacturaWeb_Detalle")
                Me._MsgError = Info.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete_PrefacturaWeb_Detalle")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one log row for a web order. The keys and the client name come from the first row of
    ''' the first table in Me._Data, which must have Emp_Id, Suc_Id, Usuario_Id, Cliente_Id,
    ''' Vendedor_Id and Prefactura_Cliente columns. A missing table, row or column, or a DBNull key,
    ''' throws during the CType conversion and ends as False.
    ''' </summary>
    Public Function Insertar_Bitacora_Pedido(ByVal pFechaInicio As Date, pComentario As String, Optional pEsPedido As Boolean = True) As Boolean
        Dim Info As TInsert
        Dim Row As DataRow

        Try

            Info = New TInsert(Me._Transaccion.Conexion)
            Row = Me._Data.Tables(0).Rows(0)
            ' These assignments change _Cols itself, so after the call the header keys hold the
            ' values read from the row.
            _Cols.Emp_Id = CType(Row.Item("Emp_Id"), Integer)
            _Cols.Suc_Id = CType(Row.Item("Suc_Id"), Integer)
            _Cols.Usuario_Id = CType(Row.Item("Usuario_Id"), Integer)
            _Cols.Cliente_Id = CType(Row.Item("Cliente_Id"), Integer)
            _Cols.Vendedor_Id = CType(Row.Item("Vendedor_Id"), Integer)

            Info.Table = "Pv_Prefactura_Web_Bitacora"
            Info.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Info.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Info.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Info.Into("Vendedor_Id", New TValue(_Cols.Vendedor_Id))
            Info.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Info.Into("Cliente_Nombre", New TValue(Row.Item("Prefactura_Cliente")))
            Info.Into("Fecha_Inicia", New TValue(pFechaInicio))
            ' Fecha_Inicia is the caller's start time and Fecha_Finaliza the moment of writing, so
            ' together they mark when the order session began and ended.
            Info.Into("Fecha_Finaliza", New TValue(Now))
            ' With the default pEsPedido = True, which is how InsertWeb calls this, pComentario is
            ' ignored. The row then carries _Cols.Prefactura_Id, which is not read from the row
            ' here and so must already be set. With False the row is a note without a document:
            ' Prefactura_Id is 0 and the caller's comment is stored.
            If pEsPedido Then
                Info.Into("Prefactura_Id", New TValue(_Cols.Prefactura_Id))
                Info.Into("Comentario", New TValue("Prefactura realizada"))
            Else
                Info.Into("Prefactura_Id", New TValue(0))
                Info.Into("Comentario", New TValue(pComentario))
            End If

            If Info.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "Insertar_Bitacora_Pedido")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_Bitacora_Pedido")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empties the whole draft of one user for one client in a branch. Unlike
    ''' Delete_PrefacturaWeb_Detalle there is no article filter, so every article line is removed.
    ''' The keys come from the first row of the first table in Me._Data and are copied into _Cols,
    ''' so that row must be loaded before the call.
    ''' </summary>
    Public Function Delete_PrefacturaWeb() As Boolean
        Try
            Dim info As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            Dim Row As DataRow = Me._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(Row.Item("Emp_Id"), Integer)
            _Cols.Suc_Id = CType(Row.Item("Suc_Id"), Integer)
            _Cols.Usuario_Id = CType(Row.Item("Usuario_Id"), Integer)
            _Cols.Cliente_Id = CType(Row.Item("Cliente_Id"), Integer)

            info.Table = "Pv_Prefactura_Web"
            info.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            info.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            info.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            info.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Cliente_Id))
            If info.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, info.MSG_Error, "Delete_PrefacturaWeb")
                Me._MsgError = info.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete_PrefacturaWeb")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the document in a fixed order inside one transaction. The header goes first, then
    ''' detail, bonuses, discounts, expenses, article expenses, taxes, promotions, services and
    ''' sponsor. After these come the proforma header update for prefacturas, the removal of the web
    ''' draft and the log row. Each step returns False with its text in _MsgError, and throwing that
    ''' text here sends control to the catch, which rolls back everything written so far.
    ''' </summary>
    Public Function InsertWeb(ByVal pFechaInicio As Date, pComentario As String) As Boolean
        Try
            Me._Transaccion.BeginTransaction()
            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Bonificaciones() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Gasto() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Articulo_Gasto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Promociones() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Servicios() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Patrocinador() Then
                Throw New Exception(_MsgError)
            End If
            ' Only a document whose Tipo is Prefactura updates the proforma header; every other
            ' type skips this step.
            If _Cols.Tipo = tipoFactura.Prefactura Then
                If Not Actualizar_Proforma_Encabezado() Then
                    Throw New Exception(_MsgError)
                End If
            End If
            ' The draft is removed inside the same transaction, so if writing the log row
            ' afterwards fails, the rollback brings the draft lines back.
            If Not Delete_PrefacturaWeb() Then
                Throw New Exception(_MsgError)
            End If


            'Insertamos en la bitacora
            If Not Insertar_Bitacora_Pedido(pFechaInicio, pComentario) Then
                Throw New Exception(_MsgError)
            End If


            ' Commit is reached only when every step before it returned True.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' A failed step has already logged its own message under its method name, so the same
            ' text is logged again here under ex.Source before the rollback.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs a visit that produced no document, so Prefactura_Id is always 0. Unlike
    ''' Insertar_Bitacora_Pedido, every key comes from the argument, and neither Me._Data nor _Cols
    ''' is read or changed. Fecha_Finaliza is the moment of writing.
    ''' </summary>
    Public Function Insertar_Bitacora_Visita(pRegPrefactura_Web_Bitacora As TRegPrefactura_Web_Bitacora) As Boolean
        Dim Info As TInsert

        Try

            Info = New TInsert(Me._Transaccion.Conexion)

            Info.Table = "Pv_Prefactura_Web_Bitacora"
            Info.Into("Emp_id", New TValue(pRegPrefactura_Web_Bitacora.Emp_Id))
            Info.Into("Suc_Id", New TValue(pRegPrefactura_Web_Bitacora.Suc_Id))
            Info.Into("Usuario_Id", New TValue(pRegPrefactura_Web_Bitacora.Usuario_Id))
            Info.Into("Cliente_Id", New TValue(pRegPrefactura_Web_Bitacora.Cliente_Id))
            Info.Into("Cliente_Nombre", New TValue(pRegPrefactura_Web_Bitacora.Cliente_Nombre))
            Info.Into("Fecha_Inicia", New TValue(pRegPrefactura_Web_Bitacora.Inicia))
            Info.Into("Fecha_Finaliza", New TValue(Now))
            Info.Into("Prefactura_Id", New TValue(0))
            Info.Into("Comentario", New TValue(pRegPrefactura_Web_Bitacora.Comentario))
            Info.Into("Vendedor_Id", New TValue(pRegPrefactura_Web_Bitacora.Vendedor_Id))


            If Info.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "Insertar_Bitacora_Visita")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_Bitacora_Visita")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the draft lines of the user and client held in _Cols, so Emp_Id, Suc_Id, Usuario_Id
    ''' and Cliente_Id must be set first. True only means the query ran: an empty draft still
    ''' returns True with an empty table, so callers have to check the row count.
    ''' </summary>
    Public Function PrefacProformaWeb_Verifica() As Boolean
        Try
            Dim Info As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Info.Selected(New TField("A", "Emp_Id"))
            Info.Selected(New TField("A", "Suc_Id"))
            Info.Selected(New TField("A", "Usuario_Id"))
            Info.Selected(New TField("A", "Cliente_Id"))
            Info.Selected(New TField("A", "Articulo_Id"))
            Info.Selected(New TField("A", "Cantidad"))
            Info.Selected(New TField("A", "Fecha_Inicio"))
            Info.From(New WELVAVEX.AccesoDatos.TFrom("Pv_Prefactura_Web", "A", True))
            Info.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Info.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Info.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Info.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

            If Info.Open Then
                ' Me.Clear() runs only after a successful Open, so a failed query leaves Me._Data
                ' as it was.
                Me.Clear()
                Info.Data.TableName = "Pv_Prefactura_Web"
                Me._Data.Tables.Add(Info.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "PrefacProformaWeb_Verifica")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the draft articles whose total quantity is not covered by the free stock of the
    ''' warehouse in _Cols.Bodega_Id, so that key and the draft keys in _Cols must be set before the
    ''' call. True only means the query ran; an empty table means no draft article is short.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaExistencias() As Boolean
        Dim xAxB_Existencia As Object
        Try
            xAxB_Existencia =
            New TExpOperation(New TField("B", "AxB_Existencia"),
            OperacionExp.Resta, New TField("B", "AxB_Comprometido"))
            Dim Info As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Info.Selected(New TField("A", "Articulo_Id"))
            Info.Selected(New TField("C", "Articulo_Nombre"))
            Info.From(New WELVAVEX.AccesoDatos.TFrom("Pv_Prefactura_Web", "A", True))
            Info.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_x_Bodega", "B", True))
            Info.From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "C", True))
            Info.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Info.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Info.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Info.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            Info.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            ' B and C are joined to A through these equalities in the filter rather than through
            ' join clauses, so a draft line whose article is missing from Articulo also drops out
            ' of the result.
            Info.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Info.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Info.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Info.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Info.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            ' Only lines of articles whose total draft quantity exceeds the free stock (existence
            ' minus committed) are returned. For example, existence 10 and committed 4 leave 6
            ' free: a total of 7 is listed and a total of 6 is not. The quantities of all draft
            ' lines of the same article are added up, so two lines of 4 with 6 free are listed. An
            ' article with no Articulo_x_Bodega row in this warehouse fails the B conditions and
            ' is never listed.
            Info.Where(New TField("", "(Select Sum(X.Cantidad) From Pv_Prefactura_Web X Where X.Emp_Id = A.Emp_Id And X.Suc_Id = A.Suc_Id And X.Usuario_Id = A.Usuario_Id And X.Cliente_Id = A.Cliente_Id And X.Articulo_Id = A.Articulo_Id)"), OperadoresFiltros.Mayor, xAxB_Existencia)

            If Info.Open Then
                Me.Clear()

                ' Only Articulo_Id and Articulo_Nombre come back, stored under the table name
                ' Pv_Prefactura_Web.
                Info.Data.TableName = "Pv_Prefactura_Web"
                Me._Data.Tables.Add(Info.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "PrefacProformaWeb_VerificaExistencias")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the credit fields of the client in _Cols, filtered by Emp_Id and Cliente_Id only, so
    ''' branch and user play no part. The method just loads the overdue invoices, credit limit,
    ''' balance, pending draft balance and cash-only flag; weighing them is left to the caller. An
    ''' unknown client gives an empty table and still returns True.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaCreditoCliente() As Boolean
        Try
            Dim Info As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Info.Selected(New TField("A", "Cliente_Factura_Vencida"))
            Info.Selected(New TField("A", "Cliente_Credito_Limite"))
            Info.Selected(New TField("A", "Cliente_Credito_Saldo"))
            Info.Selected(New TField("A", "Cliente_Saldo_Prefactura"))
            Info.Selected(New TField("A", "Cliente_Solo_Efectivo"))

            Info.From(New WELVAVEX.AccesoDatos.TFrom("Cliente", "A", True))
            Info.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Info.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

            If Info.Open Then
                Me.Clear()
                ' The result table gets its own name, unlike the other two checks, which both use
                ' Pv_Prefactura_Web.
                Info.Data.TableName = "PrefacProformaWeb_VerificaCreditoCliente"
                Me._Data.Tables.Add(Info.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Info.MSG_Error, "PrefacProformaWeb_VerificaCreditoCliente")
                Me._MsgError = Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
