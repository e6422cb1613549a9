Option Strict Off

''' <summary>
''' Reads pending purchase entries with their detail lines and writes the posted ERP number back.
''' Insert, Modify, Remove and ListKey do nothing here.
''' </summary>
Public Class TCompras
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' List appends to this collection and never clears it, so calling List again adds to what is
    ''' already here.
    ''' </summary>
    Private _Cols As List(Of AccesoTablas.TRegSAPCompraEncabezado)

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New List(Of AccesoTablas.TRegSAPCompraEncabezado)
    End Sub

    Public Property Col() As List(Of AccesoTablas.TRegSAPCompraEncabezado)
        Get
            Return _Cols
        End Get
        Set(ByVal Value As List(Of AccesoTablas.TRegSAPCompraEncabezado))
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries are not inserted through this class; it always reports False.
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

    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim oJoin As AccesoDatos.TJoin

            ' This is an inner join, so a supplier without a class row for type "P" in this
            ' company and chain drops the whole entry.
            oJoin = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "SAP_ClaseContable", "CC", True)
            oJoin.Where(New AccesoDatos.TField("CC", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_id"))
            oJoin.Where(New AccesoDatos.TField("CC", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_id"))
            oJoin.Where(New AccesoDatos.TField("CC", "Tipo_SocioNegocio"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("P"))
            oJoin.Where(New AccesoDatos.TField("CC", "Codigo_Socio"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Prov_id"))

            Dim oJoin5 As AccesoDatos.TJoin
            oJoin5 = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Moneda_Cambio", "Mon", True)
            oJoin5.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("Mon", "Emp_id"))
            oJoin5.Where(New AccesoDatos.TField("A", "Moneda_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("Mon", "Moneda_Id"))
            ' Picks the rate row whose date is the latest on or before the entry date. With rates
            ' dated on the 1st and the 15th and an entry on the 20th, the subquery gives the 15th
            ' and only that row passes. Because this is an inner join, an entry with no rate dated
            ' on or before its date is not listed.
            oJoin5.Where(New AccesoDatos.TField("Mon", "Fecha_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TConjunto("(   SELECT Max(AA.Fecha_Id) FROM Moneda_Cambio AA WHERE AA.Emp_ID =  Mon.Emp_id  AND AA.Moneda_ID = Mon.Moneda_id and AA.Fecha_Id <= A.Entrada_Fecha )"))

            Dim oSql As AccesoDatos.TQuery
            oSql = New AccesoDatos.TQuery(_Transaccion.Conexion)

            oSql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Cadena_id"))
            oSql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Asiento_Tipo"))
            oSql.Selected(New AccesoDatos.TField("A", "Asiento_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Documento"))
            oSql.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))

            oSql.Selected(New AccesoDatos.TField("A", "Prov_id"))
            oSql.Selected(New AccesoDatos.TField("B", "Codigo_Interfaz", "Proveedor_Codigo_Interfaz"))

            oSql.Selected(New AccesoDatos.TField("A", "Entrada_Fecha"))
            oSql.Selected(New AccesoDatos.TField("A", "Entrada_Vencimiento"))
            oSql.Selected(New AccesoDatos.TField("A", "Moneda_id"))
            oSql.Selected(New AccesoDatos.TField("C", "Codigo_Interfaz", "Moneda_Codigo_Interfaz"))

            oSql.Selected(New AccesoDatos.TField("A", "Vendedor_Id"))

            oSql.Selected(New AccesoDatos.TField("A", "Numero_Entrada_SAP"))
            oSql.Selected(New AccesoDatos.TField("E", "Cadena_id"))

            ' Falls back to an empty class when the matched class value is null.
            oSql.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("CC", "ClaseContable"), New AccesoDatos.TValue(""), "ClaseContable"))

            ' Falls back to a rate of 1 when the matched rate amount is null.
            oSql.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("Mon", "Cambio_Monto"), New AccesoDatos.TValue(1), "TipoCambio"))

            oSql.From(New AccesoDatos.TFrom("SAP_Entrada_Encabezado", "A", True))
            oSql.From(oJoin5)

            oSql.From(New AccesoDatos.TFrom("Proveedor", "B", True))
            oSql.From(oJoin)

            oSql.From(New AccesoDatos.TFrom("Moneda", "C", True))

            oSql.From(New AccesoDatos.TFrom("Sucursal", "E", True))

            oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            ' The chain filter is taken from the branch, not from the entry, so an entry is listed
            ' under the chain its branch belongs to.
            oSql.Where(New AccesoDatos.TField("E", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Cadena))

            oSql.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.TipoDoc))
            ' A zero number means the entry has not been posted yet. Once
            ' Actualizar_Referencia_SAP writes a nonzero number back, the entry stops being
            ' listed.
            oSql.Where(New AccesoDatos.TField("A", "Numero_Entrada_SAP"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))


            ' Proveedor, Moneda and Sucursal are joined through these WHERE conditions, so an
            ' entry missing any of them is not listed.
            oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_id"))
            oSql.Where(New AccesoDatos.TField("A", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Prov_Id"))

            oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_id"))
            oSql.Where(New AccesoDatos.TField("A", "Moneda_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Moneda_id"))

            oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_id"))
            oSql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Suc_Id"))

            If oSql.Open Then
                ' Set from the row count before any detail query runs; each List_Detalle call
                ' overwrites it, so it is set again after the loop.
                _Eof = oSql.RowCount <= 0
                _MsgError = ""

                For Each drw As DataRow In oSql.Data.Rows
                    Dim oReg As New AccesoTablas.TRegSAPCompraEncabezado()

                    oReg.Emp_Id = drw.Item("Emp_id")
                    oReg.Cadena_id = drw.Item("Cadena_id")
                    oReg.Suc_Id = drw.Item("Suc_Id")
                    oReg.Asiento_Tipo = drw.Item("Asiento_Tipo")
                    oReg.Asiento_Id = drw.Item("Asiento_Id")
                    oReg.Documento = drw.Item("Documento")
                    oReg.TipoDoc_id = drw.Item("TipoDoc_id")
                    oReg.Proveedor_id = drw.Item("Prov_id")
                    oReg.Proveedor_Codigo_Interfaz = drw.Item("Proveedor_Codigo_Interfaz")
                    oReg.Entrada_Fecha = drw.Item("Entrada_Fecha")
                    oReg.Entrada_Vencimiento = drw.Item("Entrada_Vencimiento")
                    oReg.Moneda_id = drw.Item("Moneda_id")
                    oReg.Moneda_Codigo_Interfaz = drw.Item("Moneda_Codigo_Interfaz")
                    oReg.Numero_Compra_SAP = drw.Item("Numero_Entrada_SAP")
                    oReg.Cadena_id = drw.Item("Cadena_id")
                    oReg.Codigo_Clase = drw.Item("ClaseContable")
                    oReg.Tipo_Cambio = drw.Item("TipoCambio")

                    'Buscar las lineas de detalle
                    oReg.Detalle = List_Detalle(oReg)
                    ' This runs even when the detail query failed, because its result is only
                    ' discarded together with the header afterwards.
                    oReg.Factura_Devuelta = BuscaFacturaDevolucion(oReg)

                    ' A failed detail query returns Nothing and the header is dropped. An empty
                    ' list is not Nothing, so a header with no lines is still added.
                    If Not IsNothing(oReg.Detalle) Then
                        _Cols.Add(oReg)
                    End If

                Next

                _Eof = oSql.RowCount <= 0
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "List")
                _MsgError = oSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function List_Detalle(ByVal pEncabezado As AccesoTablas.TRegSAPCompraEncabezado) As List(Of AccesoTablas.TRegSAPCompraDetalle)
        Try
            'Generar Centro de Costo
            Dim oCentroCosto As TCentroCosto = TCentroCosto.RetornaCentroCostos(_Transaccion, pEncabezado.Emp_Id, pEncabezado.Suc_Id, pEncabezado.Cadena_id)

            Dim lTRegSAPCompraDetalle As New List(Of AccesoTablas.TRegSAPCompraDetalle)

            'Verificar si el impuesto para esta empresa es exento
            Dim oJoin As AccesoDatos.TJoin

            ' This is an inner join on the chain parameter row. When that row is missing, no
            ' detail lines come back and the list is empty.
            oJoin = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Parametro_Cadena", "B", True)
            oJoin.Where(New AccesoDatos.TField("B", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_id"))
            oJoin.Where(New AccesoDatos.TField("B", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Cadena_id))
            oJoin.Where(New AccesoDatos.TField("B", "Parametro_Nombre"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("SAPImpuestoExento"))


            Dim oSql1 As AccesoDatos.TQuery

            Dim oJoin1 As AccesoDatos.TJoin

            oSql1 = New AccesoDatos.TQuery(_Transaccion.Conexion)

            oSql1.Selected(New AccesoDatos.TField("", "row_number() over(order by Orden)", "PosicionSAP"))
            oSql1.Selected(New AccesoDatos.TField("A", "Descripcion"))
            oSql1.Selected(New AccesoDatos.TField("", "row_number() over(partition by Descripcion order by Orden)", "Repeticion"))


            oSql1.From(New AccesoDatos.TFrom("SAP_Entrada_Detalle", "A", True))

            ' A is the referenced invoice's detail, reached through the return's FactDocumento.
            oSql1.From(New AccesoDatos.TFrom("SAP_Entrada_Devolucion", "B", True))

            oSql1.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Emp_Id))
            oSql1.Where(New AccesoDatos.TField("B", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Cadena_id))
            oSql1.Where(New AccesoDatos.TField("B", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Suc_Id))
            oSql1.Where(New AccesoDatos.TField("B", "Asiento_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Tipo))

            oSql1.Where(New AccesoDatos.TField("B", "Asiento_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Id))

            oSql1.Where(New AccesoDatos.TField("B", "Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Documento))

            oSql1.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))


            oSql1.Where(New AccesoDatos.TField("A", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_id"))

            oSql1.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))

            ' Only lines of the invoice named in FactDocumento are numbered; the return's own
            ' lines are not.
            oSql1.Where(New AccesoDatos.TField("A", "Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "FactDocumento"))

            oJoin1 = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, oSql1, "C")

            ' Return lines are matched to invoice lines by equal Descripcion, so renaming a
            ' description on either side breaks the match and the line gets the -1 fallback.
            ' Where the invoice repeats a description, its first line in Orden order is used.
            oJoin1.Where(New AccesoDatos.TField("C", "Descripcion"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Descripcion"))
            oJoin1.Where(New AccesoDatos.TField("C", "Repeticion"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

            Dim oSql As AccesoDatos.TQuery
            oSql = New AccesoDatos.TQuery(_Transaccion.Conexion)

            oSql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Cadena_id"))
            oSql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Asiento_Tipo"))
            oSql.Selected(New AccesoDatos.TField("A", "Asiento_Id"))
            oSql.Selected(New AccesoDatos.TField("A", "Documento"))

            oSql.Selected(New AccesoDatos.TField("A", "NumLinea"))
            oSql.Selected(New AccesoDatos.TField("A", "Cuenta_Conta"))


            oSql.Selected(New AccesoDatos.TField("A", "Monto"))
            oSql.Selected(New AccesoDatos.TField("A", "Credito"))
            oSql.Selected(New AccesoDatos.TField("A", "Descripcion"))
            oSql.Selected(New AccesoDatos.TField("A", "Requiere_Impuesto"))

            If pEncabezado.TipoDoc_id = 1 Then
                oSql.Selected(New AccesoDatos.TField("A", "Orden"))
            Else
                ' For anything other than type 1, Orden is taken from the matched invoice position
                ' rather than the line's own Orden, with -1 as the fallback.
                oSql.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("C", "PosicionSAP"), New AccesoDatos.TValue(-1), "Orden"))
            End If


            oSql.Selected(New AccesoDatos.TField("A", "Tipo_Cuenta", "Tipo_Cuenta"))

            ' An empty value stands for a missing parameter value.
            oSql.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("B", "Parametro_Valor"), New AccesoDatos.TValue(""), "Impuesto_Exento"))

            oSql.From(New AccesoDatos.TFrom("SAP_Entrada_Detalle", "A", True))
            oSql.From(oJoin)

            ' Type 1 entries have no referenced invoice, so the position join is added only for
            ' other types.
            If pEncabezado.TipoDoc_id <> 1 Then
                oSql.From(oJoin1)
            End If


            oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Emp_Id))

            oSql.Where(New AccesoDatos.TField("A", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Cadena_id))
            oSql.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Suc_Id))
            oSql.Where(New AccesoDatos.TField("A", "Asiento_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Tipo))

            oSql.Where(New AccesoDatos.TField("A", "Asiento_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Id))

            oSql.Where(New AccesoDatos.TField("A", "Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Documento))
            ' Sorting uses the detail's stored Orden column, not the Orden alias built above, so
            ' returns come back in their own order.
            oSql.OrdenBy(New AccesoDatos.TField("A", "Orden"), AccesoDatos.TipoOrden.Ascendente)

            If oSql.Open Then
                ' This overwrites the _Eof that List set; List sets it again after its loop.
                _Eof = oSql.RowCount <= 0
                _MsgError = ""

                For Each drw As DataRow In oSql.Data.Rows
                    Dim oReg As New AccesoTablas.TRegSAPCompraDetalle()
                    oReg.Emp_Id = drw.Item("Emp_id")
                    oReg.Cadena_id = drw.Item("Cadena_id")
                    oReg.Suc_Id = drw.Item("Suc_Id")
                    oReg.Asiento_Tipo = drw.Item("Asiento_Tipo")
                    oReg.Asiento_Id = drw.Item("Asiento_Id")
                    oReg.Documento = drw.Item("Documento")
                    oReg.NumLinea = drw.Item("NumLinea")
                    oReg.Cuenta_Conta = drw.Item("Cuenta_Conta")
                    oReg.Centro_Costo = oCentroCosto.CentroCosto
                    oReg.Centro_Costo2 = oCentroCosto.CentroCosto2
                    oReg.Centro_Costo3 = oCentroCosto.CentroCosto3
                    oReg.Centro_Costo4 = oCentroCosto.CentroCosto4
                    oReg.Centro_Costo5 = oCentroCosto.CentroCosto5
                    oReg.Monto = drw.Item("Monto")
                    oReg.Credito = drw.Item("Credito")
                    oReg.Descripcion = drw.Item("Descripcion")
                    oReg.Requiere_Impuesto = drw.Item("Requiere_Impuesto")
                    oReg.Orden = drw.Item("Orden")

                    oReg.Impuesto_Exento = drw.Item("Impuesto_Exento")
                    oReg.Tipo_Cuenta = drw.Item("Tipo_Cuenta")

                    lTRegSAPCompraDetalle.Add(oReg)

                Next

                Return lTRegSAPCompraDetalle
            Else
                MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "List")
                _MsgError = oSql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ByRef lets this set Numero_Factura_Devuelta on the header. The result is the referenced
    ''' invoice's posted number, or -1 for type 1, when no row is found, or when an error occurs.
    ''' Only the first row is used.
    ''' </summary>
    Public Function BuscaFacturaDevolucion(ByRef pEncabezado As AccesoTablas.TRegSAPCompraEncabezado) As Integer
        Dim Resultado As Integer = -1
        Try

            ' Type 1 entries are not looked up here, since only other types have a referenced
            ' invoice in SAP_Entrada_Devolucion.
            If pEncabezado.TipoDoc_id <> 1 Then

                Dim oSql As AccesoDatos.TQuery
                oSql = New AccesoDatos.TQuery(_Transaccion.Conexion)
                oSql.Selected(New AccesoDatos.TField("B", "Numero_Entrada_SAP"))
                oSql.Selected(New AccesoDatos.TField("B", "Documento"))


                oSql.From(New AccesoDatos.TFrom("SAP_Entrada_Devolucion", "A", True))

                oSql.From(New AccesoDatos.TFrom("SAP_Entrada_Encabezado", "B", True))


                oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Emp_Id))

                oSql.Where(New AccesoDatos.TField("A", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Cadena_id))
                oSql.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Suc_Id))
                oSql.Where(New AccesoDatos.TField("A", "Asiento_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Tipo))

                oSql.Where(New AccesoDatos.TField("A", "Asiento_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Asiento_Id))

                oSql.Where(New AccesoDatos.TField("A", "Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEncabezado.Documento))

                oSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))


                oSql.Where(New AccesoDatos.TField("A", "Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_id"))

                oSql.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_id"))

                oSql.Where(New AccesoDatos.TField("A", "FactDocumento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Documento"))


                If oSql.Open Then
                    If oSql.RowCount > 0 Then

                        ' The number and document come from the first matched row even when
                        ' several entries match.
                        Resultado = oSql.Data.Rows(0).Item("Numero_Entrada_SAP")
                        pEncabezado.Numero_Factura_Devuelta = oSql.Data.Rows(0).Item("Documento")
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, oSql.MSG_Error, "List")
                    _MsgError = oSql.MSG_Error
                End If

            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return Resultado
    End Function

    'Funcion que registra la referencia en la factura de la generada por SAP en los campo Numero_Entrada_SAP
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim oModify As AccesoDatos.TUpdate
            oModify = New AccesoDatos.TUpdate((_Transaccion.Conexion))
            Dim lCorrecto As Boolean = True

            ' A failed update is logged and the loop goes on, and the function then returns False.
            ' _MsgError holds the last failure.
            For Each oFactura As AccesoTablas.TRegSAPCompraEncabezado In _Cols
                oModify.Clear()
                oModify.Table = "SAP_Entrada_Encabezado"
                ' This writes whatever Numero_Compra_SAP holds, so the caller sets it on each
                ' entry in Col before calling.
                oModify.SetValue("Numero_Entrada_SAP", New AccesoDatos.TValue(oFactura.Numero_Compra_SAP))
                oModify.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Emp_Id))
                oModify.Where(New AccesoDatos.TField("Cadena_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Cadena_id))
                oModify.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Suc_Id))
                oModify.Where(New AccesoDatos.TField("Asiento_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Asiento_Tipo))
                oModify.Where(New AccesoDatos.TField("Asiento_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Asiento_Id))
                oModify.Where(New AccesoDatos.TField("Documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(oFactura.Documento))

                If Not oModify.Execute Then
                    MENSAJES.Metodos.Save_Msg(Me, oModify.MSG_Error, "List")
                    _MsgError = oModify.MSG_Error
                    lCorrecto = False
                End If

            Next
            Return lCorrecto
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
