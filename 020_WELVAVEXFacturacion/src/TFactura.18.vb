' Part of TFactura, a table manager built on TManagerTable, supplying two overrides: one that
' turns a loaded invoice row into the typed fields of _Cols, and one that reports the next
' identity value. Record_Load reads the first row of the first table already held in _Data and
' copies each column into _Cols by column name. It also derives a due date and picks the
' consecutive type from a company parameter. That parameter is read through the connection of the
' current _Transaccion, so both _Data and _Transaccion must be set before it runs.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable





#Region "Sobrecarga de Metodos Especiales"

    ''' <summary> Actualiza los datos del Objeto a partir del primer registro de la tabla Facturas</summary>
    ''' <remarks>Este proceso se llama solamente al invocar al método Buscar de la clase madre.</remarks>
    Protected Overrides Sub Record_Load()
        ' Runs before any assignment, so the fields filled inside empty Try blocks below keep the
        ' value they hold after Initialize when their column cannot be read.
        _Cols.Initialize()
        ' Only row 0 of table 0 is used, so the caller must guarantee at least one row. Every
        ' unguarded read names a column that must exist in that table, or DataRow.Item throws and
        ' the load stops part way.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.TipoDoc_id = .Item("TipoDoc_id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Factura_Id = .Item("Factura_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            _Cols.SubDoc_id = .Item("SubDoc_id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' Several property names differ from their column names, so the string here is what
            ' binds to the database; renaming a column means editing the string, not the property.
            _Cols.Cliente = .Item("Factura_Cliente")
            _Cols.Cliente_Telefono = .Item("Factura_Cliente_Telefono")
            _Cols.Cliente_Direccion = .Item("Factura_Cliente_Direccion")
            _Cols.Cliente_Cedula = .Item("Factura_Cliente_Cedula")
            _Cols.Cliente_Plazo = .Item("Factura_Cliente_Plazo")
            _Cols.Cliente_Precio = .Item("Factura_Cliente_Precio")
            _Cols.Cliente_DUI = .Item("Factura_Cliente_DUI")
            ' The due date is the invoice date plus the client's term in days. For example, a term
            ' of 30 gives a date 30 days after Factura_Fecha, and a term of 0 makes it equal to
            ' Factura_Fecha. The call is late-bound on the Object returned by Item.
            _Cols.Fecha_Vence = .Item("Factura_Fecha").AddDays(.Item("Factura_Cliente_Plazo"))

            _Cols.Afiliado_Id = .Item("Afiliado_Id")
            _Cols.Afiliado_Nombre = .Item("Factura_Afiliado")
            _Cols.Afiliado_CodigoInterno = .Item("Factura_Afiliado_CodigoInterno")
            _Cols.Afiliado_Parentesco = .Item("Factura_Afiliado_Parentesco")

            _Cols.Operacion_id = .Item("Operacion_id")
            _Cols.Cierre_id = .Item("Cierre_id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Usuario = .Item("Factura_Usuario")
            _Cols.Vendedor_Id = .Item("Vendedor_Id")
            _Cols.Vendedor = .Item("Factura_Vendedor")
            _Cols.Fecha = .Item("Factura_Fecha")
            _Cols.Articulos = .Item("Factura_Articulos")
            _Cols.Puntos = .Item("Factura_Puntos")
            _Cols.Costo = .Item("Factura_Costo")
            _Cols.Exento = .Item("Factura_Exento")
            _Cols.Exento_Bruto = .Item("Factura_Exento_Bruto")
            _Cols.Gravado = .Item("Factura_Gravado")
            _Cols.Gravado_Bruto = .Item("Factura_Gravado_Bruto")
            _Cols.Subtotal = .Item("Factura_Subtotal")
            _Cols.Descuento = .Item("Factura_Descuento")
            _Cols.Descuento_Exento = .Item("Factura_Descuento_Exento")
            _Cols.Descuento_Gravado = .Item("Factura_Descuento_Gravado")
            _Cols.Impuesto = .Item("Factura_Impuesto")
            _Cols.Gasto = .Item("Factura_Gasto")
            _Cols.Total_Sin_Redondeo = .Item("Factura_Total_Sin_Redondeo")
            _Cols.Redondeo = .Item("Factura_Redondeo")
            _Cols.Servicio = .Item("Factura_Servicios")
            _Cols.Total = .Item("Factura_Total")
            _Cols.Saldo = .Item("Factura_Saldo")
            _Cols.Porc_Desc_Global = .Item("Factura_Porc_Desc_Global")
            _Cols.AcumMonedero = .Item("Factura_AcumMonedero")
            _Cols.MonederoTarj_id = .Item("MonederoTarj_id")
            _Cols.OnLine = .Item("Factura_OnLine")
            _Cols.FP_Efectivo = .Item("Factura_FP_Efectivo")
            _Cols.FP_Tarjeta = .Item("Factura_FP_Tarjeta")
            _Cols.FP_Cheque = .Item("Factura_FP_Cheque")
            _Cols.FP_Monedero = .Item("Factura_FP_Monedero")
            _Cols.FP_CoPago = .Item("Factura_FP_CoPago")
            _Cols.FP_NotaCredito = .Item("Factura_FP_NotaCredito")
            _Cols.FP_Cupon = .Item("Factura_FP_Cupon")
            _Cols.FP_Puntos = .Item("Factura_FP_Puntos")
            _Cols.PreFactura_id = .Item("PreFactura_id")
            _Cols.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
            _Cols.Factura_Origen = .Item("Factura_Origen")
            _Cols.Nota_Encabezado = .Item("Factura_Nota_Encabezado")
            _Cols.Nota_Pie = .Item("Factura_Nota_Pie")
            _Cols.Factura_Cambio_Efectivo = .Item("Factura_Cambio_Efectivo")
            _Cols.Unidad_Simbolo = .Item("Factura_Unidad_Simbolo")
            _Cols.Factura_Clase = .Item("Factura_Clase")
            _Cols.Factura_Numero = .Item("Factura_Numero")
            _Cols.Serie_id = .Item("Serie_id")
            _Cols.Resol_id = .Item("Resolucion_id")
            _Cols.Resol_Fecha = .Item("Resolucion_Fecha")
            _Cols.Resol_Doc_Inicio = .Item("Resolucion_Doc_Inicio")
            _Cols.Resol_Doc_Final = .Item("Resolucion_Doc_Final")
            _Cols.Resol_Tipo_Comprobante = .Item("Resolucion_Tipo_Comprobante_FE")
            _Cols.Identificacion_Id = .Item("Identificacion_Id")
            _Cols.Identificacion_Nombre = .Item("Identificacion_Nombre")
            _Cols.Identificacion_Direccion = .Item("Identificacion_Direccion")
            _Cols.Factura_Estado = .Item("Factura_Estado")
            _Cols.Numero_CAI = .Item("Factura_Numero_CAI")
            _Cols.Resol_Fec_Vencimiento = .Item("Resolucion_Fec_Vencimiento")
            _Cols.Marca_Comercial_Id = .Item("Marca_Comercial_Id")
            _Cols.Exonera_NumDoc = .Item("Factura_Exonera_NumDoc")
            _Cols.Exonera_Nombre = .Item("Factura_Exonera_Nombre")
            _Cols.Exonera_Registro_Doc = .Item("Factura_Exonera_Registro_Doc")
            _Cols.Exonera_Registro_Tipo = .Item("Factura_Exonera_Tipo")
            _Cols.Exonera_Registro_Fecha = .Item("Factura_Exonera_Fecha")
            _Cols.Exonera_Registro_Porc = .Item("Factura_Exonera_Porcentaje")
            _Cols.Guidd = .Item("Guid")
            _Cols.Factura_Clave_Numerica = .Item("Factura_Clave_Numerica")
            ' Provisional value: the block below assigns SubDoc_Tipo_Consecutivo again in every
            ' branch.
            _Cols.SubDoc_Tipo_Consecutivo = .Item("SubDoc_Tipo_Consecutivo")
            _Cols.Factura_Folio_Electronico = .Item("Factura_Folio_Electronico")
            _Cols.Factura_Cambio_Efectivo = .Item("Factura_Cambio_Efectivo")
            Dim oParam As TParametrosEmpresa
            Dim cValor As String

            ' The company parameter is read through the same connection the current transaction
            ' holds.
            oParam = New TParametrosEmpresa(Me._Transaccion.Conexion)
            cValor = oParam.ParametroValor(_Cols.Emp_Id, "Formato_Pais")
            ' cValor is a String compared with a number, so VB converts it to a number first; a
            ' value that cannot be read as a number throws here.
            If cValor = 0 Then
                ' With Formato_Pais equal to 0, a row without an electronic folio gets "CO", while
                ' a row with a folio keeps its stored type. Any other Formato_Pais always keeps
                ' the stored type.
                If .Item("Factura_Folio_Electronico") = "" Then
                    _Cols.SubDoc_Tipo_Consecutivo = "CO"
                Else
                    _Cols.SubDoc_Tipo_Consecutivo = .Item("SubDoc_Tipo_Consecutivo")
                End If
            Else
                _Cols.SubDoc_Tipo_Consecutivo = .Item("SubDoc_Tipo_Consecutivo")
            End If
            _Cols.Factura_Num_Contingencia = .Item("Factura_Num_Contingencia")
            _Cols.Factura_Num_Acceso = .Item("Factura_Numero_Acceso")
            _Cols.Factura_Autorizacion_DTE = .Item("Factura_Autorizacion_DTE")
            Try
                ' If reading the column fails, the class falls back to 0 instead of stopping the
                ' load.
                _Cols.Factura_Clase = .Item("Factura_Clase")
            Catch ex As Exception
                _Cols.Factura_Clase = 0
            End Try
            Try
                ' Reads the same column as Identificacion_Id. If the read fails, it falls back to
                ' an empty string instead of stopping the load.
                _Cols.Identificacion_FE_Id = .Item("Identificacion_Id")
            Catch ex As Exception
                _Cols.Identificacion_FE_Id = ""
            End Try
            Try
                ' Errors are swallowed, so a query without Factura_Correo still loads and the
                ' property keeps its post-Initialize value.
                _Cols.Factura_Correo = .Item("Factura_Correo")
            Catch ex As Exception
            End Try
            Try
                ' Same tolerance as the mail field: a missing Formato_id_Identificacion column
                ' leaves Tipo_Identificacion untouched.
                _Cols.Tipo_Identificacion = .Item("Formato_id_Identificacion")
            Catch ex As Exception
            End Try

            ' Unlike the guarded reads above, the retention, perception, level and contact columns
            ' below are read directly, so the query must return them.
            _Cols.Porc_Retencion = .Item("Factura_Porc_Retencion")
            _Cols.Monto_Retencion = .Item("Factura_Monto_Retencion")
            _Cols.Porc_Percepcion = .Item("Factura_Porc_Percepcion")
            _Cols.Monto_Percepcion = .Item("Factura_Monto_Percepcion")
            _Cols.Nivel1_Id = .Item("Nivel1_Id")
            _Cols.Nivel2_Id = .Item("Nivel2_Id")
            _Cols.Identificacion_Correo_CC = .Item("Identificacion_Correo_CC")
            _Cols.Actividad_Economica = .Item("Actividad_Economica")
            _Cols.Identificacion_Correo = .Item("Identificacion_Correo")
            ' Replaces the value taken earlier from Factura_Cliente_Telefono, so the final phone
            ' comes from the Cliente_Telefono column.
            _Cols.Cliente_Telefono = .Item("Cliente_Telefono")
            _Cols.Cliente_Registro = .Item("Cliente_Registro")
        End With
    End Sub

#End Region


#Region "Metodos de Reception de Eventos"

    Protected Overrides Function GetNext_Identity() As Long
        ' Returns the constant 1 without any lookup, so every caller of this override gets the
        ' same value.
        Return 1
    End Function

#End Region

End Class
