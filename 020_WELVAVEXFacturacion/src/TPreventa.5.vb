' Fills the in-memory column set of TPreventa from the first row of the first table in _Data,
' resetting the set first so that no value from an earlier load is left behind. Null-guarded
' columns get fixed defaults, while every other column is copied as it comes from the row.
' GetNext_Identity answers a constant instead of looking at any data.
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient

Partial Public Class TPreventa
    Inherits TManagerTable

#Region "Metodos Generador"

#Region "Registros"

    ''' <summary>
    ''' Needs at least one row in _Data.Tables(0); with an empty table, Rows(0) throws before any
    ''' field is set.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim r_Reg As DataRow
        _Cols.Initialize()
        With _Data.Tables(0)
            r_Reg = .Rows(0)
            _Cols.Emp_Id = r_Reg("Emp_Id")
            _Cols.TipoDoc_id = r_Reg("TipoDoc_id")
            _Cols.Suc_Id = r_Reg("Suc_Id")
            _Cols.Preventa_Id = r_Reg("Preventa_Id")
            _Cols.Tipo_Id = r_Reg("Tipo_Id")
            _Cols.SubDoc_id = r_Reg("SubDoc_id")
            _Cols.Bodega_Id = r_Reg("Bodega_Id")
            _Cols.Cliente_Id = r_Reg("Cliente_Id")
            _Cols.Afiliado_Id = r_Reg("Afiliado_Id")
            _Cols.Usuario_Id = r_Reg("Usuario_Id")
            _Cols.Vendedor_Id = r_Reg("Vendedor_Id")
            _Cols.Preventa_Fecha = r_Reg("Preventa_Fecha")
            ' Amount columns carry a Preventa_ prefix in the row but are stored on _Cols under the
            ' shorter names.
            _Cols.Articulos = r_Reg("Preventa_Articulos")
            _Cols.Cliente = r_Reg("Preventa_Cliente")
            _Cols.Costo = r_Reg("Preventa_Costo")
            _Cols.Exento = r_Reg("Preventa_Exento")
            _Cols.Exento_Bruto = r_Reg("Preventa_Exento_Bruto")
            _Cols.Gravado = r_Reg("Preventa_Gravado")
            _Cols.Gravado_Bruto = r_Reg("Preventa_Gravado_Bruto")
            _Cols.Subtotal = r_Reg("Preventa_Subtotal")
            _Cols.Descuento = r_Reg("Preventa_Descuento")
            _Cols.Descuento_Exento = r_Reg("Preventa_Descuento_Exento")
            _Cols.Descuento_Gravado = r_Reg("Preventa_Descuento_Gravado")
            _Cols.Gasto = r_Reg("Preventa_Gasto")
            _Cols.Impuesto = r_Reg("Preventa_Impuesto")
            _Cols.Servicio = r_Reg("Preventa_Servicio")
            _Cols.Total = r_Reg("Preventa_Total")
            _Cols.Porc_Desc_Global = r_Reg("Preventa_Porc_Desc_Global")
            _Cols.Operacion_id = r_Reg("Operacion_id")
            _Cols.Cierre_id = r_Reg("Cierre_id")
            _Cols.Caja_Id = r_Reg("Caja_Id")
            _Cols.Factura_Id = r_Reg("Factura_Id")
            _Cols.Factura_Fecha = r_Reg("Factura_Fecha")
            _Cols.Estado = r_Reg("Estado")
            ' Es_Proforma is True only when Preventa_Tipo is non-null and equals 1, so a null
            ' gives False and so does a value of 2.
            _Cols.Es_Proforma = If(Not IsDBNull(r_Reg("Preventa_Tipo")), IIf(r_Reg("Preventa_Tipo") = 1, True, False), False)
            ' The exoneration fields accept nulls: text falls back to an empty string, the date to
            ' 1/1/1900 and the percentage to 0.
            _Cols.Preventa_Exonera_Tipo = IIf(Not IsDBNull(r_Reg("Preventa_Exonera_Tipo")), r_Reg("Preventa_Exonera_Tipo"), "")
            _Cols.Preventa_Exonera_NumDoc = IIf(Not IsDBNull(r_Reg("Preventa_Exonera_NumDoc")), r_Reg("Preventa_Exonera_NumDoc"), "")
            _Cols.Preventa_Exonera_Nombre = IIf(Not IsDBNull(r_Reg("Preventa_Exonera_Nombre")), r_Reg("Preventa_Exonera_Nombre"), "")
            _Cols.Preventa_Exonera_Fecha = IIf(Not IsDBNull(r_Reg("Preventa_Exonera_Fecha")), r_Reg("Preventa_Exonera_Fecha"), #1/1/1900#)
            _Cols.Preventa_Exonera_Porcentaje = IIf(Not IsDBNull(r_Reg("Preventa_Exonera_Porcentaje")), r_Reg("Preventa_Exonera_Porcentaje"), 0)
            ' Like the columns above, the retention and perception amounts have no null guard and
            ' are assigned straight from the row.
            _Cols.Monto_Retencion = r_Reg("Preventa_Monto_Retencion")
            _Cols.Monto_Percepcion = r_Reg("Preventa_Monto_Percepcion")
        End With
        r_Reg = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Returns 1 on every call, whatever rows have been loaded.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region

End Class
