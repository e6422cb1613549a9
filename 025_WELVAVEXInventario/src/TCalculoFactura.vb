' Reads and writes invoice rows of the Calculo_Factura table, each belonging to one company,
' branch and calculation. Insert, Modify, Remove and ListKey take their key and values from the
' record held in _Cols, and ListKey fills that record back through Record_Load. List loads every
' invoice of one calculation, with type, currency and provider names, into the inherited _Data
' set. guardaFacturas writes a table named Facturas from _Data back by deleting all of the
' calculation's invoices and reinserting the rows. The public methods report failure through a
' False result and the inherited _MsgError rather than by throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCalculoFactura : Inherits TManagerTable

    ''' <summary>
    ''' The current record. Insert, Modify, Remove, ListKey and GetNext_Identity read their key and
    ''' values from it, and Record_Load overwrites it from a query result. Col hands out this same
    ''' instance, so changes made through the property are what the next write uses.
    ''' </summary>
    Private _Cols As New TRegCalculoFactura
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCalculoFactura
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCalculoFactura)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Adds one invoice built from _Cols, except that Factura_id comes from GetNext_Identity rather
    ''' than from _Cols.Factura_id. The generated number is not written back into _Cols, so a caller
    ''' that needs it must read it again.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Inserta As New TInsert(_Transaccion.Conexion)
            Inserta.Table = "Calculo_Factura"
            Inserta.Into("Emp_id", New TValue(_Cols.Emp_id))
            Inserta.Into("Suc_id", New TValue(_Cols.Suc_id))
            Inserta.Into("Calculo_id", New TValue(_Cols.Calculo_id))
            ' GetNext_Identity runs while the insert is being built and throws if its query fails;
            ' the Catch below turns that into False with the query's message. Example: if the
            ' calculation already has invoices 1 and 2, this row gets 3.
            Inserta.Into("Factura_id", New TValue(GetNext_Identity))
            Inserta.Into("Factura_moneda_id", New TValue(_Cols.Moneda_id))
            Inserta.Into("Factura_proveedor_id", New TValue(_Cols.Prov_id))
            Inserta.Into("Factura_tipo", New TValue(_Cols.tipo_id))
            Inserta.Into("Factura_cxp", New TValue(_Cols.cxp))
            Inserta.Into("Factura_subtotal_gravado", New TValue(_Cols.subtotal_gravado))
            Inserta.Into("Factura_subtotal_exento", New TValue(_Cols.subtotal_exento))
            Inserta.Into("Factura_desc_gravado", New TValue(_Cols.desc_gravado))
            Inserta.Into("Factura_desc_exento", New TValue(_Cols.desc_exento))
            Inserta.Into("Factura_impuesto", New TValue(_Cols.impuesto))
            Inserta.Into("Factura_total", New TValue(_Cols.total))
            Inserta.Into("Factura_fecha", New TValue(_Cols.fecha))

            If Inserta.Execute Then
                Return True
            Else
                _MsgError = Inserta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the invoice picked out by the four key fields in _Cols. The
    ''' key is used only to find the row, so Modify cannot move an invoice to another company,
    ''' branch or calculation. _Cols.Factura_id must already hold an existing number, for example
    ''' one loaded by ListKey.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim UpDate As New TUpdate(_Transaccion.Conexion)

            UpDate.Table = "Calculo_Factura"

            UpDate.SetValue("Factura_moneda_id", New TValue(_Cols.Moneda_id))
            UpDate.SetValue("Factura_proveedor_id", New TValue(_Cols.Prov_id))
            UpDate.SetValue("Factura_tipo", New TValue(_Cols.tipo_id))
            UpDate.SetValue("Factura_cxp", New TValue(_Cols.cxp))
            UpDate.SetValue("Factura_subtotal_gravado", New TValue(_Cols.subtotal_gravado))
            UpDate.SetValue("Factura_subtotal_exento", New TValue(_Cols.subtotal_exento))
            UpDate.SetValue("Factura_desc_gravado", New TValue(_Cols.desc_gravado))
            UpDate.SetValue("Factura_desc_exento", New TValue(_Cols.desc_exento))
            UpDate.SetValue("Factura_impuesto", New TValue(_Cols.impuesto))
            UpDate.SetValue("Factura_total", New TValue(_Cols.total))
            UpDate.SetValue("Factura_fecha", New TValue(_Cols.fecha))

            UpDate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            UpDate.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            UpDate.Where(New TField("Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
            UpDate.Where(New TField("Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))


            If UpDate.Execute Then
                Return True
            Else
                _MsgError = UpDate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single invoice that matches all four key fields of _Cols. eliminaFacturas, by
    ''' contrast, leaves out Factura_id and removes every invoice of the calculation.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)

            Delete.Table = "Calculo_Factura"

            Delete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Delete.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Delete.Where(New TField("Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
            Delete.Where(New TField("Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))


            If Delete.Execute Then
                Return True
            Else
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches one invoice by its full four-part key and, when it is found, loads it into _Cols
    ''' through Record_Load. Unlike List, an empty result returns False, sets _Eof and resets _Cols,
    ''' so callers can tell a missing invoice from a found one by the return value.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_id"))
            Consulta.Selected(New TField("A", "Suc_id"))
            Consulta.Selected(New TField("A", "Calculo_id"))

            Consulta.Selected(New TField("A", "Factura_id"))
            Consulta.Selected(New TField("A", "Factura_moneda_id"))
            Consulta.Selected(New TField("A", "Factura_proveedor_id"))
            Consulta.Selected(New TField("A", "Factura_tipo"))
            Consulta.Selected(New TField("A", "Factura_cxp"))
            Consulta.Selected(New TField("A", "Factura_subtotal_gravado"))
            Consulta.Selected(New TField("A", "Factura_subtotal_exento"))
            Consulta.Selected(New TField("A", "Factura_desc_gravado"))
            Consulta.Selected(New TField("A", "Factura_desc_exento"))
            Consulta.Selected(New TField("A", "Factura_impuesto"))
            Consulta.Selected(New TField("A", "Factura_total"))
            Consulta.Selected(New TField("A", "Factura_fecha"))

            Consulta.From(New TFrom("Calculo_Factura", "A", True))

            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Consulta.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Consulta.Where(New TField("A", "Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))
            Consulta.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes this query's result the first table in _Data, which is
                    ' the one Record_Load reads. Only the first row of that table is loaded.
                    Me.Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' After a miss, _Cols no longer holds the fields of whatever record was loaded
                    ' before.
                    _Cols.Initialize()

                    Return False
                End If

            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Loads all invoices of one calculation, chosen by Param.Empresa, Param.Sucursal and Param.Id,
    ''' into _Data together with the type, currency and provider names. It returns True even when
    ''' nothing matches, and emptiness shows only in _Eof. _Cols is reset rather than loaded, so the
    ''' rows must be read from _Data and not through Col.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_id"))
            Consulta.Selected(New TField("A", "Suc_id"))
            Consulta.Selected(New TField("A", "Calculo_id"))
            Consulta.Selected(New TField("A", "Detalle_id"))
            Consulta.Selected(New TField("A", "Factura_id"))
            Consulta.Selected(New TField("A", "moneda_id"))
            Consulta.Selected(New TField("C", "Moneda_nombre", "Factura_moneda_nombre"))
            Consulta.Selected(New TField("A", "prov_id"))
            Consulta.Selected(New TField("D", "Prov_Nombre", "Factura_proveedor_nombre"))
            Consulta.Selected(New TField("A", "Factura_tipo_id"))
            Consulta.Selected(New TField("B", "Factura_tipo_Nombre"))

            Consulta.Selected(New TField("A", "Factura_cxp"))
            Consulta.Selected(New TField("A", "Factura_subtotal_gravado"))
            Consulta.Selected(New TField("A", "Factura_subtotal_exento"))
            Consulta.Selected(New TField("A", "Factura_desc_gravado"))
            Consulta.Selected(New TField("A", "Factura_desc_exento"))
            Consulta.Selected(New TField("A", "Factura_impuesto"))
            Consulta.Selected(New TField("A", "Factura_total"))
            Consulta.Selected(New TField("A", "Factura_fecha"))

            Consulta.From(New TFrom("Calculo_Factura", "A", True))
            Consulta.From(New TFrom("Factura_Tipo", "B", True))
            Consulta.From(New TFrom("Moneda", "C", True))
            Consulta.From(New TFrom("Proveedor", "D", True))

            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Consulta.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Consulta.Where(New TField("A", "Calculo_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ' Each lookup table is matched on company as well as on its own id, so the type,
            ' currency and provider names come from the same company as the invoice.
            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            Consulta.Where(New TField("A", "Factura_tipo_id"), OperadoresFiltros.Igual, New TField("B", "Factura_tipo_id"))

            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            Consulta.Where(New TField("A", "moneda_id"), OperadoresFiltros.Igual, New TField("C", "Moneda_id"))

            Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            Consulta.Where(New TField("A", "prov_id"), OperadoresFiltros.Igual, New TField("D", "Prov_id"))


            If Consulta.Open Then

                ' Example: zero rows give _Eof True, while the method still returns True and
                ' leaves an empty table in _Data.
                _Eof = IIf(Consulta.RowCount > 0, False, True)

                Me.Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True

            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Replaces the stored invoices of the calculation in _Cols with the rows of the Facturas table
    ''' in _Data. _Cols must hold that company, branch and calculation, because deletion uses _Cols
    ''' while each inserted row takes its keys from its own DataRow. Deleting first matters because
    ''' the reinserted rows can carry the same keys as existing ones. If deletion fails, nothing is
    ''' inserted, and an empty Facturas table leaves the calculation with no invoices.
    ''' </summary>
    Public Function guardaFacturas() As Boolean


        Try
            If Not eliminaFacturas() Then Return False
            If Not insertaFacturas() Then Return False
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols, using the column names that
    ''' ListKey selects. Initialize runs first, so any field not assigned here does not keep a value
    ''' from an earlier record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Calculo_id = .Item("Calculo_id")

            _Cols.Factura_id = .Item("Factura_id")
            _Cols.Moneda_id = .Item("Factura_moneda_id")
            _Cols.Prov_id = .Item("Factura_proveedor_id")
            _Cols.tipo_id = .Item("Factura_tipo")
            _Cols.cxp = .Item("Factura_cxp")
            _Cols.subtotal_gravado = .Item("Factura_subtotal_gravado")
            _Cols.subtotal_exento = .Item("Factura_subtotal_exento")
            _Cols.desc_gravado = .Item("Factura_desc_gravado")
            _Cols.desc_exento = .Item("Factura_desc_exento")
            _Cols.impuesto = .Item("Factura_impuesto")
            _Cols.total = .Item("Factura_total")
            _Cols.fecha = .Item("Factura_fecha")


        End With
    End Sub

    ''' <summary>
    ''' Invoice numbers count up within one company, branch and calculation, not across the table.
    ''' Example: existing ids 1, 2 and 5 give 6. With no invoices, MAX is null and the result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Factura_id"), "Maximo"))

        Consulta.From(New TFrom("Calculo_Factura", "A", True))

        Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Consulta.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Consulta.Where(New TField("A", "Calculo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))


        If Consulta.Open Then
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Consulta.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throwing here, instead of returning a number, keeps Insert from writing a row with
            ' an invented id. Insert's Catch then reports the message through _MsgError.
            Throw New Exception(Consulta.MSG_Error)
        End If
    End Function


    ''' <summary>
    ''' Deletes every invoice of the company, branch and calculation in _Cols, whatever its
    ''' Factura_Id. A failure is logged through MENSAJES.Metodos.Save_Msg and also kept in
    ''' _MsgError.
    ''' </summary>
    Private Function eliminaFacturas() As Boolean

        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)

            Delete.Table = "Calculo_Factura"

            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Delete.Where(New TField("Calculo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_id))

            If Delete.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "eliminaFacturas")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts each row of the Facturas table in _Data, taking keys and values from the row itself
    ''' rather than from _Cols. If no table by that name exists, the DataTableCollection indexer
    ''' yields Nothing and the resulting exception is caught, so the method returns False. The first
    ''' failed insert stops the loop, and rows inserted before it are not removed by this method.
    ''' </summary>
    Private Function insertaFacturas() As Boolean
        Try
            If _Data.Tables("Facturas").Rows.Count > 0 Then

                ' One builder is reused for every row. Clear after each successful Execute empties
                ' it before the next row's columns are added.
                Dim Insert As New TInsert(_Transaccion.Conexion)
                ' Renglon numbers the rows in table order, so three rows get Detalle_Id 1, 2 and 3
                ' whatever detail values the DataRows held. Factura_Id, by contrast, is stored
                ' exactly as the row gives it.
                Dim Renglon As Integer = 1

                For Each row As DataRow In _Data.Tables("Facturas").Rows

                        Insert.Table = "Calculo_Factura"
                        Insert.Into("Emp_Id", New TValue(row("Emp_Id")))
                        Insert.Into("Suc_Id", New TValue(row("Suc_Id")))
                        Insert.Into("Calculo_Id", New TValue(row("Calculo_Id")))
                        Insert.Into("Detalle_Id", New TValue(Renglon))
                        Insert.Into("Factura_Id", New TValue(row("Factura_Id")))
                        Insert.Into("Moneda_id", New TValue(row("Moneda_id")))
                        Insert.Into("Prov_id", New TValue(row("prov_id")))
                        Insert.Into("Factura_tipo_id", New TValue(row("Factura_tipo_id")))
                        Insert.Into("Factura_cxp", New TValue(row("Factura_cxp")))
                        Insert.Into("Factura_subtotal_gravado", New TValue(row("Factura_subtotal_gravado")))
                        Insert.Into("Factura_subtotal_exento", New TValue(row("Factura_subtotal_exento")))
                        Insert.Into("Factura_desc_gravado", New TValue(row("Factura_desc_gravado")))
                        Insert.Into("Factura_desc_exento", New TValue(row("Factura_desc_exento")))
                        Insert.Into("Factura_impuesto", New TValue(row("Factura_impuesto")))
                        Insert.Into("Factura_total", New TValue(row("Factura_total")))
                        Insert.Into("Factura_fecha", New TValue(row("Factura_fecha")))

                        If Insert.Execute Then
                            Insert.Clear()
                        Else
                            MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "InsertarFacturas")
                            _MsgError = Insert.MSG_Error
                            Return False
                        End If

                        Renglon += 1

                    Next

                    Return True
                End If
                ' Reaching this line means the table had zero rows, and having nothing to insert
                ' counts as success.
                Return True


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function



End Class
