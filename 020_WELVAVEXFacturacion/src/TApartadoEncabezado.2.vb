' Supports reprinting an apartado receipt. ReImprimir_Recibo finds a Recibo row by the keys in
' _Cols and repoints _Cols at the apartado document that row belongs to. It then loads that
' document through Consulta_Encabezado and Consulta_Detalle and lays the receipt's amounts,
' payment forms and customer, vendor and user names over _RegFactura. Modify_Vencimiento rewrites
' the due date of whatever apartado the _Cols keys name, so after ReImprimir_Recibo it targets the
' apartado rather than the receipt. Carga_Observaciones_Reimpresion appends an Observaciones table
' to _RegFactura.Detalle. All three use the _Transaccion connection, catch exceptions, set
' _MsgError on errors and return False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports Comp = WELVAVEX.AccesoDatos.OperadoresFiltros

Imports InterfazApi
Partial Public Class TApartadoEncabezado
    Inherits WELVAVEX.AccesoTablas.TManagerTable



    ''' <summary>
    ''' On entry _Cols.Factura_Id must hold a receipt number, not a document number. It returns True
    ''' only when the receipt is found, its apartado header loads and no exception occurs. A receipt
    ''' with no matching row returns False without setting _MsgError.
    ''' </summary>
    Public Function ReImprimir_Recibo(pTipo_Documento As Integer) As Boolean
        Dim Factura_Id As Long
        Dim Fecha_Recibo As Date
        ReImprimir_Recibo = False
        Try
            Factura_Id = 0
            'Traemos el encabezado del apartado
            Dim Cons As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' Suc_Documento, Caja_Documento and Documento_Id are the keys of the apartado document
            ' that the receipt pays. They are read back below to repoint _Cols at that document.
            Cons.Selected(New TField("B", "Suc_Documento"))
            Cons.Selected(New TField("B", "Caja_Documento"))
            Cons.Selected(New TField("B", "Documento_Id"))

            Cons.Selected(New TField("A", "Apdo_Vencimiento"))
            Cons.Selected(New TField("B", "Recibo_Total"))
            Cons.Selected(New TField("B", "Recibo_Id"))
            Cons.Selected(New TField("B", "Recibo_Fecha"))

            Cons.Selected(New TField("B", "Usuario_id"))

            Cons.Selected(New TField("B", "Recibo_FP_Efectivo"))
            Cons.Selected(New TField("B", "Recibo_FP_Tarjeta"))
            Cons.Selected(New TField("B", "Recibo_FP_Cheque"))
            Cons.Selected(New TField("B", "Recibo_FP_Monedero"))
            Cons.Selected(New TField("B", "Recibo_FP_NotaCredito"))
            Cons.Selected(New TField("B", "Recibo_FP_Cupon"))
            Cons.Selected(New TField("B", "Recibo_Redondeo"))
            Cons.Selected(New TField("B", "Saldo_Anterior"))

            ' Both tables go in the FROM list. The join conditions are given as Where clauses
            ' below that compare fields of A and B.
            Cons.From(New TFrom("Apartado", "A", True))
            Cons.From(New TFrom("Recibo", "B", True))

            Cons.Where(New TField("B", "Emp_Id"), Comp.Igual, New TValue(_Cols.Emp_Id))
            Cons.Where(New TField("B", "Suc_Id"), Comp.Igual, New TValue(_Cols.Suc_Id))
            Cons.Where(New TField("B", "Caja_Id"), Comp.Igual, New TValue(_Cols.Caja_Id))
            Cons.Where(New TField("B", "Recibo_Id"), Comp.Igual, New TValue(_Cols.Factura_Id))
            Cons.Where(New TField("B", "Emp_id"), Comp.Igual, New TField("A", "Emp_id"))
            ' Only apartados stored with TipoDoc_id equal to TTipoDoc.Nota can match. A receipt
            ' linked to a document of any other type returns no row.
            Cons.Where(New TField("A", "TipoDoc_id"), Comp.Igual, New TValue(TTipoDoc.Nota))
            Cons.Where(New TField("B", "Suc_Documento"), Comp.Igual, New TField("A", "Suc_id"))
            Cons.Where(New TField("B", "Caja_Documento"), Comp.Igual, New TField("A", "Caja_id"))
            Cons.Where(New TField("B", "Documento_Id"), Comp.Igual, New TField("A", "Factura_id"))

            If Cons.Open Then
                If Cons.RowCount > 0 Then
                    ' Overwriting the keys is what makes Consulta_Encabezado and Consulta_Detalle
                    ' load the apartado instead of the receipt. The receipt keys are lost, so a
                    ' second call on the same object would search for the apartado's Factura_Id as
                    ' a Recibo_Id.
                    _Cols.Suc_Id = IIf(IsDBNull(Cons.Data.Rows(0).Item("Suc_Documento")) = False, Cons.Data.Rows(0).Item("Suc_Documento"), "")
                    _Cols.Caja_Id = IIf(IsDBNull(Cons.Data.Rows(0).Item("Caja_Documento")) = False, Cons.Data.Rows(0).Item("Caja_Documento"), "")
                    _Cols.Factura_Id = IIf(IsDBNull(Cons.Data.Rows(0).Item("Documento_Id")) = False, Cons.Data.Rows(0).Item("Documento_Id"), "")
                    ' The local Factura_Id receives the receipt's Usuario_id. It is used further
                    ' down only as the key for the TSegUsuario lookup.
                    Factura_Id = IIf(IsDBNull(Cons.Data.Rows(0).Item("Usuario_id")) = False, Cons.Data.Rows(0).Item("Usuario_id"), "")
                    ' The receipt date is held back and copied into _RegFactura.Fecha after the
                    ' header load, so it replaces any date that Consulta_Encabezado sets.
                    Fecha_Recibo = IIf(IsDBNull(Cons.Data.Rows(0).Item("Recibo_Fecha")) = False, Cons.Data.Rows(0).Item("Recibo_Fecha"), "")


                    ReImprimir_Recibo = True
                Else
                    ReImprimir_Recibo = False
                End If
            Else
                ' An open failure is both logged through Save_Msg and kept in _MsgError for the
                ' caller.
                Save_Msg(Me, Cons.MSG_Error, "ReImprimir")
                _MsgError = Cons.MSG_Error
                ReImprimir_Recibo = False
            End If

            If ReImprimir_Recibo Then
                ' The header is loaded first and the receipt fields are written after it, so the
                ' receipt values win over anything the header load put in the same _RegFactura
                ' fields. The result of Consulta_Detalle is not checked.
                If Consulta_Encabezado("Apartado_Encabezado", pTipo_Documento) Then
                    Consulta_Detalle("Apartado_Detalle", pTipo_Documento)
                    ReImprimir_Recibo = True
                    ' Row 0 of Cons is still the receipt row, because Cons is not reused between
                    ' the first query and here.
                    _RegFactura.Vencimiento = IIf(IsDBNull(Cons.Data.Rows(0).Item("Apdo_Vencimiento")) = False, Cons.Data.Rows(0).Item("Apdo_Vencimiento"), Nothing)
                    ' Monto_Cancelado takes the total of this one receipt. Monto_Saldo takes the
                    ' balance stored as it was before that receipt.
                    _RegFactura.Monto_Cancelado = IIf(IsDBNull(Cons.Data.Rows(0).Item("Recibo_Total")) = False, Cons.Data.Rows(0).Item("Recibo_Total"), "")
                    _RegFactura.Monto_Saldo = IIf(IsDBNull(Cons.Data.Rows(0).Item("Saldo_Anterior")) = False, Cons.Data.Rows(0).Item("Saldo_Anterior"), "")
                    _RegFactura.Recibo_Id = IIf(IsDBNull(Cons.Data.Rows(0).Item("Recibo_Id")) = False, Cons.Data.Rows(0).Item("Recibo_Id"), "")
                    ' The payment-form amounts and the rounding amount are assigned without a
                    ' DBNull check, unlike the fields above.
                    _RegFactura.FP_Efectivo = Cons.Data.Rows(0).Item("Recibo_FP_Efectivo")
                    _RegFactura.FP_Tarjeta = Cons.Data.Rows(0).Item("Recibo_FP_Tarjeta")
                    _RegFactura.FP_Cheque = Cons.Data.Rows(0).Item("Recibo_FP_Cheque")
                    _RegFactura.FP_Monedero = Cons.Data.Rows(0).Item("Recibo_FP_Monedero")
                    _RegFactura.FP_NotaCredito = Cons.Data.Rows(0).Item("Recibo_FP_NotaCredito")
                    _RegFactura.FP_Cupon = Cons.Data.Rows(0).Item("Recibo_FP_Cupon")
                    _RegFactura.Redondeo = Cons.Data.Rows(0).Item("Recibo_Redondeo")
                Else
                    ReImprimir_Recibo = False
                End If
            End If

            If ReImprimir_Recibo Then
                Dim clie As TCliente
                Dim Vend As TVendedor
                Dim Usuario As TSegUsuario

                ' The receipt date drives Fecha_Vence below, so this assignment has to come before
                ' the customer lookup.
                _RegFactura.Fecha = Fecha_Recibo

                'Traemos los datos de el cliente
                clie = New TCliente(_Transaccion.Conexion)
                Vend = New TVendedor(_Transaccion.Conexion)
                Usuario = New TSegUsuario(_Transaccion.Conexion)

                clie.Col.Emp_Id = _RegFactura.Emp_Id
                clie.Col.Cliente_Id = _RegFactura.Cliente_Id
                If clie.ListKey Then
                    _RegFactura.Cliente = clie.Col.Nombre
                    _RegFactura.Cliente_Plazo = clie.Col.Plazo
                    _RegFactura.Cliente_Precio = clie.Col.Precio
                    ' The due date is the receipt date plus the customer's Plazo in days. For
                    ' example, Plazo 30 on a receipt dated day D gives day D+30. If the customer
                    ' is not found, Fecha_Vence keeps whatever value the header load left.
                    _RegFactura.Fecha_Vence = (_RegFactura.Fecha.AddDays(clie.Col.Plazo))

                End If

                Vend.Col.Emp_Id = _RegFactura.Emp_Id
                Vend.Col.Vendedor_Id = _RegFactura.Vendedor_Id
                If Vend.ListKey Then _RegFactura.Vendedor = Vend.Col.Nombre

                ' A lookup that fails for the vendor or the user just leaves that name unset. It
                ' does not turn the result to False.
                Usuario.Col.Usuario_Id = Factura_Id
                If Usuario.ListKey Then _RegFactura.Usuario = Usuario.Col.Nombre

            End If

        Catch ex As Exception
            ' Exceptions from this method and from the header, detail and catalog lookups all end
            ' here, and the method returns False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ReImprimir_Recibo = False
        End Try
    End Function

    ''' <summary>
    ''' The method updates the Apartado row keyed by the current _Cols Emp_Id, Suc_Id, Caja_Id and
    ''' Factura_Id. The update counts as successful only if it touches at least one row.
    ''' </summary>
    Public Function Modify_Vencimiento(pEsModuloPV As Boolean) As Boolean
        'Esta función actualiza el nuevo vencimiento al reimprimir la factura
        Dim Update As TUpdate

        Try

            Update = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Dias As Integer = 0

            'Traemos los dias
            If pEsModuloPV = False Then
                ' Outside the PV module the new due date is today plus the branch's
                ' Plazo_Dias_Extension_Apto. If the branch parameters fail to load, Dias stays 0
                ' and the due date becomes now, the same as in the PV branch.
                Dim Param As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                If Param.Load(_Cols.Emp_Id, _Cols.Suc_Id) Then
                    'Traemos los dias de extensión
                    Dias = Param.Param.Plazo_Dias_Extension_Apto
                End If

                Update.Table = "Apartado"
                ' Now carries the time of day as well, so the stored due date is the current
                ' moment shifted by Dias. For example, Dias = 15 puts it exactly fifteen days
                ' ahead.
                Update.SetValue("Apdo_Vencimiento", New TValue(Now.AddDays(Dias)))
                Update.SetValue("Apartado_Fec_Actualizacion", New TValue(Now))
                Update.Where(New TField("Emp_Id"), Comp.Igual, New TValue(_Cols.Emp_Id))
                Update.Where(New TField("Suc_Id"), Comp.Igual, New TValue(_Cols.Suc_Id))
                Update.Where(New TField("Caja_Id"), Comp.Igual, New TValue(_Cols.Caja_Id))
                Update.Where(New TField("Factura_Id"), Comp.Igual, New TValue(_Cols.Factura_Id))

                If Update.Execute = True Then
                    ' Zero affected rows means no apartado matched the keys. This is treated as a
                    ' failure even though the statement itself ran.
                    If Update.RowAfected > 0 Then
                        Modify_Vencimiento = True
                    Else
                        _MsgError = "Apartado " & Update.MSG_Error & Update.SQL
                        Modify_Vencimiento = False
                    End If
                Else
                    _MsgError = "Apartado " & Update.MSG_Error & Update.SQL
                    Modify_Vencimiento = False
                End If
            Else
                'Si el registro en en el módulo de PV el dia de vencimiento es el dia de impresión
                Update.Table = "Apartado"
                ' In the PV module no extension is added, so the due date is set to the moment of
                ' the reprint.
                Update.SetValue("Apdo_Vencimiento", New TValue(Now))
                Update.SetValue("Apartado_Fec_Actualizacion", New TValue(Now))
                Update.Where(New TField("Emp_Id"), Comp.Igual, New TValue(_Cols.Emp_Id))
                Update.Where(New TField("Suc_Id"), Comp.Igual, New TValue(_Cols.Suc_Id))
                Update.Where(New TField("Caja_Id"), Comp.Igual, New TValue(_Cols.Caja_Id))
                Update.Where(New TField("Factura_Id"), Comp.Igual, New TValue(_Cols.Factura_Id))

                If Update.Execute = True Then
                    If Update.RowAfected > 0 Then
                        Modify_Vencimiento = True
                    Else
                        _MsgError = "Apartado " & Update.MSG_Error & Update.SQL
                        Modify_Vencimiento = False
                    End If
                Else
                    _MsgError = "Apartado " & Update.MSG_Error & Update.SQL
                    Modify_Vencimiento = False
                End If
            End If
        Catch ex As Exception
            ' Unlike the other methods here, exceptions are not passed to Save_Msg. They only go
            ' into _MsgError, with the "Apartado " prefix.
            _MsgError = "Apartado " & ex.Message
            Modify_Vencimiento = False
        End Try

    End Function

    ''' <summary>
    ''' pTabla is the table of observation values for a document, read with the current _Cols keys
    ''' including TipoDoc_id. The rows, with catalog name, type and print flag, are added to
    ''' _RegFactura.Detalle as a table named Observaciones. If no observation rows exist, it returns
    ''' False and leaves _MsgError empty.
    ''' </summary>
    Private Function Carga_Observaciones_Reimpresion(pTabla As String) As Boolean

        Dim Cons As TQuery
        Dim Consultas As TQuery
        Dim ConsultasC As TQuery

        ' Clearing _MsgError first lets the caller tell an empty result (False with no message)
        ' from a failed query (False with a message).
        _MsgError = ""
        Try

            'Observaciones Normales
            Cons = New TQuery(_Transaccion.Conexion)
            'Observaciones Custom
            Consultas = New TQuery(_Transaccion.Conexion)
            ConsultasC = New TQuery(_Transaccion.Conexion)

            Cons.Selected(New TField("A", "Emp_Id"))
            Cons.Selected(New TField("A", "TipoDoc_id"))
            Cons.Selected(New TField("A", "Suc_Id"))
            Cons.Selected(New TField("A", "Caja_Id"))
            Cons.Selected(New TField("A", "Factura_Id"))
            Cons.Selected(New TField("A", "Observ_Id"))
            Cons.Selected(New TField("A", "FacObs_Valor"))
            Cons.Selected(New TField("B", "Observ_Nombre"))
            Cons.Selected(New TField("B", "Observ_Tipo"))
            Cons.Selected(New TField("B", "Observ_Imprime")) 'Si imprime el nombre de la observacion o no
            ' These three constant empty columns reserve space in each result row. The loop below
            ' can then write the custom option name and the column list into them.
            Cons.Selected(New TValue("", "Observ_Custom_Nombre"))
            Cons.Selected(New TValue("", "Texto_RFT"))
            Cons.Selected(New TValue("", "NombreColumna"))

            Cons.From(New TFrom(pTabla, "A", True))
            Cons.From(New TFrom("Factura_observacion", "B", True))

            Cons.Where(New TField("A", "Emp_Id"), Comp.Igual, New TValue(_Cols.Emp_Id))
            Cons.Where(New TField("A", "TipoDoc_id"), Comp.Igual, New TValue(_Cols.TipoDoc_id))
            Cons.Where(New TField("A", "Suc_Id"), Comp.Igual, New TValue(_Cols.Suc_Id))
            Cons.Where(New TField("A", "Caja_Id"), Comp.Igual, New TValue(_Cols.Caja_Id))
            Cons.Where(New TField("A", "Factura_Id"), Comp.Igual, New TValue(_Cols.Factura_Id))
            ' The observation value rows are joined to the Factura_observacion catalog by
            ' Observ_Id. A value whose Observ_Id has no catalog entry is left out.
            Cons.Where(New TField("A", "Observ_Id"), Comp.Igual, New TField("B", "Observ_Id"))

            If Cons.Open Then
                If Cons.RowCount > 0 Then
                    ' The table name is set before the table is added to the Detalle DataSet.
                    ' Adding a second table with the same name throws, which ends up as a False
                    ' return.
                    Cons.Data.TableName = "Observaciones"
                    'Recorremos las observaciones en busqueda de los custom para agregar el Resultado de la consulta.
                    For Each Row As DataRow In Cons.Data.Rows
                        'Obtenemos el Item de acuerdo al tipo de observacion
                        If Row("Observ_Tipo") = "Multiple" Then
                            'Buscamos en el catalogo de opciones de observacion tipo multiple el item seleccionado para llenar el campo nombre
                            Consultas.Clear()
                            ' For Multiple observations, FacObs_Valor holds the selected option's
                            ' Observ_Custom_Id. The option's name fills Observ_Custom_Nombre. If
                            ' no option matches, both extra fields stay empty. The same TQuery is
                            ' cleared and reused for each row.
                            Consultas.Selected(New TField("A", "Observ_Custom_Nombre", "Nombre"))
                            Consultas.From(New TFrom("Factura_Observacion_Custom", "A", True))
                            Consultas.Where(New TField("A", "Emp_Id"), Comp.Igual, New TValue(Row("Emp_Id")))
                            Consultas.Where(New TField("A", "Observ_Id"), Comp.Igual, New TValue(Row("Observ_Id")))
                            Consultas.Where(New TField("A", "Observ_Custom_Id"), Comp.Igual, New TValue(Row("FacObs_Valor")))

                            If Consultas.Open Then
                                If Consultas.RowCount > 0 Then
                                    Row("Observ_Custom_Nombre") = Consultas.Data.Rows(0).Item("Nombre")

                                    'Buscamos los datos que se van a imprimir con la observacion.
                                    ConsultasC.Clear()
                                    ' The join to Factura_Observacion_Custom is made on Observ_Id
                                    ' alone, so each column is repeated once per option of that
                                    ' observation. Distinct removes the repeats.
                                    ConsultasC.Distinct = True
                                    ConsultasC.Selected(New TField("C", "Observ_Columna_Id", "Id"))
                                    ConsultasC.Selected(New TField("C", "Observ_Columna_Nombre", "Columna"))

                                    ConsultasC.From(New TFrom("Factura_Observacion_Custom", "F", True))
                                    ConsultasC.From(New TFrom("Factura_Observacion_Columna", "C", True))

                                    ConsultasC.Where(New TField("F", "Observ_Id"), Comp.Igual, New TField("C", "Observ_Id"))
                                    ConsultasC.Where(New TField("F", "Observ_Id"), Comp.Igual, New TValue(Row("Observ_Id")))

                                    If ConsultasC.Open Then
                                        If ConsultasC.RowCount > 0 Then
                                            'Recorremos las columnas para separarlas con | y las concatenamos en la columna NombreColumna
                                            'Si es Vacio le asignamos el primer registro
                                            'Si el Actual es Distinto De vacío entonces le concatenamos el caracter "|" como separador y luego el Valor Columna
                                            For Each FilaObservC As DataRow In ConsultasC.Data.Rows
                                                ' The first column is copied as it is, and each
                                                ' later column is added after a "|" separator. For
                                                ' example, columns Talla and Color give
                                                ' "Talla|Color". The order follows the rows returned
                                                ' by the query.
                                                If Row("NombreColumna") = "" Then
                                                    Row("NombreColumna") = FilaObservC("Columna")
                                                Else
                                                    'Le concatenamos el separador y el siguiente valor
                                                    Row("NombreColumna") = Row("NombreColumna") & "|" & FilaObservC("Columna")
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' A failed query is rethrown so that the shared Catch
                                        ' records its message and the whole load returns False.
                                        Throw New System.Exception(ConsultasC.MSG_Error)
                                    End If
                                End If
                            Else
                                Throw New System.Exception(Consultas.MSG_Error)
                            End If
                        End If
                    Next
                    ' The DataTable is added as a whole, with the values filled in above.
                    _RegFactura.Detalle.Tables.Add(Cons.Data)
                    Carga_Observaciones_Reimpresion = True
                Else
                    Carga_Observaciones_Reimpresion = False
                End If
            Else
                Throw New System.Exception(Cons.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Carga_Observaciones_Reimpresion = False
        End Try
    End Function

End Class
