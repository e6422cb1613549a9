' Records which clients belong to a company's volume promotions, as rows of
' Promocion_Volumen_Cliente keyed by Emp_Id, Promocion_Id and Cliente_Id. The caller fills the
' shared record through Col, then calls an add or delete method. Those methods, the existence
' check and the identity query all read their key values from that record and run on the
' connection of the inherited _Transaccion. The listing method instead takes its keys as arguments
' and joins Cliente to add client names. Failures are logged with Save_Msg and copied to
' _MsgError, and the method returns False or Nothing instead of letting the exception escape.
Imports WELVAVEX.AccesoDatos

Public Class TPromocionVolumenCliente
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Single shared record: its Emp_Id, Promocion_Id and Cliente_Id feed the insert, delete,
    ''' existence check and identity query, and Record_Load writes into it, so set it through Col
    ''' before calling those methods.
    ''' </summary>
    Private _Cols As AccesoTablas.TRegPromocionVolumenCliente
    Private _Bitacora As BITACORASQL.TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' A fresh record is created here so Col never returns Nothing on a new instance.
        _Cols = New AccesoTablas.TRegPromocionVolumenCliente()
    End Sub

    Public Property Col As AccesoTablas.TRegPromocionVolumenCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegPromocionVolumenCliente)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three key columns from _Cols and stamps Promocion_Fec_Actualizacion with the
    ''' current time. Unlike Promocion_Volumen_Agrega_Cliente, it does not check Cliente first. A
    ''' failed Execute is logged under the source "Insert", while an exception is logged under
    ''' ex.Source.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim SqlInsert As New TInsert(_Transaccion.Conexion)
            SqlInsert.Table = "Promocion_Volumen_Cliente"
            SqlInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SqlInsert.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
            SqlInsert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            SqlInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If SqlInsert.Execute() Then
                Insert = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SqlInsert.MSG_Error, "Insert")
                _MsgError = SqlInsert.MSG_Error
                Insert = False
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Modify = True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Remove = True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Remove = False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ListKey = False
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the same four columns as Insert, but only after Existe_Cliente confirms the client in
    ''' Cliente. When the check returns False, _MsgError is set to the not-found text naming
    ''' Col.Cliente_Id and nothing is logged. A failed lookup also takes this branch, and its query
    ''' error in _MsgError is replaced by that text.
    ''' </summary>
    Public Function Promocion_Volumen_Agrega_Cliente() As Boolean

        Const s_NOMBRE_FUNCION = "Promocion_Volumen_Agrega_Cliente"

        Dim bResultado As Boolean = True
        Try

            If Existe_Cliente() Then
                Dim SqlInsert As New TInsert(_Transaccion.Conexion)
                SqlInsert.Table = "Promocion_Volumen_Cliente"
                SqlInsert.Into("Emp_Id", New TValue(Col.Emp_Id))
                SqlInsert.Into("Promocion_Id", New TValue(Col.Promocion_Id))
                SqlInsert.Into("Cliente_Id", New TValue(Col.Cliente_Id))
                SqlInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
                ' Throwing sends a failed Execute through the single Catch, so the error is logged
                ' and stored once.
                If Not SqlInsert.Execute() Then Throw New System.Exception(SqlInsert.MSG_Error)
            Else
                _MsgError = "El cliente indicado " & Col.Cliente_Id & ", no existe."
                Return False
            End If

        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            bResultado = False
        End Try

        Return bResultado
    End Function

    ''' <summary>
    ''' Returns the links for one company and promotion. There are three outcomes: a filled list, an
    ''' empty list when no rows match, or Nothing when the query fails to open or an exception is
    ''' raised. Callers must test for Nothing separately from Count = 0. Emp_Id is not copied into
    ''' the returned records.
    ''' </summary>
    Public Function Promocion_Volumen_Lista_Clientes(ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As List(Of AccesoTablas.TRegPromocionVolumenCliente)
        Const s_NOMBRE_FUNCION = "Promocion_Volumen_Lista_Clientes"

        Dim bResultado As Boolean = True

        Try
            Dim oLista As New List(Of AccesoTablas.TRegPromocionVolumenCliente)

            Dim qryClientes As New TQuery(_Transaccion.Conexion)
            ' Inner join: a link whose client has no row in Cliente for the same company is left
            ' out of the result. The two Where calls on the join compare fields of A and B,
            ' matching on both Emp_Id and Cliente_Id.
            Dim oJoinCliente As New TJoin(TTipoJoin.Inner, "Cliente", "B", True)
            With oJoinCliente
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))
            End With

            qryClientes.Selected(New TField("A", "Consecutivo"))
            qryClientes.Selected(New TField("A", "Promocion_Id"))
            qryClientes.Selected(New TField("A", "Cliente_Id"))
            qryClientes.Selected(New TField("B", "Cliente_Nombre"))
            qryClientes.From(New TFrom("Promocion_Volumen_Cliente", "A", True))
            qryClientes.From(oJoinCliente)
            qryClientes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            qryClientes.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromocion_Id))
            If qryClientes.Open Then
                ' With zero rows, the empty list created above is kept, so the caller gets a list
                ' with no items rather than Nothing.
                If qryClientes.RowCount > 0 Then

                    ' CInt and CStr throw on a DBNull column. A row with a null Cliente_Nombre,
                    ' for example, sends the method to the Catch, and the caller receives Nothing.
                    oLista = (From DataRows In qryClientes.Data.Rows
                              Select New AccesoTablas.TRegPromocionVolumenCliente() With {.Consecutivo = CInt(DataRows("Consecutivo")),
                                  .Cliente_Id = CInt(DataRows("Cliente_Id")),
                                  .Cliente_Nombre = CStr(DataRows("Cliente_Nombre")),
                                  .Promocion_Id = CInt(DataRows("Promocion_Id"))}).ToList()
                End If
            Else
                oLista = Nothing
            End If

            Promocion_Volumen_Lista_Clientes = oLista

        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Promocion_Volumen_Lista_Clientes = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching all three keys taken from Col. A failed Execute is thrown into the
    ''' Catch, which logs under this method's name rather than ex.Source, and the method returns
    ''' False.
    ''' </summary>
    Public Function Promocion_Volumen_Elimina_Cliente() As Boolean
        Const s_NOMBRE_FUNCION = "Promocion_Volumen_Elimina_Cliente"

        Dim bResultado As Boolean = True
        Try

            Dim SqlDelete As New TDelete(_Transaccion.Conexion)
            SqlDelete.Table = "Promocion_Volumen_Cliente"
            SqlDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
            SqlDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(Col.Promocion_Id))
            SqlDelete.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Col.Cliente_Id))
            If Not SqlDelete.Execute() Then Throw New System.Exception(SqlDelete.MSG_Error)


        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, s_NOMBRE_FUNCION)
            _MsgError = ex.Message
            bResultado = False
        End Try

        Return bResultado
    End Function

    ''' <summary>
    ''' Initialize clears any previous values before the first row of the first table in _Data is
    ''' copied. This needs at least one row and a Cliente_Nombre column in that table. Consecutivo
    ''' is not loaded here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim DataRows As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = DataRows.Item("Emp_Id")
        _Cols.Promocion_Id = DataRows.Item("Promocion_Id")
        _Cols.Cliente_Id = DataRows.Item("Cliente_Id")
        _Cols.Cliente_Nombre = DataRows.Item("Cliente_Nombre")
        DataRows = Nothing
    End Sub

    ''' <summary>
    ''' Next promotion number for the company in _Cols.Emp_Id: the highest Promocion_Id in
    ''' Promocion_Volumen_Cliente for that company plus one. For example, a maximum of 7 gives 8.
    ''' When the company has no rows, MAX is NULL and the result is 1. A query that fails to open
    ''' raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim consec As New TQuery(_Transaccion.Conexion)
        consec.Selected(New TMax(New TField("A", "Promocion_Id"), "Maximo"))
        consec.From(New TFrom("Promocion_Volumen_Cliente", "A", True))
        consec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

        If consec.Open Then
            If IsDBNull(consec.Data.Rows(0).Item("Maximo")) Then
                GetNext_Identity = 1
            Else
                ' Item returns Object, so the maximum is converted when one is added. For example,
                ' a stored 7 gives 8.
                GetNext_Identity = consec.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(consec.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the query opens and at least one Cliente row matches Emp_Id and
    ''' Cliente_Id from _Cols. A failed open or an exception also returns False after logging, so
    ''' the result alone does not separate a missing client from a failed lookup; _MsgError does.
    ''' </summary>
    Private Function Existe_Cliente() As Boolean
        Try

            Dim qryCliente As New TQuery(_Transaccion.Conexion)
            qryCliente.Selected(New TField("A", "Emp_Id"))
            qryCliente.Selected(New TField("A", "Cliente_Id"))
            qryCliente.Selected(New TField("A", "Cliente_Nombre"))
            qryCliente.From(New TFrom("Cliente", "A", True))
            qryCliente.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qryCliente.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cliente_Id))

            If qryCliente.Open Then
                Return (qryCliente.RowCount > 0)
            Else
                MENSAJES.Metodos.Save_Msg(Me, qryCliente.MSG_Error, "Existe_Cliente")
                _MsgError = qryCliente.MSG_Error
                Return False
            End If

        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Existe_Cliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
