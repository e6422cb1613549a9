' Reads notes from SAP_NotasCxC_Encabezado whose Numero_Factura_SAP is still 0, for one company
' and chain, and later writes back the SAP number each note carries. List builds one
' TRegSAPNotasCxC per header row. For each row it loads the detail lines with List_Detalle and the
' returned-invoice reference with BuscaFacturaDevolucion, then appends the record to _Cols.
' Actualizar_Referencia_SAP walks _Cols and updates each header by its six key fields, so List
' must fill the collection before that call. Every query runs on _Transaccion.Conexion, and each
' failure is logged through Save_Msg and stored in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TNotasCxC
    Inherits TManagerTable

#Region "Variables y atributos"
    ''' <summary>
    ''' List only appends to this collection and nothing in the class empties it, so entries from
    ''' earlier List calls stay in it and are also written by Actualizar_Referencia_SAP.
    ''' </summary>
    Private _Cols As New List(Of TRegSAPNotasCxC)
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' The setter swaps the list object that List appends to and that Actualizar_Referencia_SAP
    ''' reads.
    ''' </summary>
    Public Property Col() As List(Of TRegSAPNotasCxC)
        Get
            Return _Cols
        End Get
        Set(ByVal value As List(Of TRegSAPNotasCxC))
            _Cols = value
        End Set
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' The connection is passed to TManagerTable, and every query and update below uses
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Métodos"

    ''' <summary>
    ''' Insert, Modify, Remove and ListKey always return False. This class reads only through List
    ''' and writes only through Actualizar_Referencia_SAP.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function
    Public Overrides Function Modify() As Boolean
        Return False
    End Function
    Public Overrides Function Remove() As Boolean
        Return False
    End Function
    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns True whenever the header query opens, even with zero rows or when some headers were
    ''' skipped for a failed detail load. It returns False only when the header query fails or
    ''' throws. Only Param.Empresa and Param.Cadena are taken from Param.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try
            ''********* Agregado nuevo para mostrar la clase de la cuenta del SAP en las ND y NC ***********
            Dim joinSocioNegocio As New TJoin(TTipoJoin.INNER, "SAP_ClaseContable", "CC", True)
            ' Links the client to its SAP_ClaseContable row on company, chain, partner type "C"
            ' and client id. Because the join is declared INNER, a header whose client has no such
            ' row does not come back.
            joinSocioNegocio.Where(New TField("CC", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            joinSocioNegocio.Where(New TField("CC", "Cadena_id"), OperadoresFiltros.igual, New TField("B", "Cadena_id"))
            joinSocioNegocio.Where(New TField("CC", "Tipo_SocioNegocio"), OperadoresFiltros.igual, New TValue("C"))
            joinSocioNegocio.Where(New TField("CC", "Codigo_Socio"), OperadoresFiltros.igual, New TField("B", "Cliente_id"))
            ''******************************************************************************************
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Cadena_id"))
            Query.Selected(New TField("A", "Asiento_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Documento"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("B", "Codigo_Interfaz", "Cliente_Codigo_Interfaz"))
            Query.Selected(New TField("A", "Factura_Fecha"))
            Query.Selected(New TField("A", "Factura_Vencimiento"))
            Query.Selected(New TField("A", "Moneda_id"))
            Query.Selected(New TField("C", "Codigo_Interfaz", "Moneda_Codigo_Interfaz"))
            Query.Selected(New TField("A", "Vendedor_Id"))
            Query.Selected(New TField("A", "Numero_Factura_SAP"))
            Query.Selected(New TField("A", "Comentario"))
            ' A null ClaseContable becomes "", so the assignment to Codigo_Clase below never
            ' receives DBNull from this column.
            Query.Selected(New TIsNull(New TField("CC", "ClaseContable"), New TValue(""), "ClaseContable"))

            ' Tables A, B, C and E are tied together only by the Where pairs below, while
            ' joinSocioNegocio carries its own conditions. The chain filter is checked on the
            ' branch E, not on A.
            Query.From(New TFrom("SAP_NotasCxC_Encabezado", "A", True))
            Query.From(New TFrom("Cliente", "B", True))
            Query.From(joinSocioNegocio)
            Query.From(New TFrom("Moneda", "C", True))
            Query.From(New TFrom("Sucursal", "E", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            Query.Where(New TField("E", "Cadena_id"), OperadoresFiltros.igual, New TValue(Param.Cadena))

            ' Only headers with no SAP number yet (0) are read. Once Actualizar_Referencia_SAP
            ' stores a nonzero number, that header no longer appears in later List calls.
            Query.Where(New TField("A", "Numero_Factura_SAP"), OperadoresFiltros.igual, New TValue(0))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            Query.Where(New TField("A", "Cliente_id"), OperadoresFiltros.igual, New TField("B", "Cliente_id"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_id"))
            Query.Where(New TField("A", "Moneda_id"), OperadoresFiltros.igual, New TField("C", "Moneda_id"))


            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("E", "Emp_id"))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TField("E", "Suc_Id"))

            If Query.Open Then
                ' Each List_Detalle call overwrites _Eof and _MsgError. After the loop _Eof is
                ' set again from the header query; _MsgError reflects the last note's detail query.
                _Eof = (Query.RowCount <= 0)
                _MsgError = ""
                For Each row As DataRow In Query.Data.Rows

                    Dim reg As New TRegSAPNotasCxC
                    reg.Emp_Id = row("Emp_id")
                    reg.TipoDoc_id = row("TipoDoc_id")
                    reg.Suc_Id = row("Suc_Id")
                    reg.Cadena_id = row("Cadena_id")
                    reg.Asiento_id = row("Asiento_Id")
                    reg.Caja_Id = row("Caja_Id")
                    reg.Factura_Id = row("Factura_Id")
                    reg.Documento = row("Documento")
                    reg.Cliente_Id = row("Cliente_Id")
                    reg.Cliente_Codigo_Interfaz = row("Cliente_Codigo_Interfaz")
                    reg.Factura_Fecha = row("Factura_Fecha")
                    reg.Factura_Vencimiento = row("Factura_Vencimiento")
                    reg.Moneda_id = row("Moneda_id")
                    reg.Moneda_Codigo_Interfaz = row("Moneda_Codigo_Interfaz")
                    reg.Vendedor_Id = row("Vendedor_Id")
                    reg.Numero_Factura_SAP = row("Numero_Factura_SAP")
                    reg.Comentario = row("Comentario")
                    reg.Codigo_Clase = row("ClaseContable")


                    ' Both calls run their own queries for every header row.
                    ' BuscaFacturaDevolucion also fills reg.Numero_Factura_Devuelta, and it
                    ' returns 0 rather than failing, so it never causes the header to be skipped.
                    reg.Detalle = List_Detalle(reg)
                    reg.Factura_Devuelta = BuscaFacturaDevolucion(reg)

                    ' Nothing means the detail query failed or threw, and such a header is left
                    ' out after being logged. An empty detail list is not Nothing, so that header
                    ' is still added.
                    If Not IsNothing(reg.Detalle) Then
                        _Cols.Add(reg)
                    End If
                Next
                _Eof = (Query.RowCount <= 0)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the note's lines ordered by the stored Orden, or Nothing on any failure. Every line
    ''' receives the same five cost centers, which RetornaCentroCostos looks up once from the
    ''' header's company, branch and chain.
    ''' </summary>
    Public Function List_Detalle(ByVal pEncabezado As TRegSAPNotasCxC) As List(Of TRegSAPNotasCxCDetalle)
        Try
            Dim centro_costos As TCentroCosto = TCentroCosto.RetornaCentroCostos(_Transaccion, pEncabezado.Emp_Id, pEncabezado.Suc_Id, pEncabezado.Cadena_id)

            Dim lista As New List(Of TRegSAPNotasCxCDetalle)

            ' Joins the chain parameter named SAPImpuestoExento for the header's company and
            ' chain. Its value is copied to every line as Impuesto_Exento, or "" when the value is
            ' null.
            Dim Join_Exento As New TJoin(TTipoJoin.INNER, "Parametro_Cadena", "B", True)
            Join_Exento.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
            Join_Exento.Where(New TField("B", "Cadena_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Cadena_id))
            Join_Exento.Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.igual, New TValue("SAPImpuestoExento"))


            ' Numbers the lines of the invoice this note returns. B is the note's
            ' SAP_NotasCxC_Devolucion row, and its Fact* columns point to the invoice's lines in
            ' A. row_number over Orden gives them positions 1..n, so invoice lines with Orden 3, 5
            ' and 8 get PosicionSAP 1, 2 and 3.
            Dim Query_Orden As New TQuery(_Transaccion.Conexion)
            Query_Orden.Selected(New TField("", "row_number() over(order by Orden)", "PosicionSAP"))
            Query_Orden.Selected(New TField("A", "Orden"))

            Query_Orden.From(New TFrom("SAP_NotasCxC_Detalle", "A", True))
            Query_Orden.From(New TFrom("SAP_NotasCxC_Devolucion", "B", True))

            Query_Orden.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEncabezado.Emp_Id))
            Query_Orden.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.TipoDoc_id))
            Query_Orden.Where(New TField("B", "Suc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Suc_Id))
            Query_Orden.Where(New TField("B", "Cadena_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Cadena_id))
            Query_Orden.Where(New TField("B", "Asiento_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Asiento_id))
            Query_Orden.Where(New TField("B", "Documento"), OperadoresFiltros.igual, New TValue(pEncabezado.Documento))

            Query_Orden.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            Query_Orden.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.igual, New TField("B", "FactTipoDoc_id"))
            Query_Orden.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TField("B", "FactSuc_id"))
            Query_Orden.Where(New TField("A", "Caja_id"), OperadoresFiltros.igual, New TField("B", "FactCaja_id"))
            Query_Orden.Where(New TField("A", "Factura_id"), OperadoresFiltros.igual, New TField("B", "FactFactura_id"))
            Query_Orden.Where(New TField("A", "Documento"), OperadoresFiltros.igual, New TField("B", "FactDocumento"))

            ' Pairs each note line with the invoice line that has the same Orden. In the example
            ' above, a note line with Orden 5 is reported with Orden 2.
            Dim Join_Orden As New TJoin(TTipoJoin.INNER, Query_Orden, "C")
            Join_Orden.Where(New TField("C", "Orden"), OperadoresFiltros.igual, New TField("A", "Orden"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Cadena_id"))
            Query.Selected(New TField("A", "Asiento_Id"))
            Query.Selected(New TField("A", "Documento"))
            Query.Selected(New TField("A", "NumLinea"))
            Query.Selected(New TField("A", "Cuenta_Conta"))
            Query.Selected(New TField("A", "Monto"))
            Query.Selected(New TField("A", "Credito"))
            Query.Selected(New TField("A", "Descripcion"))
            Query.Selected(New TField("A", "Requiere_Impuesto"))
            ' Type 4 keeps its stored Orden and does not add Join_Orden. Every other type reports
            ' the invoice position instead, or 0 when PosicionSAP is null.
            If (pEncabezado.TipoDoc_id = 4) Then
                Query.Selected(New TField("A", "Orden"))
            Else
                Query.Selected(New TIsNull(New TField("C", "PosicionSAP"), New TValue(0), "Orden"))
            End If
            Query.Selected(New TIsNull(New TField("B", "Parametro_Valor"), New TValue(""), "Impuesto_Exento"))

            Query.From(New TFrom("SAP_NotasCxC_Detalle", "A", True))
            Query.From(Join_Exento)
            If (pEncabezado.TipoDoc_id <> 4) Then
                Query.From(Join_Orden)
            End If


            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEncabezado.Emp_Id))
            Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.TipoDoc_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Suc_Id))
            Query.Where(New TField("A", "Cadena_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Cadena_id))
            Query.Where(New TField("A", "Asiento_Id"), OperadoresFiltros.igual, New TValue(pEncabezado.Asiento_id))
            Query.Where(New TField("A", "Documento"), OperadoresFiltros.igual, New TValue(pEncabezado.Documento))
            ' Sorting uses the stored A.Orden, not the position reported in the Orden column, so
            ' the two orders agree only while positions follow the stored order.
            Query.OrdenBy(New TField("A", "Orden"), TipoOrden.Ascendente)
            If Query.Open Then
                ' These assignments overwrite the values List set for the header query, one detail
                ' call per header.
                _Eof = (Query.RowCount() <= 0)
                _MsgError = ""
                For Each row As DataRow In Query.Data.Rows
                    Dim reg As New TRegSAPNotasCxCDetalle
                    reg.Emp_Id = row("Emp_id")
                    reg.TipoDoc_id = row("TipoDoc_id")
                    reg.Suc_Id = row("Suc_Id")
                    reg.Cadena_id = row("Cadena_id")
                    reg.Asiento_Id = row("Asiento_Id")
                    reg.Documento = row("Documento")
                    reg.NumLinea = row("NumLinea")
                    reg.Cuenta_Conta = row("Cuenta_Conta")
                    ' The cost centers come from the header, not the row, so all lines of one note
                    ' carry the same five values.
                    reg.Centro_Costo = centro_costos.CentroCosto
                    reg.Centro_Costo2 = centro_costos.CentroCosto2
                    reg.Centro_Costo3 = centro_costos.CentroCosto3
                    reg.Centro_Costo4 = centro_costos.CentroCosto4
                    reg.Centro_Costo5 = centro_costos.CentroCosto5
                    reg.Monto = row("Monto")
                    reg.Credito = row("Credito")
                    reg.Descripcion = row("Descripcion")
                    reg.Requiere_Impuesto = row("Requiere_Impuesto")
                    reg.Orden = row("Orden")
                    reg.Impuesto_Exento = row("Impuesto_Exento")
                    lista.Add(reg)
                Next
                ' When no lines match, an empty list is returned, which List still accepts.
                Return lista
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the SAP number of the invoice this note returns and writes that invoice's document
    ''' into pEncabezado.Numero_Factura_Devuelta. The result stays 0 for type 4, when nothing
    ''' matches, when the query fails or when it throws. Failures only set _MsgError and are not
    ''' reported to List.
    ''' </summary>
    Public Function BuscaFacturaDevolucion(ByRef pEncabezado As TRegSAPNotasCxC) As Integer
        Dim Factura_SAP As Integer = 0
        Try
            If pEncabezado.TipoDoc_id <> 4 Then
                Dim Query_Orden As New TQuery(_Transaccion.Conexion)
                Query_Orden.Selected(New TField("B", "Numero_Factura_SAP"))
                Query_Orden.Selected(New TField("A", "FactDocumento"))

                ' A is this note's SAP_Factura_Devolucion row, and B is the header of the invoice
                ' it points to through the Fact* columns. If that invoice header still holds 0,
                ' the caller sees the same 0 as when nothing matches.
                Query_Orden.From(New TFrom("SAP_Factura_Devolucion", "A", True))
                Query_Orden.From(New TFrom("SAP_NotasCxC_Encabezado", "B", True))

                Query_Orden.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEncabezado.Emp_Id))
                Query_Orden.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.TipoDoc_id))
                Query_Orden.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Suc_Id))
                Query_Orden.Where(New TField("A", "Cadena_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Cadena_id))
                Query_Orden.Where(New TField("A", "Asiento_id"), OperadoresFiltros.igual, New TValue(pEncabezado.Asiento_id))
                Query_Orden.Where(New TField("A", "Documento"), OperadoresFiltros.igual, New TValue(pEncabezado.Documento))

                Query_Orden.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                Query_Orden.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.igual, New TField("A", "FactTipoDoc_id"))
                Query_Orden.Where(New TField("B", "Suc_id"), OperadoresFiltros.igual, New TField("A", "FactSuc_Id"))
                Query_Orden.Where(New TField("B", "Caja_id"), OperadoresFiltros.igual, New TField("A", "FactCaja_Id"))
                Query_Orden.Where(New TField("B", "Factura_id"), OperadoresFiltros.igual, New TField("A", "FactFactura_Id"))
                Query_Orden.Where(New TField("B", "Documento"), OperadoresFiltros.igual, New TField("A", "FactDocumento"))

                ' Only the first row is read when several match, and Numero_Factura_Devuelta is
                ' left untouched when no row comes back.
                If Query_Orden.Open Then
                    If Query_Orden.RowCount() > 0 Then
                        Factura_SAP = Query_Orden.Data.Rows(0)("Numero_Factura_SAP")
                        pEncabezado.Numero_Factura_Devuelta = Query_Orden.Data.Rows(0)("FactDocumento")
                    End If

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query_Orden.MSG_Error, "List")
                    _MsgError = Query_Orden.MSG_Error
                End If
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return Factura_SAP
    End Function

    ''' <summary>
    ''' Writes each entry's current Numero_Factura_SAP to its header row, matched on Emp_Id,
    ''' TipoDoc_id, Suc_Id, Cadena_Id, Asiento_Id and Documento. An empty _Cols returns True without
    ''' any update. An exception ends the loop, so later entries are not updated and False is
    ''' returned.
    ''' </summary>
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim Exito As Boolean = True
            For Each encabezado As TRegSAPNotasCxC In _Cols
                ' The same TUpdate is reused for every entry, so it is cleared first to keep the
                ' previous entry's value and conditions out of this statement.
                Update.Clear()
                Update.Table = "SAP_NotasCxC_Encabezado"
                ' Entries still holding the 0 that List loaded are written back as 0, and those
                ' headers stay selectable by List.
                Update.SetValue("Numero_Factura_SAP", New TValue(encabezado.Numero_Factura_SAP))
                Update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(encabezado.Emp_Id))
                Update.Where(New TField("TipoDoc_id"), OperadoresFiltros.igual, New TValue(encabezado.TipoDoc_id))
                Update.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(encabezado.Suc_Id))
                Update.Where(New TField("Cadena_Id"), OperadoresFiltros.igual, New TValue(encabezado.Cadena_id))
                Update.Where(New TField("Asiento_Id"), OperadoresFiltros.igual, New TValue(encabezado.Asiento_id))
                Update.Where(New TField("Documento"), OperadoresFiltros.igual, New TValue(encabezado.Documento))
                ' A failed update is logged and the loop goes on. _MsgError keeps only the last
                ' failure, and the method then returns False.
                If Not Update.Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "List")
                    _MsgError = Update.MSG_Error
                    Exito = False
                End If
            Next
            Return Exito
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Record_Load does nothing, and GetNext_Identity always returns 1. Neither one is called
    ''' anywhere in this class.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region

End Class
