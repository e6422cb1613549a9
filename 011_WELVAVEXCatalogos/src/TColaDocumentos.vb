' Reads a queue of documents not yet marked as sent, loads the accounting detail for one of them,
' and then marks that queue entry as sent. The intended order is Lista_Documentos_Pendientes, then
' Consultar_Detalle_CXC on the first pending row, then Registrar_Doc_Enviado. Every public method
' reports failure through a False return and a text in Msg_Error rather than by throwing. The Data
' set is shared state: the listing replaces it, the header loaders reset and rebuild it, and the
' later fillers append named tables to it. Each lookup tries the Ticket_* tables first and falls
' back to the matching Factura_* tables only when the first query returns no rows.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TColaDocumentos
#Region "Propiedades"
    ''' <summary>
    ''' Set on every failure path, either from the query object's MSG_Error or from a caught
    ''' exception's Message, and never cleared on success, so it is only meaningful right after a
    ''' method returns False.
    ''' </summary>
    Private _Msg_Error As String
    ''' <summary>Mensaje con la descripcion del error</summary>
    Public Property Msg_Error() As String
        Get
            Return Me._Msg_Error
        End Get
        Set(ByVal Value As String)
            Me._Msg_Error = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the working DataSet. After Lista_Documentos_Pendientes it contains "Documentos". After
    ''' Consultar_Detalle_CXC it contains "Factura" or "Devolucion" as table 0, plus whichever of
    ''' "Servicios", "Definicion" and "Impuestos" returned rows.
    ''' </summary>
    Private _Data As DataSet
    ''' <summary>Datos del registro</summary>
    Public Property Data() As DataSet
        Get
            Return Me._Data
        End Get
        Set(ByVal Value As DataSet)
            Me._Data = Value
        End Set
    End Property
#End Region

#Region "Metodos"
    ''' <summary>
    ''' Loads every queue row whose Doc_Enviado flag is False into a new DataSet whose only table is
    ''' "Documentos". It returns False with a message when there are none or the query fails, and in
    ''' those cases the previous _Data is left unchanged.
    ''' </summary>
    Public Function Lista_Documentos_Pendientes(ByVal pTransaccion As TTransaction) As Boolean
        Try
            Dim Sql As New TQuery(pTransaccion.Conexion)

            Sql.Selected(New TField("Emp_Id"))
            Sql.Selected(New TField("Suc_Id"))
            Sql.Selected(New TField("Bodega_Id"))
            Sql.Selected(New TField("Caja_Id"))
            Sql.Selected(New TField("Doc_Clasificacion"))
            Sql.Selected(New TField("Doc_Tipo"))
            Sql.Selected(New TField("Doc_Id"))
            Sql.Selected(New TField("Subdoc_Id"))
            Sql.Selected(New TField("Doc_Enviado"))
            Sql.Selected(New TField("Doc_Fecha"))

            ' The third TFrom argument is passed as True in every table reference in this class.
            Sql.From(New TFrom("Fas_Cola_Documento", "A", True))

            Sql.Where(New TField("A", "Doc_Enviado"), OperadoresFiltros.Igual, New TValue(False))

            If Sql.Open Then
                ' An empty queue is reported as a failure, so callers cannot tell it apart from a
                ' database error by the return value alone, only by the message text.
                If Sql.RowCount > 0 Then
                    ' A new DataSet replaces any earlier contents, so tables from a previous
                    ' document do not carry over into the list.
                    _Data = New DataSet
                    Sql.Data.TableName = "Documentos"
                    _Data.Tables.Add(Sql.Data)
                Else
                    _Msg_Error = "No hay Documentos Pendientes"
                    Return False
                End If
            Else
                _Msg_Error = Sql.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works only from the first row of pData's first table, for example the first pending row of
    ''' "Documentos". It rebuilds _Data with the document header and then appends services, the
    ''' accounting entry definition and taxes. It returns True without detail when no header is
    ''' found in either source table, and in that case _Data is Nothing.
    ''' </summary>
    Public Function Consultar_Detalle_CXC(ByVal pTransaccion As TTransaction, ByVal pData As DataSet) As Boolean
        Try
            Dim Tipo_Factura As String = ""


            ' Chooses the entry type for Llenar_Asiento_Definicion: a Doc_Clasificacion of "CXC"
            ' gives "FACT_CRE", and any other value gives "FACT_CON". This choice also applies to
            ' "DEV" documents.
            Tipo_Factura = IIf(pData.Tables(0).Rows(0)("Doc_Clasificacion") = "CXC", "FACT_CRE", "FACT_CON")

            ' "FAC" loads an invoice header and "DEV" loads a return header. For any other
            ' Doc_Tipo, _Data is left as it was, and the steps below read table 0 of whatever it
            ' holds.
            If pData.Tables(0).Rows(0)("Doc_Tipo") = "FAC" Then
                If Not Llenar_Lista_Factutas(pTransaccion, pData.Tables(0).Rows(0)) Then Return False
            ElseIf pData.Tables(0).Rows(0)("Doc_Tipo") = "DEV" Then
                If Not Llenar_Lista_Devoluciones(pTransaccion, pData.Tables(0).Rows(0)) Then Return False
            End If

            ' Both header loaders set _Data to Nothing first and only recreate it when a header
            ' row is found, so this check skips the detail steps for a document whose header
            ' exists in neither table.
            If Not IsNothing(_Data) Then
                ' TipoDoc_Id is taken from the loaded header rather than the queue row, which
                ' matters for returns where the header may carry type 3 or 5. This call must come
                ' before Llenar_Impuestos, because that method decides whether to include service
                ' taxes by checking for the "Servicios" table added here.
                If Not Llenar_Servicios(pTransaccion, pData.Tables(0).Rows(0), CInt(_Data.Tables(0).Rows(0)("TipoDoc_Id")), CInt(pData.Tables(0).Rows(0)("Doc_Id"))) Then Return False
                ' Llenar_Asiento_Definicion adds a "Definicion" table only when entry definitions
                ' exist for the company, branch and chosen entry type. Having none is not an
                ' error.
                If Not Llenar_Asiento_Definicion(pTransaccion, CInt(pData.Tables(0).Rows(0)("Emp_Id")), CInt(pData.Tables(0).Rows(0)("Suc_Id")), Tipo_Factura) Then Return False
                ' Cadena_Id comes from the header's join with Sucursal. The two flags report
                ' whether "Servicios" and "Gastos" tables are present in _Data at this point.
                If Not Llenar_Impuestos(pTransaccion, pData.Tables(0).Rows(0), CInt(_Data.Tables(0).Rows(0)("Cadena_Id")), CInt(_Data.Tables(0).Rows(0)("TipoDoc_Id")), CInt(pData.Tables(0).Rows(0)("Doc_Id")), _Data.Tables.Contains("Servicios"), _Data.Tables.Contains("Gastos")) Then Return False
            End If

            Return True


        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Doc_Enviado to True on the one queue row matching all eight key columns of the first
    ''' row of _Data's first table. Rows other than the first in that table are not marked.
    ''' </summary>
    Public Function Registrar_Doc_Enviado(ByVal pTransaccion As TTransaction) As Boolean
        Try
            Dim dr As DataRow
            ' The key columns must exist on this row. The "Documentos" table from
            ' Lista_Documentos_Pendientes has them, but the header tables built by
            ' Consultar_Detalle_CXC lack Doc_Clasificacion and Doc_Tipo, so a missing column
            ' raises an exception that is caught below and turns into False.
            dr = _Data.Tables(0).Rows(0)

            Dim Sql As New TUpdate(pTransaccion.Conexion)

            Sql.Table = "Fas_Cola_Documento"
            Sql.SetValue("Doc_Enviado", New TValue(True))
            ' Matching on the full key (company, branch, warehouse, register, classification,
            ' type, document and subdocument) restricts the update to the queue entry that was
            ' read.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dr("Emp_Id")))
            Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(dr("Suc_Id")))
            Sql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(dr("Bodega_Id")))
            Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(dr("Caja_Id")))
            Sql.Where(New TField("Doc_Clasificacion"), OperadoresFiltros.Igual, New TValue(dr("Doc_Clasificacion")))
            Sql.Where(New TField("Doc_Tipo"), OperadoresFiltros.Igual, New TValue(dr("Doc_Tipo")))
            Sql.Where(New TField("Doc_Id"), OperadoresFiltros.Igual, New TValue(dr("Doc_Id")))
            Sql.Where(New TField("Subdoc_Id"), OperadoresFiltros.Igual, New TValue(dr("Subdoc_Id")))

            If Sql.Execute Then
                Return True
            Else
                _Msg_Error = Sql.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

#Region "Cargar Factura"
    ''' <summary>
    ''' Fills pQuery with an invoice header lookup on pTabla (alias A), joined to Sucursal (alias B)
    ''' on company and branch to obtain Cadena_Id. It filters by company, branch, register, invoice
    ''' number and document type. The query is not opened here; the caller opens it.
    ''' </summary>
    Private Sub Consultar_Encabezado(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer, Optional ByVal pTipo2 As Integer = 0)
        ' The composite column combines Suc_Id and Caja_Id, then the text form of Factura_Id,
        ' passing "-" as the separator and "Documento" as the column name.
        Dim Fact_Id As New TConcat(New TConcat("A", "Suc_Id", "A", "Caja_Id", "-"), New TConvertToString(New TField("A", "Factura_Id")), "Documento", "-")

        ' Clearing first lets the same TQuery be rebuilt against a different table for the
        ' fallback lookup.
        pQuery.Clear()
        With pQuery
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Cadena_Id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(Fact_Id)
            .Selected(New TField("A", "Tipo_Id"))
            .Selected(New TField("A", "SubDoc_id"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("A", "Cliente_Id"))
            .Selected(New TField("A", "Operacion_id"))
            .Selected(New TField("A", "Cierre_id"))
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Vendedor_Id"))


            .Selected(New TField("A", "Factura_Fecha"))

            .Selected(New TField("A", "Factura_Articulos"))
            .Selected(New TField("A", "Factura_Cliente"))
            .Selected(New TField("A", "Factura_Puntos"))
            .Selected(New TField("A", "Factura_Costo"))
            .Selected(New TField("A", "Factura_Exento"))
            .Selected(New TField("A", "Factura_Exento_Bruto"))
            .Selected(New TField("A", "Factura_Gravado"))
            .Selected(New TField("A", "Factura_Gravado_Bruto"))
            .Selected(New TField("A", "Factura_Subtotal"))
            .Selected(New TField("A", "Factura_Descuento"))
            .Selected(New TField("A", "Factura_Impuesto"))
            .Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            .Selected(New TField("A", "Factura_Redondeo"))
            .Selected(New TField("A", "Factura_Total"))
            .Selected(New TField("A", "Factura_Saldo"))
            .Selected(New TField("A", "Factura_Porc_Desc_Global"))
            .Selected(New TField("A", "Factura_AcumMonedero"))
            .Selected(New TField("A", "MonederoTarj_id"))
            .Selected(New TField("A", "Factura_OnLine"))
            .Selected(New TField("A", "Factura_FP_Efectivo"))
            .Selected(New TField("A", "Factura_FP_Tarjeta"))
            .Selected(New TField("A", "Factura_FP_Cheque"))
            .Selected(New TField("A", "Factura_FP_Monedero"))
            .Selected(New TField("A", "Factura_FP_NotaCredito"))
            .Selected(New TField("A", "Factura_FP_Cupon"))
            .Selected(New TField("A", "Factura_FP_Puntos"))
            .Selected(New TField("A", "Factura_Costo_Dolar"))
            .Selected(New TField("A", "Factura_Cedi"))
            .Selected(New TField("A", "PreFactura_id"))
            .Selected(New TField("A", "Factura_Servicios"))
            .Selected(New TField("A", "Factura_Gasto"))
            .Selected(New TField("A", "Factura_Costo_Bonificacion"))

            .Selected(New TField("A", "Factura_Descuento_Exento"))
            .Selected(New TField("A", "Factura_Descuento_Gravado"))

            .From(New TFrom(pTabla, "A", True))
            .From(New TFrom("Sucursal", "B", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' A pTipo2 of zero means a single type is matched with equality. Otherwise both types
            ' go into an IN set, so pTipo 3 and pTipo2 5 give the set "3,5".
            If pTipo2 = 0 Then
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipo))
            Else
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(pTipo.ToString + "," + pTipo2.ToString))
            End If
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja))
            .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(pFactura))

            .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
        End With

    End Sub

    ''' <summary>
    ''' Builds the same header column list as Consultar_Encabezado for a return, adding a join to
    ''' Factura_Devolucion (alias C). That join links the return to the invoice it refers to, and
    ''' the result has "Devolucion" and "Factura" columns instead of "Documento".
    ''' </summary>
    Private Sub Consultar_Encabezado_Dev(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer, Optional ByVal pTipo2 As Integer = 0)
        ' Both composite columns are built from C: "Devolucion" uses C.Devolucion_Id and "Factura"
        ' uses C.Factura_Id, so the second one identifies the original invoice rather than the
        ' return.
        Dim Dev_Id As New TConcat(New TConcat("C", "Suc_Id", "C", "Caja_Id", "-"), New TConvertToString(New TField("C", "Devolucion_Id")), "Devolucion", "-")
        Dim Fact_Id As New TConcat(New TConcat("C", "Suc_Id", "C", "Caja_Id", "-"), New TConvertToString(New TField("C", "Factura_Id")), "Factura", "-")

        pQuery.Clear()
        With pQuery
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Cadena_Id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(Dev_Id)
            .Selected(Fact_Id)
            .Selected(New TField("A", "Tipo_Id"))
            .Selected(New TField("A", "SubDoc_id"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("A", "Cliente_Id"))
            .Selected(New TField("A", "Operacion_id"))
            .Selected(New TField("A", "Cierre_id"))
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Vendedor_Id"))

            .Selected(New TField("A", "Factura_Fecha"))

            .Selected(New TField("A", "Factura_Articulos"))
            .Selected(New TField("A", "Factura_Cliente"))
            .Selected(New TField("A", "Factura_Puntos"))
            .Selected(New TField("A", "Factura_Costo"))
            .Selected(New TField("A", "Factura_Exento"))
            .Selected(New TField("A", "Factura_Exento_Bruto"))
            .Selected(New TField("A", "Factura_Gravado"))
            .Selected(New TField("A", "Factura_Gravado_Bruto"))
            .Selected(New TField("A", "Factura_Subtotal"))
            .Selected(New TField("A", "Factura_Descuento"))
            .Selected(New TField("A", "Factura_Impuesto"))
            .Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            .Selected(New TField("A", "Factura_Redondeo"))
            .Selected(New TField("A", "Factura_Total"))
            .Selected(New TField("A", "Factura_Saldo"))
            .Selected(New TField("A", "Factura_Porc_Desc_Global"))
            .Selected(New TField("A", "Factura_AcumMonedero"))
            .Selected(New TField("A", "MonederoTarj_id"))
            .Selected(New TField("A", "Factura_OnLine"))
            .Selected(New TField("A", "Factura_FP_Efectivo"))
            .Selected(New TField("A", "Factura_FP_Tarjeta"))
            .Selected(New TField("A", "Factura_FP_Cheque"))
            .Selected(New TField("A", "Factura_FP_Monedero"))
            .Selected(New TField("A", "Factura_FP_NotaCredito"))
            .Selected(New TField("A", "Factura_FP_Cupon"))
            .Selected(New TField("A", "Factura_FP_Puntos"))
            .Selected(New TField("A", "Factura_Costo_Dolar"))
            .Selected(New TField("A", "Factura_Cedi"))
            .Selected(New TField("A", "PreFactura_id"))
            .Selected(New TField("A", "Factura_Servicios"))
            .Selected(New TField("A", "Factura_Gasto"))
            .Selected(New TField("A", "Factura_Costo_Bonificacion"))

            .Selected(New TField("A", "Factura_Descuento_Exento"))
            .Selected(New TField("A", "Factura_Descuento_Gravado"))

            .From(New TFrom(pTabla, "A", True))
            .From(New TFrom("Sucursal", "B", True))
            ' This is an inner join, so a return header with no matching Factura_Devolucion row
            ' produces no result at all and the method falls back to the other table.
            .From(New TFrom("Factura_Devolucion", "C", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If pTipo2 = 0 Then
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipo))
            Else
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(pTipo.ToString + "," + pTipo2.ToString))
            End If
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja))
            .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(pFactura))

            .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            .Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            .Where(New TField("C", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
            ' The header's Factura_id holds the return number here, which is why it is matched
            ' against Devolucion_id and not Factura_id.
            .Where(New TField("C", "Devolucion_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))

        End With

    End Sub

    ''' <summary>
    ''' Loads the invoice header for a queue row into a fresh "Factura" table. It tries
    ''' Ticket_Encabezado first and Factura_Encabezado second. It returns False only when a query
    ''' fails to open, and returns True with _Data set to Nothing when neither table has the
    ''' invoice.
    ''' </summary>
    Private Function Llenar_Lista_Factutas(ByVal pTransaccion As TTransaction, ByVal pData As DataRow) As Boolean
        Try
            ' Resetting here makes a missing header visible to Consultar_Detalle_CXC as _Data
            ' being Nothing, instead of leaving a stale DataSet behind.
            _Data = Nothing
            If Not IsNothing(pData) Then
                With pData
                    Dim Sql As New TQuery(pTransaccion.Conexion)
                    Dim Tipo_Factura As Integer = 0


                    '1 Para el Pos  4 para Las Cuentas x Cobrar Ambas Tienen las mismas Tablas
                    Tipo_Factura = IIf(.Item("Doc_Clasificacion") = "CXC", 4, 1)

                    ' Doc_Id from the queue row is used as the invoice number. Tipo_Factura was
                    ' set just above to 4 for "CXC" and 1 otherwise.
                    Consultar_Encabezado(Sql, "Ticket_Encabezado", .Item("Emp_Id"), .Item("Suc_Id"), .Item("Caja_Id"), Tipo_Factura, .Item("Doc_Id"))

                    If Sql.Open Then
                        If Sql.RowCount > 0 Then
                            _Data = New DataSet
                            Sql.Data.TableName = "Factura"
                            _Data.Tables.Add(Sql.Data)
                        Else
                            ' The fallback runs only when the ticket table returned zero rows, not
                            ' when its query failed; a failure goes to the Else branch below and
                            ' returns False.
                            Sql.Clear()
                            Consultar_Encabezado(Sql, "Factura_Encabezado", .Item("Emp_Id"), .Item("Suc_Id"), .Item("Caja_Id"), Tipo_Factura, .Item("Doc_Id"))

                            If Sql.Open Then
                                ' When the second table is also empty, nothing is added and the
                                ' method still returns True with _Data as Nothing.
                                If Sql.RowCount > 0 Then
                                    _Data = New DataSet
                                    Sql.Data.TableName = "Factura"
                                    _Data.Tables.Add(Sql.Data)
                                End If
                            Else
                                _Msg_Error = Sql.MSG_Error
                                Return False
                            End If

                        End If
                    Else
                        _Msg_Error = Sql.MSG_Error
                        Return False
                    End If
                End With
            End If

            Return True
        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a return header into a "Devolucion" table, following the same ticket-first and
    ''' factura-fallback pattern as Llenar_Lista_Factutas. It differs in that the document types are
    ''' fixed and Doc_Clasificacion plays no part.
    ''' </summary>
    Private Function Llenar_Lista_Devoluciones(ByVal pTransaccion As TTransaction, ByVal pData As DataRow) As Boolean
        Try
            _Data = Nothing
            If Not IsNothing(pData) Then
                With pData
                    Dim Sql As New TQuery(pTransaccion.Conexion)
                    Dim Tipo_Factura As Integer = 0
                    Dim Tipo_Devolucion As Integer = 0

                    ' These two values are passed as pTipo and pTipo2, so the header lookup
                    ' matches TipoDoc_id IN (3,5).
                    Tipo_Factura = 3
                    Tipo_Devolucion = 5
                    Consultar_Encabezado_Dev(Sql, "Ticket_Encabezado", .Item("Emp_Id"), .Item("Suc_Id"), .Item("Caja_Id"), Tipo_Factura, .Item("Doc_Id"), Tipo_Devolucion)

                    If Sql.Open Then
                        If Sql.RowCount > 0 Then
                            _Data = New DataSet
                            Sql.Data.TableName = "Devolucion"
                            _Data.Tables.Add(Sql.Data)
                        Else
                            Sql.Clear()
                            Consultar_Encabezado_Dev(Sql, "Factura_Encabezado", .Item("Emp_Id"), .Item("Suc_Id"), .Item("Caja_Id"), Tipo_Factura, .Item("Doc_Id"), Tipo_Devolucion)

                            If Sql.Open Then
                                ' An empty result from both tables leaves _Data as Nothing while
                                ' the method still returns True.
                                If Sql.RowCount > 0 Then
                                    _Data = New DataSet
                                    Sql.Data.TableName = "Devolucion"
                                    _Data.Tables.Add(Sql.Data)
                                End If
                            Else
                                _Msg_Error = Sql.MSG_Error
                                Return False
                            End If

                        End If
                    Else
                        _Msg_Error = Sql.MSG_Error
                        Return False
                    End If
                End With
            End If

            Return True
        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends to pQuery one row per matching tax detail line of pTabla (alias F). Each row joins
    ''' to Impuesto (I) and to the chain's tax account in Cadena_Impuesto_Cuenta_Conta (A)
    ''' restricted to Impuesto_Tipo 0. The query is not cleared here, so callers must pass a new or
    ''' cleared TQuery.
    ''' </summary>
    Private Sub Consultar_Impuestos_Factura(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer, ByVal pCadena As Integer)
        Dim ImpInc As New TExpOperation(New TField("F", "impuesto_Porc"), OperacionExp.Div, New TValue(100))
        Dim Subtotal As New TExpOperation(New TField("F", "Impuesto_Precio"), OperacionExp.Mult, ImpInc)
        ' Monto is Impuesto_Cant times Impuesto_Precio times impuesto_Porc divided by 100. For
        ' example, a quantity of 2, a price of 50 and a rate of 13 give 13/100 = 0.13, then 50 ×
        ' 0.13 = 6.5, then 2 × 6.5 = 13.
        Dim Monto As New TExpOperation(New TField("F", "Impuesto_Cant"), OperacionExp.Mult, Subtotal, "Monto")

        With pQuery
            .Selected(New TField("I", "Impuesto_Id"))
            .Selected(New TField("I", "Impuesto_Nombre"))
            .Selected(New TField("A", "Impuesto_Cuenta_Conta"))
            .Selected(New TField("A", "Impuesto_Cuenta_Nombre"))
            .Selected(Monto)

            .From(New TFrom("Impuesto", "I", True))
            .From(New TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
            .From(New TFrom(pTabla, "F", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena))
            .Where(New TField("A", "Impuesto_Tipo"), OperadoresFiltros.Igual, New TValue(0))

            .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_Id"))

            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("F", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipo))
            .Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja))
            .Where(New TField("F", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura))
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            .Where(New TField("F", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("I", "Impuesto_Id"))
        End With
    End Sub
    ''' <summary>
    ''' Produces the same five columns, in the same order, as Consultar_Impuestos_Factura, which
    ''' lets both be combined in one TUnion. The rows come from PV_Servicio_Impuesto and a service
    ''' detail table, and the query does not clear pQuery first.
    ''' </summary>
    Private Sub Consultar_Impuestos_Servicios(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer, ByVal pCadena As Integer)
        With pQuery
            .Selected(New TField("I", "Impuesto_Id"))
            .Selected(New TField("I", "Impuesto_Nombre"))
            .Selected(New TField("A", "Impuesto_Cuenta_Conta"))
            .Selected(New TField("A", "Impuesto_Cuenta_Nombre"))
            ' Service tax rows take their amount directly from Detalle_Monto, aliased Monto, with
            ' no quantity or percentage applied.
            .Selected(New TField("F", "Detalle_Monto", "Monto"))

            .From(New TFrom("PV_Servicio_Impuesto", "I", True))
            .From(New TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
            .From(New TFrom(pTabla, "F", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena))
            .Where(New TField("A", "Impuesto_Tipo"), OperadoresFiltros.Igual, New TValue(0))

            .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_Id"))

            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("F", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipo))
            .Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja))
            .Where(New TField("F", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura))
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            .Where(New TField("F", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("I", "Impuesto_Id"))
        End With
    End Sub

    ''' <summary>
    ''' Adds an "Impuestos" table to _Data, which must already exist. When neither flag is set it
    ''' runs only the product tax query. Otherwise it unions the product tax query with the service
    ''' tax query when pIncluir_Servicios is True. In both cases the ticket tables are tried first
    ''' and the factura tables second, and no table is added when both are empty.
    ''' </summary>
    Private Function Llenar_Impuestos(ByVal pTransaccion As TTransaction, ByVal pData As DataRow, ByVal pCadena_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pFactura_Id As Integer, ByVal pIncluir_Servicios As Boolean, ByVal pIncluir_Gastos As Boolean) As Boolean
        Try
            Dim Sql As New TQuery(pTransaccion.Conexion)
            Dim Sql_Servicios As TQuery

            ' The plain path is taken only when both flags are False. When only pIncluir_Gastos is
            ' True, the union below holds just the product tax query.
            If Not pIncluir_Servicios And Not pIncluir_Gastos Then
                Consultar_Impuestos_Factura(Sql, "Ticket_Detalle_Impuestos", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)

                If Sql.Open Then
                    If Sql.RowCount > 0 Then
                        Sql.Data.TableName = "Impuestos"
                        _Data.Tables.Add(Sql.Data)
                    Else
                        Sql.Clear()
                        Consultar_Impuestos_Factura(Sql, "Factura_Detalle_Impuestos", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)

                        If Sql.Open Then
                            If Sql.RowCount > 0 Then
                                Sql.Data.TableName = "Impuestos"
                                _Data.Tables.Add(Sql.Data)
                            End If
                        Else
                            _Msg_Error = Sql.MSG_Error
                            Return False
                        End If

                    End If
                Else
                    _Msg_Error = Sql.MSG_Error
                    Return False
                End If
            Else
                ' Sql_Servicios is created on this path even when services are excluded, so that
                ' the Clear call in the fallback branch always has an object to act on.
                Dim Sql_Union As New TUnion(pTransaccion.Conexion)

                Sql_Servicios = New TQuery(pTransaccion.Conexion)
                Consultar_Impuestos_Factura(Sql, "Ticket_Detalle_Impuestos", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)
                Sql_Union.AddSql(Sql)

                ' Service taxes come from the service detail table matching the same source,
                ' Ticket here and Factura in the fallback, so the rows of one union never mix
                ' ticket and factura data.
                If pIncluir_Servicios Then
                    Consultar_Impuestos_Servicios(Sql_Servicios, "Ticket_Detalle_Servicio", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)
                    Sql_Union.AddSql(Sql_Servicios)
                End If

                If Sql_Union.Open Then
                    If Sql_Union.RowCount > 0 Then
                        Sql_Union.Data.TableName = "Impuestos"
                        _Data.Tables.Add(Sql_Union.Data)
                    Else
                        Sql.Clear()
                        Sql_Servicios.Clear()
                        ' A new TUnion is built so that the fallback does not also run the queries
                        ' that AddSql registered for the ticket tables.
                        Sql_Union = New TUnion(pTransaccion.Conexion)
                        Consultar_Impuestos_Factura(Sql, "Factura_Detalle_Impuestos", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)
                        Sql_Union.AddSql(Sql)

                        If pIncluir_Servicios Then
                            Consultar_Impuestos_Servicios(Sql_Servicios, "Factura_Detalle_Servicio", pData("Emp_Id"), pData("Suc_Id"), pData("Caja_Id"), pTipoDoc_Id, pFactura_Id, pCadena_Id)
                            Sql_Union.AddSql(Sql_Servicios)
                        End If

                        ' The fallback union is opened once; zero rows here ends the method with
                        ' True and no "Impuestos" table.
                        If Sql_Union.Open Then
                            If Sql_Union.RowCount > 0 Then
                                Sql_Union.Data.TableName = "Impuestos"
                                _Data.Tables.Add(Sql_Union.Data)
                            End If
                        Else
                            _Msg_Error = Sql_Union.MSG_Error
                            Return False
                        End If

                    End If
                Else
                    _Msg_Error = Sql_Union.MSG_Error
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills pQuery with Servicio_Id and the total of Detalle_Monto, returned under the same column
    ''' name, for one document in pTabla. It filters by company, type, branch and invoice; the
    ''' caller adds the register filter.
    ''' </summary>
    Private Sub Consultar_Servicios(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer)
        Dim Monto As New TSum(New TField("Detalle_Monto"), "Detalle_Monto")

        With pQuery
            .Selected(New TField("Servicio_Id"))
            .Selected(Monto)

            .From(New TFrom(pTabla, True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipo))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura))
        End With
    End Sub

    ''' <summary>
    ''' Adds a "Servicios" table to _Data, which must already exist, using the ticket detail first
    ''' and the factura detail second. When both are empty no table is added, and Llenar_Impuestos
    ''' then leaves service taxes out.
    ''' </summary>
    Private Function Llenar_Servicios(ByVal pTransaccion As TTransaction, ByVal pData As DataRow, ByVal pTipoDoc_Id As Integer, ByVal pFactura_Id As Integer) As Boolean
        Try
            Dim Sql As New TQuery(pTransaccion.Conexion)

            Consultar_Servicios(Sql, "Ticket_Detalle_Servicio", pData("Emp_Id"), pData("Suc_Id"), pTipoDoc_Id, pFactura_Id)
            ' The register condition is appended after the builder returns, so it must be added
            ' again after each Clear, as the fallback below does.
            Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pData("Caja_Id")))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Sql.Data.TableName = "Servicios"
                    _Data.Tables.Add(Sql.Data)
                Else
                    Sql.Clear()
                    Consultar_Servicios(Sql, "Factura_Detalle_Servicio", pData("Emp_Id"), pData("Suc_Id"), pTipoDoc_Id, pFactura_Id)
                    Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pData("Caja_Id")))

                    If Sql.Open Then
                        If Sql.RowCount > 0 Then
                            Sql.Data.TableName = "Servicios"
                            _Data.Tables.Add(Sql.Data)
                        End If
                    Else
                        _Msg_Error = Sql.MSG_Error
                        Return False
                    End If

                End If
            Else
                _Msg_Error = Sql.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has the same shape as Consultar_Servicios, returning Gasto_Id with Gasto_Monto totalled
    ''' under the same name. It applies no register filter and does not clear pQuery.
    ''' </summary>
    Private Sub Consultar_Gastos(ByRef pQuery As TQuery, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipo As Integer, ByVal pFactura As Integer)
        Dim Monto As New TSum(New TField("Gasto_Monto"), "Gasto_Monto")

        With pQuery
            .Selected(New TField("Gasto_Id"))
            .Selected(Monto)

            .From(New TFrom(pTabla, True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipo))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura))
        End With
    End Sub


    ''' <summary>
    ''' Adds a "Definicion" table holding the account, debit/credit side, account number and account
    ''' name for each entry line defined for the company, branch and entry type. An empty result is
    ''' not an error and adds no table.
    ''' </summary>
    Private Function Llenar_Asiento_Definicion(ByVal pTransaccion As TTransaction, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipo_Aiento As String) As Boolean
        Try
            Dim Sql As New TQuery(pTransaccion.Conexion)


            With Sql
                .Selected(New TField("Asiento_Cuenta_Id"))
                .Selected(New TField("Asiento_DEBCRE"))
                .Selected(New TField("Asiento_Cuenta_Conta"))
                .Selected(New TField("Asiento_Cuenta_Conta_Nombre"))

                .From(New TFrom("CON_Asiento_Definicion", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo_Aiento))

                If .Open Then
                    ' Only a failure to open the query returns False, so a missing definition is
                    ' noticed only by the absence of the "Definicion" table.
                    If Sql.RowCount > 0 Then
                        Sql.Data.TableName = "Definicion"
                        _Data.Tables.Add(Sql.Data)
                    End If
                Else
                    _Msg_Error = Sql.MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            _Msg_Error = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region


End Class
