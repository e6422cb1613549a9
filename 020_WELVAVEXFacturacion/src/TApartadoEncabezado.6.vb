' Part of TApartadoEncabezado, a TManagerTable subclass that works with the header of an apartado
' and its observations. Record_Load copies the first row of the first table in _Data into _Cols.
' Cargar_Observaciones reads Apartado_Detalle_Observacion rows that match the five key columns
' held in _Cols. Insertar_Encabezado writes the "Encabezado" row into Apartado_Encabezado and then
' adds a row to Ticket_Cola_Acumulados, all over _Transaccion.Conexion. Failures are reported by
' returning False with the text in _MsgError, not by throwing, so callers must check the result
' and then read _MsgError.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.MENSAJES.TMensajes

Partial Public Class TApartadoEncabezado
    Inherits TManagerTable
#Region "Observaciones"
    ''' <summary>
    ''' Returns True and hands back the query's DataTable only when Qry.Open succeeds. If the open
    ''' fails, it returns False and leaves pDtObservaciones as the caller passed it. If an exception
    ''' is thrown, it also returns False and stores the message in _MsgError.
    ''' </summary>
    Private Function Cargar_Observaciones(ByVal pBuscar_Histo As Boolean, ByRef pDtObservaciones As DataTable) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("Emp_Id"))
            Qry.Selected(New TField("TipoDoc_Id"))
            Qry.Selected(New TField("Suc_Id"))
            Qry.Selected(New TField("Caja_Id"))
            Qry.Selected(New TField("Factura_Id"))
            Qry.Selected(New TField("Observ_Id"))
            Qry.Selected(New TField("FacObs_Valor"))
            Qry.Selected(New TField("FacObs_Fec_Actualizacion"))
            Qry.Selected(New TField("GrupoObs_Id"))
            Qry.Selected(New TField("Observ_Custom_Id"))
            Qry.Selected(New TField("FacObs_Nombre"))
            Qry.From(New TFrom("Apartado_Detalle_Observacion", True))

            ' The filter uses all five key columns, so only observations of this one apartado come
            ' back. The values are read from _Cols, so the keys must already be loaded, for
            ' example by Record_Load.
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Qry.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Qry.Open Then
                ' Naming the table lets a caller find it by name once it is placed in a DataSet.
                Qry.Data.TableName = "Observaciones"
                pDtObservaciones = Qry.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Insertar_Apartado"
    ''' <summary>
    ''' Needs at least one row in _Data.Tables(0), or Rows(0) throws. TipoDoc_id is forced to
    ''' TTipoDoc.Apartado whatever the row holds.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs before the assignments, so any field not set below keeps whatever
        ' Initialize leaves in it.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.TipoDoc_id = TTipoDoc.Apartado
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Factura_Id = .Item("Factura_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' IIf evaluates both branches before choosing one. A DBNull date becomes
            ' CDate(Nothing), which is Date's default value of 1 January of year 1.
            _Cols.Fecha = CDate(IIf(Not IsDBNull(.Item("Apdo_Fecha")), .Item("Apdo_Fecha"), Nothing))
            _Cols.Vencimiento = CDate(IIf(Not IsDBNull(.Item("Apdo_Vencimiento")), .Item("Apdo_Vencimiento"), Nothing))
            _Cols.Estado = CStr(IIf(Not IsDBNull(.Item("Apdo_Estado")), .Item("Apdo_Estado"), ""))
            ' Null amounts load as 0, so a missing total reads the same as a zero total.
            _Cols.Total = CDbl(IIf(Not IsDBNull(.Item("Apdo_Total")), .Item("Apdo_Total"), 0))
            _Cols.Saldo = CDbl(IIf(Not IsDBNull(.Item("Apdo_Saldo")), .Item("Apdo_Saldo"), 0))
            _Cols.Cancelado = CDbl(IIf(Not IsDBNull(.Item("Apdo_Cancelado")), .Item("Apdo_Cancelado"), 0))

            _Cols.Usuario_id = .Item("Usuario_Id")
            _Cols.Vendedor_id = .Item("Vendedor_Id")    'id empleado que lo vendió
        End With

    End Sub

    ''' <summary>
    ''' Always returns the constant 1. The apartado number inserted below comes from the row's
    ''' Factura_Id column instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


    ''' <summary>
    ''' Reads row 0 of the "Encabezado" table. Any column read with .Item that is missing throws and
    ''' lands in the outer Catch, except the two optional groups wrapped in their own Try. The two
    ''' Execute calls run in order on the same connection. If the second one fails, the first insert
    ''' has already run.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Try
            Dim Fac As New TInsert(_Transaccion.Conexion)

            With _Data.Tables("Encabezado").Rows(0)
                ' Only these five key values are cached in _Cols. Every other column goes straight
                ' from the row into the insert.
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.TipoDoc_id = .Item("TipoDoc_id")        'APARTADO
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Caja_Id = .Item("Caja_Id")
                _Cols.Fecha = .Item("Fecha")

                Fac.Table = "Apartado_Encabezado"

                Fac.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Fac.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                Fac.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                Fac.Into("Caja_Id", New TValue(_Cols.Caja_Id))
                Fac.Into("Factura_Id", New TValue(.Item("Factura_Id")))          'En este campo se almacena el número del apartado
                Fac.Into("Tipo_Id", New TValue(.Item("Tipo_Id")))            'TIPO DE LA VENTA
                Fac.Into("SubDoc_id", New TValue(.Item("SubDoc_id")))
                Fac.Into("Bodega_Id", New TValue(.Item("Bodega_Id")))        'BODEGA DE LA VENTA

                Fac.Into("Cliente_Id", New TValue(.Item("Cliente_Id")))
                ' Row columns without a prefix map to table columns with a Factura_ prefix. For
                ' example, the row's "Cliente" is written to Factura_Cliente.
                Fac.Into("Factura_Cliente", New TValue(.Item("Cliente")))
                Fac.Into("Operacion_id", New TValue(.Item("Operacion_id")))
                Fac.Into("Cierre_id", New TValue(.Item("Cierre_id")))

                Fac.Into("Usuario_Id", New TValue(.Item("Usuario_Id")))        'USUARIO QUE GENERA LA VENTA
                Fac.Into("Factura_Usuario", New TValue(.Item("Usuario")))


                '////////////////////////vendedores y puntos 
                Fac.Into("Vendedor_Id", New TValue(.Item("Vendedor_Id")))        'Id DEL VENDEDOR
                Fac.Into("Factura_Vendedor", New TValue(.Item("Vendedor")))
                '//////////////////////////////

                Fac.Into("Factura_Fecha", New TValue(_Cols.Fecha))

                Fac.Into("Factura_Articulos", New TValue(.Item("Articulos")))
                Fac.Into("Factura_Puntos", New TValue(.Item("Puntos")))
                Fac.Into("Factura_Costo", New TValue(.Item("Costo")))
                Fac.Into("Factura_Costo_Dolar", New TValue(.Item("Costo_Dolar")))
                Fac.Into("Factura_Exento", New TValue(.Item("Exento")))
                Fac.Into("Factura_Exento_Bruto", New TValue(.Item("Exento_Bruto")))
                Fac.Into("Factura_Gravado", New TValue(.Item("Gravado")))
                Fac.Into("Factura_Gravado_Bruto", New TValue(.Item("Gravado_Bruto")))
                Fac.Into("Factura_Subtotal", New TValue(.Item("Subtotal")))
                Fac.Into("Factura_Descuento", New TValue(.Item("Descuento")))

                ' These discount columns are optional. If the row has neither, the first .Item
                ' throws and the empty Catch skips both. If it has only Descuento_Gravado, only
                ' that one is added.
                Try
                    Fac.Into("Factura_Descuento_Gravado", New TValue(.Item("Descuento_Gravado")))
                    Fac.Into("Factura_Descuento_Exento", New TValue(.Item("Descuento_Exento")))
                Catch ex As Exception
                End Try

                Fac.Into("Factura_Impuesto", New TValue(.Item("Impuesto")))
                Fac.Into("Factura_Gasto", New TValue(.Item("Gasto")))
                Fac.Into("Factura_Total_Sin_Redondeo", New TValue(.Item("Total_Sin_Redondeo")))
                Fac.Into("Factura_Total", New TValue(.Item("Total")))
                Fac.Into("Factura_Saldo", New TValue(.Item("Saldo")))
                Fac.Into("Factura_Porc_Desc_Global", New TValue(.Item("Porcentaje_Descuento_Global")))
                Fac.Into("Factura_AcumMonedero", New TValue(.Item("AcumMonedero")))
                Fac.Into("MonederoTarj_id", New TValue(.Item("MonederoTarj_id")))
                Fac.Into("Factura_OnLine", New TValue(.Item("OnLine")))
                Fac.Into("Factura_FP_Efectivo", New TValue(.Item("FP_Efectivo")))
                Fac.Into("Factura_FP_Tarjeta", New TValue(.Item("FP_Tarjeta")))
                Fac.Into("Factura_FP_Cheque", New TValue(.Item("FP_Cheque")))
                Fac.Into("Factura_FP_Monedero", New TValue(.Item("FP_Monedero")))
                Fac.Into("Factura_FP_NotaCredito", New TValue(.Item("FP_NotaCredito")))
                Fac.Into("Factura_FP_Cupon", New TValue(.Item("FP_Cupon")))
                Fac.Into("Factura_FP_Puntos", New TValue(.Item("FP_Puntos")))
                Fac.Into("Factura_Origen", New TValue(.Item("Factura_Origen")))
                ' Factura_Cedi is always False and PreFactura_id is always 0 for an apartado;
                ' neither is taken from the row.
                Fac.Into("Factura_Cedi", New TValue(False))
                Fac.Into("PreFactura_id", New TValue(0))  'Preventa Origen
                Fac.Into("CF_Tarjeta_Id", New TValue(.Item("CF_Tarjeta_Id")))
                ' The notes follow the same optional pattern: if Nota_Encabezado is missing,
                ' neither note is added.
                Try
                    Fac.Into("Factura_Nota_Encabezado", New TValue(.Item("Nota_Encabezado")))
                    Fac.Into("Factura_Nota_Pie", New TValue(.Item("Nota_Pie")))

                Catch ex As Exception
                End Try

                Fac.Into("Factura_Unidad_Simbolo", New TValue(.Item("Unidad_Simbolo")))

                Fac.Into("Factura_Numero", New TValue(.Item("Factura_Numero")))
                Fac.Into("Serie_id", New TValue(.Item("Serie_id")))
                Fac.Into("Resolucion_id", New TValue(.Item("Resolucion_id")))
                Fac.Into("Resolucion_Fecha", New TValue(.Item("Resolucion_Fecha")))
                Fac.Into("Resolucion_Doc_Inicio", New TValue(.Item("Resolucion_Doc_Inicio")))
                Fac.Into("Resolucion_Doc_Final", New TValue(.Item("Resolucion_Doc_Final")))
                Fac.Into("Resolucion_Tipo_Comprobante_FE", New TValue(.Item("Resolucion_Tipo_Comprobante_FE")))

                Fac.Into("Identificacion_Id", New TValue(.Item("Identificacion_Id")))
                Fac.Into("Identificacion_Nombre", New TValue(.Item("Identificacion_Nombre")))
                Fac.Into("Identificacion_Direccion", New TValue(.Item("Identificacion_Direccion")))

                Fac.Into("Factura_Estado", New TValue(.Item("Estado")))
                Fac.Into("Factura_Descuento_FP", New TValue(.Item("Descuento_FP")))
                Fac.Into("Factura_Descuento_Tarjeta_FP", New TValue(.Item("Descuento_Tarjeta_FP")))
                Fac.Into("Resolucion_Fec_Vencimiento", New TValue(.Item("Resolucion_Fec_Vencimiento")))
                Fac.Into("Marca_Comercial_Id", New TValue(.Item("Marca_Comercial_Id")))

                ' The failure message is "Encabezado " followed by the error and the generated SQL
                ' text, which helps show which value was rejected.
                If Not Fac.Execute Then
                    _MsgError = "Encabezado " & Fac.MSG_Error & Fac.SQL
                    Return False
                End If
                '/////////////////////////29_MAY_2018////////////////////
                Fac.Clear()

                ' After Clear, the same TInsert object is reused to build a second statement
                ' against another table.
                Fac.Table = "Ticket_Cola_Acumulados"

                ' The key values are read from the row again rather than from _Cols. Factura_Id
                ' here holds the same apartado number as the header.
                Fac.Into("Emp_Id", New TValue(.Item("Emp_Id")))
                Fac.Into("Suc_Id", New TValue(.Item("Suc_Id")))
                Fac.Into("Caja_Id", New TValue(.Item("Caja_Id")))
                Fac.Into("Factura_Id", New TValue(.Item("Factura_Id")))            'En este campo se almacena el número del apartado
                Fac.Into("Factura_Tipo", New TValue(.Item("Tipo_Id")))            'TIPO DE LA VENTA
                Fac.Into("Cierre_Id", New TValue(.Item("Cierre_Id")))

                ' Each new apartado enters Ticket_Cola_Acumulados with Factura_Aplicada set to
                ' False and the same Factura_Fecha as the header.
                Fac.Into("Factura_Aplicada", New TValue(False))
                Fac.Into("Factura_Fecha", New TValue(_Cols.Fecha))

                If Not Fac.Execute Then
                    ' Unlike a header failure, this message has no "Encabezado" prefix and no SQL
                    ' text.
                    _MsgError = Fac.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            ' Any exception ends here, including a required column missing from the Encabezado
            ' row, so the caller only sees False and this message.
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function
#End Region
End Class
