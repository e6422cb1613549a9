' Manages rows of the PV_Cola_Envio_Correo table, which queues invoice sends with an address,
' phone, attempt counter and last error. The Col record is the shared state: Insert writes all its
' fields, Modify updates a row chosen by its Consecutivo, and ListKey fills it back from the
' database through Record_Load. List and ColaEnviaCorreo_Listar instead leave their result sets in
' _Data for the caller to read. Every method reports failure by returning False with the reason in
' _MsgError rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TColaEnviaCorreo
    Inherits TManagerTable

    Private _Cols As New TRegColaEnvioCorreo
    Private _Sucursales As String
    ''' <summary>
    ''' The current queue record. Insert, Modify and ListKey read their values or key from it, and
    ''' ListKey overwrites it. Assigning a new object replaces the instance they all use.
    ''' </summary>
    Public Property Col() As TRegColaEnvioCorreo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegColaEnvioCorreo)
            _Cols = value
        End Set
    End Property
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Copies every column except Consecutivo from Col into a new row. It runs on the current
    ''' connection without opening its own transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New Tinsert(Me._Transaccion.Conexion)

            Ins.Table = "PV_Cola_Envio_Correo"

            Ins.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))

            Ins.Into("TipoDoc_Id", New TValue(Me._Cols.TipoDoc_Id))

            Ins.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
            Ins.Into("Caja_Id", New TValue(Me._Cols.Caja_Id))
            Ins.Into("Factura_Id", New TValue(Me._Cols.Factura_Id))

            Ins.Into("Cola_Monto", New TValue(Me._Cols.Cola_Monto))
            Ins.Into("Cola_Detalle", New TValue(Me._Cols.Cola_Detalle))
            Ins.Into("Cola_Fecha", New TValue(Me._Cols.Cola_Fecha))
            Ins.Into("Cola_Ultimo_Envio", New TValue(Me._Cols.Cola_Ultimo_Envio))
            Ins.Into("Cola_Correo", New TValue(Me._Cols.Cola_Correo))
            Ins.Into("Cola_Intento", New TValue(Me._Cols.Cola_Intento))
            Ins.Into("Cola_MSG_Error", New TValue(Me._Cols.Cola_MSG_Error))

            Ins.Into("FacturaTipo_id", New TValue(Me._Cols.FacturaTipo_Id))
            Ins.Into("Cola_Telefono", New TValue(Me._Cols.Cola_Telefono))

            ' A failed execute is turned into an exception so the single catch block both logs the
            ' message and stores it in _MsgError.
            If Not Ins.Execute Then
                Throw New Exception(Ins.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates the row whose Consecutivo matches Col. Only the address and phone come from Col.
    ''' Cola_Ultimo_Envio is set to the current time, Cola_Intento to 0 and Cola_MSG_Error to empty,
    ''' so the row no longer matches the Cola_Intento = 3 filter of ColaEnviaCorreo_Listar. This
    ''' method neither logs nor manages a transaction; Modify supplies both.
    ''' </summary>
    Private Function Modificar_PV_Cola_Envio_Correo() As Boolean
        Try
            Dim Modi As New TUpdate(Me._Transaccion.Conexion)

            Modi.Table = "PV_Cola_Envio_Correo"

            Modi.SetValue("Cola_Ultimo_Envio", New TValue(Now))
            Modi.SetValue("Cola_Correo", New TValue(Me._Cols.Cola_Correo))
            Modi.SetValue("Cola_Intento", New TValue(0))
            Modi.SetValue("Cola_MSG_Error", New TValue(""))
            Modi.SetValue("Cola_Telefono", New TValue(Me._Cols.Cola_Telefono))

            Modi.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo))


            If Modi.Execute Then
                Return True
            Else
                _MsgError = Modi.MSG_Error
                Return False
            End If
        Catch EX As Exception
            _MsgError = EX.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Wraps the update in a transaction. A False result from the helper is rethrown with its
    ''' message so that the catch block logs it and rolls back. Commit is reached only when the
    ''' update succeeded.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Fecha As DateTime = Now
            Me._Transaccion.BeginTransaction()

            If Not Modificar_PV_Cola_Envio_Correo() Then
                Throw New Exception(_MsgError)
            End If

            Me._Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Me._Transaccion.Rollback()
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Precondition: Col.Consecutivo must hold the key to load. Returns True with Col filled when
    ''' the row exists. With no row it returns False, sets _Eof and "No hay datos", and resets Col
    ''' through Initialize.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Cola_Monto"))
            Query.Selected(New TField("A", "Cola_Detalle"))
            Query.Selected(New TField("A", "Cola_Fecha"))
            Query.Selected(New TField("A", "Cola_Ultimo_Envio"))
            Query.Selected(New TField("A", "Cola_Correo"))
            Query.Selected(New TField("A", "Cola_Intento"))
            Query.Selected(New TField("A", "Cola_MSG_Error"))
            Query.Selected(New TField("A", "FacturaTipo_id"))
            Query.Selected(New TField("A", "Cola_Telefono"))

            Query.From(New TFrom("PV_Cola_Envio_Correo", "A", True))


            Query.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' _Data is cleared before the new table is added so that the result lands at
                    ' Tables(0), the table Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Query.Data)

                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads a set of rows for the company in Param into _Data. An empty result still returns True,
    ''' and only _Eof shows it. Col is reset rather than loaded, so callers read the rows from
    ''' _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Cola_Monto"))
            Query.Selected(New TField("A", "Cola_Detalle"))
            Query.Selected(New TField("A", "Cola_Fecha"))
            Query.Selected(New TField("A", "Cola_Ultimo_Envio"))
            Query.Selected(New TField("A", "Cola_Correo"))
            Query.Selected(New TField("A", "Cola_Intento"))
            Query.Selected(New TField("A", "Cola_MSG_Error"))
            Query.Selected(New TField("A", "FacturaTipo_id"))
            Query.Selected(New TField("A", "Cola_Telefono"))

            Query.From(New TFrom("PV_Cola_Envio_Correo", "A", True))
            Query.From(New TFrom("COMI_Comision", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A TipoFiltro of Comision adds a Comision_Id match on Param.Id. A TipoFiltro of
            ' Sucursal matches Suc_Id against the set in Param.Sucursales. Any other value filters
            ' by company only.
            If Param.TipoFiltro = TParam.Comision Then
                Query.Where(New TField("A", "Comision_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Sucursal Then
                Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TConjunto(Param.Sucursales))
            End If
            If Query.Open Then
                _Eof = IIf(Query.RowCount > 0, False, True)
                Me.Clear()

                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists queue rows whose Cola_Intento equals 3 for one company within a date range, oldest
    ''' Cola_Fecha first. Descriptive columns come from the branch, register and document type
    ''' tables.
    ''' </summary>
    Public Function ColaEnviaCorreo_Listar(Param As ParamFilter) As Boolean
        Dim Lista As New List(Of TRegColaEnvioCorreo)

        Try
            ' Left joins keep queue rows that have no matching register, branch or document type;
            ' their descriptive columns come back null instead of the rows being dropped.
            Dim JCaja As New TJoin(TTipoJoin.Left, "Caja", "C", True)
            JCaja.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JCaja.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            JCaja.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            Dim JSucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            JSucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            JSucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))


            Dim JTipoDoc As New TJoin(TTipoJoin.Left, "Tipo_Documento", "TC", True)
            JTipoDoc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("TC", "Emp_Id"))
            JTipoDoc.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TC", "Tipo_Id"))


            Dim Query As New TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_Id"))
            ' The cast joins id and name into one text column; a type id of 3 named N becomes "3 -
            ' N".
            Query.Selected(New TField("cast(TC.Tipo_Id as varchar(3)) + ' - ' + TC.Tipo_Nombre TipoDocumento"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("S", "Suc_Nombre"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("cast(C.Caja_Id As varchar(3)) + ' - ' + C.Caja_Nombre Caja"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Cola_Monto"))
            Query.Selected(New TField("A", "Cola_Detalle"))
            Query.Selected(New TField("A", "Cola_Fecha"))
            Query.Selected(New TField("A", "Cola_Ultimo_Envio"))
            Query.Selected(New TField("A", "Cola_Correo"))
            Query.Selected(New TField("A", "Cola_Intento"))
            Query.Selected(New TField("A", "Cola_MSG_Error"))
            Query.Selected(New TField("A", "FacturaTipo_id"))
            Query.Selected(New TField("A", "Cola_Telefono"))

            Query.From(New TFrom("PV_Cola_Envio_Correo", "A", True))
            Query.From(JSucursal)
            Query.From(JCaja)
            Query.From(JTipoDoc)

            Query.Where(New TField("A", "Cola_Intento"), OperadoresFiltros.Igual, New TValue(3))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' A Sucursal of -99 skips the branch filter and lists all branches. A TipoDoc of 0 or
            ' less skips the filter, and a positive TipoDoc matches FacturaTipo_id, not
            ' TipoDoc_Id.
            If Param.Sucursal <> -99 Then Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            If Param.TipoDoc > 0 Then Query.Where(New TField("A", "FacturaTipo_id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))

            Query.Where(New TField("A", "Cola_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            ' The upper bound is exclusive and one day past FechaHasta. A FechaHasta at midnight
            ' of day D gives "< D+1 at midnight", so rows at any time during day D are included.
            Query.Where(New TField("A", "Cola_Fecha"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))

            Query.OrdenBy("A", "Cola_Fecha", TipoOrden.Ascendente)

            If Query.Open Then
                Me.Clear()
                _Data.Tables.Add(Query.Data)

                Return True
            Else
                ' A failed query is rethrown so that the catch block stores the message. Unlike
                ' the other methods, this path does not call Save_Msg.
                Throw New Exception(Query.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of Tables(0) into Col, so at least one row must be present. ListKey
    ''' calls it only after checking RowCount. The column lookup "Cola_monto" differs from
    ''' "Cola_Monto" only in case, which DataRow lookup resolves when no exact match exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Fila As DataRow
        Fila = _Data.Tables(0).Rows(0)

        _Cols.Consecutivo = Fila("Consecutivo")
        _Cols.Emp_Id = Fila("Emp_Id")
        _Cols.TipoDoc_Id = Fila("TipoDoc_Id")
        _Cols.Suc_Id = Fila("Suc_Id")
        _Cols.Caja_Id = Fila("Caja_Id")
        _Cols.Factura_Id = Fila("Factura_Id")
        _Cols.Cola_Monto = Fila("Cola_monto")
        _Cols.Cola_Detalle = Fila("Cola_Detalle")
        _Cols.Cola_Fecha = Fila("Cola_Fecha")
        _Cols.Cola_Ultimo_Envio = Fila("Cola_Ultimo_Envio")
        _Cols.Cola_Correo = Fila("Cola_Correo")
        _Cols.Cola_Intento = Fila("Cola_Intento")
        _Cols.Cola_MSG_Error = Fila("Cola_MSG_Error")
        _Cols.FacturaTipo_Id = Fila("FacturaTipo_id")
        _Cols.Cola_Telefono = Fila("Cola_Telefono")

        Fila = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
    End Function
End Class
