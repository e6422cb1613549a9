' Loads the invoice being returned into _RegFactura by copying the first row of the first table in
' _Data, column by column, after resetting the record with Initialize. Most columns map straight
' to a property, though several property names differ from their column names. The only computed
' field is SubDoc_Tipo_Consecutivo, which depends on the company's Formato_Pais parameter and on
' whether the invoice has an electronic folio. A few columns are read inside Try blocks so that a
' failed read falls back to a default instead of aborting the load.
Partial Public Class TDevolucion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    '31/10/2016
    Private Sub Record_Load_Factura()
        Dim Registro As DataRow

        ' Resetting first means any property not assigned below keeps its initialized value rather
        ' than data left from a previously loaded invoice.
        _RegFactura.Initialize()

        ' Requires _Data to hold at least one table with at least one row, because Rows(0) throws
        ' when the table is empty. Any rows after the first are ignored.
        Registro = _Data.Tables(0).Rows(0)
        _RegFactura.Emp_Id = Registro("Emp_Id")
        _RegFactura.Suc_Id = Registro("Suc_Id")
        _RegFactura.Caja_Id = Registro("Caja_Id")
        _RegFactura.Factura_Id = Registro("Factura_Id")
        ' Cleared instead of read from the row, so the loaded record carries no return reference
        ' of its own.
        _RegFactura.Factura_Devolucion = ""
        _RegFactura.Tipo_Id = Registro("Tipo_Id")
        _RegFactura.SubDoc_id = Registro("SubDoc_id")
        _RegFactura.Bodega_Id = Registro("Bodega_Id")
        _RegFactura.Cliente_Id = Registro("Cliente_Id")
        _RegFactura.Cliente = Registro("Factura_Cliente")
        _RegFactura.Afiliado_Id = Registro("Afiliado_Id")
        _RegFactura.Operacion_id = Registro("Operacion_id")
        _RegFactura.Cierre_id = Registro("Cierre_id")
        _RegFactura.Usuario_Id = Registro("Usuario_Id")
        _RegFactura.Usuario = Registro("Factura_Usuario")
        _RegFactura.Vendedor_Id = Registro("Vendedor_Id")
        _RegFactura.Vendedor = Registro("Factura_Vendedor")
        _RegFactura.Fecha = Registro("Factura_Fecha")
        _RegFactura.Articulos = Registro("Factura_Articulos")
        _RegFactura.Puntos = Registro("Factura_Puntos")
        _RegFactura.Costo = Registro("Factura_Costo")
        _RegFactura.Exento = Registro("Factura_Exento")
        _RegFactura.Exento_Bruto = Registro("Factura_Exento_Bruto")
        _RegFactura.Gravado = Registro("Factura_Gravado")
        _RegFactura.Gravado_Bruto = Registro("Factura_Gravado_Bruto")
        _RegFactura.Subtotal = Registro("Factura_Subtotal")
        _RegFactura.Descuento = Registro("Factura_Descuento")
        _RegFactura.Descuento_Exento = Registro("Factura_Descuento_Exento")
        _RegFactura.Descuento_Gravado = Registro("Factura_Descuento_Gravado")
        _RegFactura.Impuesto = Registro("Factura_Impuesto")
        _RegFactura.Servicio = Registro("Factura_Servicios")
        _RegFactura.Total_Sin_Redondeo = Registro("Factura_Total_Sin_Redondeo")
        _RegFactura.Redondeo = Registro("Factura_Redondeo")
        _RegFactura.Total = Registro("Factura_Total")
        _RegFactura.Saldo = Registro("Factura_Saldo")
        _RegFactura.Porc_Desc_Global = Registro("Factura_Porc_Desc_Global")
        _RegFactura.AcumMonedero = Registro("Factura_AcumMonedero")
        _RegFactura.MonederoTarj_id = Registro("MonederoTarj_id")
        _RegFactura.OnLine = Registro("Factura_OnLine")
        _RegFactura.FP_Efectivo = Registro("Factura_FP_Efectivo")
        _RegFactura.FP_Tarjeta = Registro("Factura_FP_Tarjeta")
        _RegFactura.FP_Cheque = Registro("Factura_FP_Cheque")
        _RegFactura.FP_Monedero = Registro("Factura_FP_Monedero")
        _RegFactura.FP_NotaCredito = Registro("Factura_FP_NotaCredito")
        _RegFactura.FP_Cupon = Registro("Factura_FP_Cupon")

        _RegFactura.CF_Tarjeta_Id = Registro("CF_Tarjeta_Id")

        _RegFactura.Redondeo = Registro("Factura_Redondeo")
        _RegFactura.Nota_Encabezado = Registro("Factura_Nota_Encabezado")
        _RegFactura.Nota_Pie = Registro("Factura_Nota_Pie")
        _RegFactura.Factura_Devolucion_Efectivo = Registro("Factura_Devolucion_Efectivo")   '22/08/2014 
        _RegFactura.Unidad_Simbolo = Registro("Factura_Unidad_Simbolo")  '22/08/2014 
        _RegFactura.Factura_Numero = Registro("Factura_Numero")    '25/10/2014
        _RegFactura.Serie_id = Registro("Serie_id")  '30/10/2014
        ' The Resolucion_* columns feed the shorter Resol_* properties.
        _RegFactura.Resol_id = Registro("Resolucion_id")    '30/10/2014
        _RegFactura.Resol_Fecha = Registro("Resolucion_Fecha")    '30/10/2014
        _RegFactura.Resol_Doc_Inicio = Registro("Resolucion_Doc_Inicio")    '30/10/2014
        _RegFactura.Resol_Doc_Final = Registro("Resolucion_Doc_Final")    '30/10/2014
        _RegFactura.Resol_Tipo_Comprobante = Registro("Resolucion_Tipo_Comprobante_FE")
        _RegFactura.Identificacion_Id = Registro("Identificacion_Id")    '03/11/2014
        _RegFactura.Identificacion_Nombre = Registro("Identificacion_Nombre")    '03/11/2014
        _RegFactura.Identificacion_Direccion = Registro("Identificacion_Direccion")    '03/11/2014
        _RegFactura.Numero_CAI = Registro("Factura_Numero_CAI")    '03/11/2014

        '2019/07/20
        _RegFactura.Marca_Comercial_Id = Registro("Marca_Comercial_Id")
        ' Reads the same Identificacion_Id column as Identificacion_Id, and is read again inside
        ' the Try block further down.
        _RegFactura.Identificacion_FE_Id = Registro("Identificacion_Id")
        _RegFactura.Factura_Clave_Numerica = Registro("Factura_Clave_Numerica")
        ' This is a provisional value. The Formato_Pais branch below always assigns the final one.
        _RegFactura.SubDoc_Tipo_Consecutivo = Registro("SubDoc_Tipo_Consecutivo")
        _RegFactura.Factura_Folio_Electronico = Registro("Factura_Folio_Electronico")

        _RegFactura.Factura_Correo = Registro("Factura_Correo")
        _RegFactura.Exonera_Registro_Tipo = Registro("Factura_Exonera_Tipo")
        _RegFactura.Exonera_NumDoc = Registro("Factura_Exonera_NumDoc")
        _RegFactura.Exonera_Nombre = Registro("Factura_Exonera_Nombre")
        _RegFactura.Exonera_Registro_Porc = Registro("Factura_Exonera_Porcentaje")
        _RegFactura.Exonera_Registro_Fecha = Registro("Factura_Exonera_Fecha")

        ' The lookup runs on the current transaction's connection and uses Emp_Id, so it must come
        ' after Emp_Id has been loaded above.
        Dim _Parametros As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
        Dim _Formato_Pais As String
        _Formato_Pais = _Parametros.ParametroValor(_RegFactura.Emp_Id, "Formato_Pais")

        ' The parameter is a String compared with a number, so it is converted numerically: a
        ' value of "0" takes this branch, and any other number takes the Else.
        If _Formato_Pais = 0 Then 'Si es costa rica
            ' With an empty electronic folio the consecutive type is forced to "CO". For example,
            ' a row with folio "" and SubDoc_Tipo_Consecutivo "FE" ends up with "CO".
            If Registro("Factura_Folio_Electronico") = "" Then
                _RegFactura.SubDoc_Tipo_Consecutivo = "CO"
            Else
                _RegFactura.SubDoc_Tipo_Consecutivo = Registro("SubDoc_Tipo_Consecutivo")
            End If
        Else
            _RegFactura.SubDoc_Tipo_Consecutivo = Registro("SubDoc_Tipo_Consecutivo")
        End If

        _RegFactura.Factura_Num_Contingencia = Registro("Factura_Num_Contingencia")
        _RegFactura.Factura_Num_Acceso = Registro("Factura_Numero_Acceso")
        _RegFactura.Factura_Autorizacion_DTE = Registro("Factura_Autorizacion_DTE")

        Try
            ' If reading this column throws, for example because the column is absent from the
            ' result set, Factura_Clase falls back to 0.
            _RegFactura.Factura_Clase = Registro("Factura_Clase")
        Catch ex As Exception
            _RegFactura.Factura_Clase = 0
        End Try

        Try
            ' On failure the value becomes an empty string instead of an exception that would stop
            ' the load.
            _RegFactura.Identificacion_FE_Id = Registro("Identificacion_Id")
        Catch ex As Exception
            _RegFactura.Identificacion_FE_Id = ""
        End Try

        Try
            ' The handler is empty, so on failure Factura_Correo keeps whatever value it held
            ' before this statement.
            _RegFactura.Factura_Correo = Registro("Factura_Correo")
        Catch ex As Exception

        End Try
        _RegFactura.Identificacion_Correo = Registro("Identificacion_Correo")

        ' The identification type comes from the Formato_id_Identificacion column.
        _RegFactura.Tipo_Identificacion = Registro("Formato_id_Identificacion")

        ' Retention and perception values are read unguarded, so these columns must exist in the
        ' row.
        _RegFactura.Porc_Retencion = Registro("Factura_Porc_Retencion")
        _RegFactura.Monto_Retencion = Registro("Factura_Monto_Retencion")

        _RegFactura.Porc_Percepcion = Registro("Factura_Porc_Percepcion")
        _RegFactura.Monto_Percepcion = Registro("Factura_Monto_Percepcion")

        ' This releases only the local reference. The row itself stays in _Data.
        Registro = Nothing
    End Sub

End Class
