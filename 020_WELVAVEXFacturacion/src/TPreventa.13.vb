' Loads and saves the insurer, agreement and laboratory-discount detail rows that belong to one
' preventa. Three private loaders each build a select over one detail table. They filter it by
' company, document type, branch and preventa key taken from _Cols, and hand back the result as a
' DataTable renamed Aseguradora, Convenio or Laboratorio. Two protected writers take the first row
' of the Aseguradora or Convenio table in _Data and insert it into the matching detail table,
' putting in _Preventa_Id when the row still holds -1. Every method works on the connection of
' _Transaccion, returns False on failure and stores exception text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Partial Public Class TPreventa
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Declaraciones"

#End Region

#Region "Cargar Preventa"


    ''' <summary>
    ''' Fills pDtAseguradora with the insurer detail rows of the current preventa and returns True,
    ''' or returns False when the query cannot be opened or throws. The caller's table is only
    ''' replaced on success.
    ''' </summary>
    Private Function Cargar_Aseguradora(ByRef pDtAseguradora As DataTable) As Boolean
        Try
            ' The query runs on the transaction's connection, so it sees rows written earlier in
            ' the same transaction.
            Dim Sql As New TQuery(_Transaccion.Conexion)


            ' Every column is read from alias A, the alias given to the detail table in the From
            ' clause below.
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "TipoDoc_id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Preventa_Id"))
            Sql.Selected(New TField("A", "Aseguradora_Id"))
            Sql.Selected(New TField("A", "Aseguradora_Nombre"))
            Sql.Selected(New TField("A", "Aseguradora_Imprime_Ticket"))
            Sql.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Sql.Selected(New TField("A", "Poliza_Nombre "))
            Sql.Selected(New TField("A", "Poliza_Numero "))
            Sql.Selected(New TField("A", "Poliza_Porc_Copago"))
            Sql.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Sql.Selected(New TField("A", "Afiliado_Nombre "))
            Sql.Selected(New TField("A", "Afiliado_Numero_Certificado "))
            Sql.Selected(New TField("A", "Parentesco_Id"))
            Sql.Selected(New TField("A", "Parentesco_Nombre "))
            Sql.Selected(New TField("A", "Poliza_Monto_Copago"))
            Sql.Selected(New TField("A", "Poliza_Monto_Cliente"))
            Sql.Selected(New TField("A", "Aseguradora_Monto_Descuento"))
            Sql.Selected(New TField("A", "Deducible"))
            Sql.Selected(New TField("A", "Copago_Cliente"))
            Sql.Selected(New TField("A", "Monto_Cliente"))
            Sql.Selected(New TField("A", "Numero_Reclamo_Interfaz "))
            Sql.Selected(New TField("A", "Codigo_Solicitud "))
            Sql.Selected(New TField("A", "Poliza_Tipo_Copago "))

            'From
            Sql.From(New TFrom("PV_Preventa_Detalle_Aseguradora", "A", True))

            'Where
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' The four filters are combined into one condition on the key of the preventa. The
            ' preventa id is compared with the Factura_Id value of the current record in _Cols.
            Sql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("Preventa_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' When Open returns False, nothing is returned through pDtAseguradora and _MsgError is
            ' left as it was.
            If Sql.Open Then
                ' Renaming the table to Aseguradora matches the name Insertar_Detalle_Aseguradora
                ' looks up in _Data, so the loaded table can be placed in the same set under that
                ' key.
                Sql.Data.TableName = "Aseguradora"
                pDtAseguradora = Sql.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Only the exception message is kept, and the caller must check the False return to
            ' see it.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills pDtConvenio with the agreement detail rows of the current preventa, using the same key
    ''' filter and return rules as Cargar_Aseguradora.
    ''' </summary>
    Private Function Cargar_Convenio(ByRef pDtConvenio As DataTable) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "TipoDoc_id"))
            Sql.Selected(New TField("A", "Suc_id"))
            Sql.Selected(New TField("A", "Preventa_id"))
            Sql.Selected(New TField("A", "Convenio_Id"))
            Sql.Selected(New TField("A", "Convenio_Nombre"))
            Sql.Selected(New TField("A", "Convenio_Imprime_Ticket"))
            Sql.Selected(New TField("A", "Convenio_Porc_Copago"))
            Sql.Selected(New TField("A", "Convenio_Afiliado_Id"))
            Sql.Selected(New TField("A", "Afiliado_Nombre"))
            Sql.Selected(New TField("A", "Afiliado_Numero_Carne"))
            Sql.Selected(New TField("A", "Parentesco_Id"))
            Sql.Selected(New TField("A", "Parentesco_Nombre"))
            Sql.Selected(New TField("A", "Convenio_OC_Numero"))
            Sql.Selected(New TField("A", "Convenio_OC_Monto"))
            Sql.Selected(New TField("A", "Convenio_Monto_Copago"))
            Sql.Selected(New TField("A", "Convenio_Monto_Cliente"))
            Sql.Selected(New TField("A", "Convenio_Cantidad_Cuotas"))
            Sql.Selected(New TField("A", "Convenio_Afiliado_Id_Titular"))
            Sql.Selected(New TField("A", "Afiliado_Identificacion"))

            'From
            Sql.From(New TFrom("PV_Preventa_Detalle_Convenio", "A", True))

            'Where
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("Preventa_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' On success the table is renamed Convenio, the name Insertar_Detalle_Convenio checks
            ' for in _Data.
            If Sql.Open Then
                Sql.Data.TableName = "Convenio"
                pDtConvenio = Sql.Data
                Return True
            End If
            ' A failed Open gives False without setting _MsgError.
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Insertar preventa"

    ''' <summary>
    ''' Writes the insurer data of the preventa to PV_Preventa_Detalle_Aseguradora and returns True
    ''' when there is nothing to write or the insert succeeds.
    ''' </summary>
    Protected Function Insertar_Detalle_Aseguradora() As Boolean
        Try
            Dim SqlAseguradora As New TInsert(_Transaccion.Conexion)
            ' When _Data has no Aseguradora table, or the table is empty, no insert is made and
            ' the method still returns True, so a sale without an insurer passes through.
            If _Data.Tables.Contains("Aseguradora") Then
                If _Data.Tables("Aseguradora").Rows.Count > 0 Then
                    ' Only the first row is inserted, and any further rows in the table are
                    ' ignored.
                    With _Data.Tables("Aseguradora").Rows(0)
                        SqlAseguradora.Clear()
                        SqlAseguradora.Table = "PV_Preventa_Detalle_Aseguradora"
                        SqlAseguradora.Into("Emp_Id", New TValue(.Item("Emp_Id")))
                        SqlAseguradora.Into("TipoDoc_id", New TValue(.Item("TipoDoc_id")))
                        SqlAseguradora.Into("Suc_Id", New TValue(.Item("Suc_Id")))
                        ' A key of -1 marks a preventa that has no number yet, so the number in
                        ' _Preventa_Id is used instead. For example, a row holding -1 with
                        ' _Preventa_Id at 1532 is stored under 1532, while a row holding 1200
                        ' keeps 1200.
                        If .Item("Preventa_Id") = -1 Then
                            SqlAseguradora.Into("Preventa_Id", New TValue(_Preventa_Id))
                        Else
                            SqlAseguradora.Into("Preventa_Id", New TValue(.Item("Preventa_Id")))
                        End If
                        SqlAseguradora.Into("Aseguradora_Id", New TValue(.Item("Aseguradora_Id")))
                        SqlAseguradora.Into("Aseguradora_Nombre", New TValue(.Item("Aseguradora_Nombre")))
                        SqlAseguradora.Into("Aseguradora_Imprime_Ticket", New TValue(.Item("Aseguradora_Imprime_Ticket")))
                        ' The in-memory row uses shorter column names than the table. Poliza_Id
                        ' goes to Aseguradora_Poliza_Id, Afiliado_Id to
                        ' Aseguradora_Poliza_Afiliado_Id and Afiliado_Numero to
                        ' Afiliado_Numero_Certificado, so the row must carry these source names or
                        ' the lookup throws.
                        SqlAseguradora.Into("Aseguradora_Poliza_Id", New TValue(.Item("Poliza_Id")))
                        SqlAseguradora.Into("Poliza_Nombre", New TValue(.Item("Poliza_Nombre")))
                        SqlAseguradora.Into("Poliza_Numero", New TValue(.Item("Poliza_Numero")))
                        SqlAseguradora.Into("Poliza_Porc_Copago", New TValue(.Item("Poliza_Porc_Copago")))
                        SqlAseguradora.Into("Aseguradora_Poliza_Afiliado_Id", New TValue(.Item("Afiliado_Id")))
                        SqlAseguradora.Into("Afiliado_Nombre", New TValue(.Item("Afiliado_Nombre")))
                        SqlAseguradora.Into("Afiliado_Numero_Certificado", New TValue(.Item("Afiliado_Numero")))
                        SqlAseguradora.Into("Parentesco_Id", New TValue(.Item("Parentesco_Id")))
                        SqlAseguradora.Into("Parentesco_Nombre", New TValue(.Item("Parentesco_Nombre")))
                        SqlAseguradora.Into("Poliza_Monto_Copago", New TValue(.Item("Poliza_Monto_Copago")))
                        SqlAseguradora.Into("Poliza_Monto_Cliente", New TValue(.Item("Poliza_Monto_Cliente")))
                        SqlAseguradora.Into("Aseguradora_Monto_Descuento", New TValue(.Item("Aseguradora_Monto_Descuento")))
                        SqlAseguradora.Into("Deducible", New TValue(.Item("Deducible")))
                        SqlAseguradora.Into("Copago_Cliente", New TValue(.Item("Copago_Cliente")))
                        SqlAseguradora.Into("Monto_Cliente", New TValue(.Item("Monto_Cliente")))
                        SqlAseguradora.Into("Numero_Reclamo_Interfaz", New TValue(.Item("Numero_Reclamo_Interfaz")))
                        SqlAseguradora.Into("Codigo_Solicitud", New TValue(.Item("Codigo_Solicitud")))
                        SqlAseguradora.Into("Poliza_Tipo_Copago", New TValue(.Item("Poliza_Tipo_Copago")))
                        ' When the insert fails, the library's error and the generated SQL text
                        ' are both kept in _MsgError to show which statement was rejected.
                        If Not SqlAseguradora.Execute Then
                            _MsgError = "Aseguradora " & SqlAseguradora.MSG_Error & " " & SqlAseguradora.SQL
                            Return False
                        End If
                    End With
                End If
            End If
            Return True
        Catch ex As Exception
            ' Exceptions, such as a missing column in the row, are reported with the Aseguradora
            ' prefix and give False.
            _MsgError = "Aseguradora " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the agreement data of the preventa to PV_Preventa_Detalle_Convenio, following the
    ''' same rules as Insertar_Detalle_Aseguradora: no table or no rows means True with no insert.
    ''' </summary>
    Protected Function Insertar_Detalle_Convenio() As Boolean

        Try
            Dim SqlConvenio As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Convenio") Then
                If _Data.Tables("Convenio").Rows.Count > 0 Then
                    With _Data.Tables("Encabezado").Rows(0)

                        ' The inner With on the Convenio row is the one the Item calls below refer
                        ' to, and only its first row is written.
                        With _Data.Tables("Convenio").Rows(0)
                            SqlConvenio.Clear()
                            SqlConvenio.Table = "PV_Preventa_Detalle_Convenio"
                            SqlConvenio.Into("Emp_Id", New TValue(.Item("Emp_Id")))
                            SqlConvenio.Into("TipoDoc_id", New TValue(.Item("TipoDoc_id")))
                            SqlConvenio.Into("Suc_Id", New TValue(.Item("Suc_Id")))
                            ' A key of -1 is replaced by _Preventa_Id, so a new preventa's
                            ' agreement row is stored under the number the preventa received.
                            If .Item("Preventa_Id") = -1 Then
                                SqlConvenio.Into("Preventa_Id", New TValue(_Preventa_Id))
                            Else
                                SqlConvenio.Into("Preventa_Id", New TValue(.Item("Preventa_Id")))
                            End If
                            SqlConvenio.Into("Convenio_Id", New TValue(.Item("Convenio_Id")))
                            SqlConvenio.Into("Convenio_Nombre", New TValue(.Item("Convenio_Nombre")))
                            SqlConvenio.Into("Convenio_Imprime_Ticket", New TValue(.Item("Convenio_Imprime_Ticket")))
                            SqlConvenio.Into("Convenio_Porc_Copago", New TValue(.Item("Convenio_Porc_Copago")))
                            ' Source names differ from table names here as well: Afiliado_Id,
                            ' Afiliado_Numero, Cantidad_Cuotas and Afiliado_Id_Titular feed the
                            ' Convenio_ and Carne columns. The row must carry these names.
                            SqlConvenio.Into("Convenio_Afiliado_Id", New TValue(.Item("Afiliado_Id")))
                            SqlConvenio.Into("Afiliado_Nombre", New TValue(.Item("Afiliado_Nombre")))
                            SqlConvenio.Into("Afiliado_Numero_Carne", New TValue(.Item("Afiliado_Numero")))
                            SqlConvenio.Into("Parentesco_Id", New TValue(.Item("Parentesco_Id")))
                            SqlConvenio.Into("Parentesco_Nombre", New TValue(.Item("Parentesco_Nombre")))
                            SqlConvenio.Into("Convenio_OC_Numero", New TValue(.Item("Convenio_OC_Numero")))
                            SqlConvenio.Into("Convenio_OC_Monto", New TValue(.Item("Convenio_OC_Monto")))
                            SqlConvenio.Into("Convenio_Monto_Copago", New TValue(.Item("Convenio_Monto_Copago")))
                            SqlConvenio.Into("Convenio_Monto_Cliente", New TValue(.Item("Convenio_Monto_Cliente")))
                            SqlConvenio.Into("Convenio_Cantidad_Cuotas", New TValue(.Item("Cantidad_Cuotas")))
                            SqlConvenio.Into("Convenio_Afiliado_Id_Titular", New TValue(.Item("Afiliado_Id_Titular")))
                            SqlConvenio.Into("Afiliado_Identificacion", New TValue(.Item("Afiliado_Identificacion")))

                            ' On a failed insert, _MsgError gets the library message and the SQL
                            ' text, with the Preventa Convenio prefix.
                            If Not SqlConvenio.Execute Then
                                _MsgError = "Preventa Convenio " & SqlConvenio.MSG_Error & " " & SqlConvenio.SQL
                                Return False
                            End If


                        End With


                    End With
                End If
            End If
            Return True
        Catch ex As Exception
            ' Exceptions carry the shorter Convenio prefix, which tells them apart from a rejected
            ' insert.
            _MsgError = "Convenio " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills pDtDescLab with the laboratory discount rows of the current preventa, filtered by the
    ''' same four key values from _Cols.
    ''' </summary>
    Private Function Cargar_Descuentos_Laboratorio(ByRef pDtDescLab As DataTable) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "TipoDoc_id"))
            Sql.Selected(New TField("A", "Suc_id"))
            Sql.Selected(New TField("A", "Preventa_id"))
            Sql.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            Sql.Selected(New TField("A", "Laboratorio_Monto"))
            Sql.Selected(New TField("A", "Cliente_Id"))

            'From
            Sql.From(New TFrom("PV_Preventa_Detalle_Laboratorio_Descuento", "A", True))

            'Where
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("Preventa_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' On success the table is renamed Laboratorio, the name callers use to find these
            ' rows.
            If Sql.Open Then
                Sql.Data.TableName = "Laboratorio"
                pDtDescLab = Sql.Data
                Return True
            End If
            ' False here means the query could not be opened, and _MsgError is not changed in that
            ' case.
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
