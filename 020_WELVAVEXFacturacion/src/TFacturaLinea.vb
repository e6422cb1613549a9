' Loads the data an invoice line needs when an article is scanned at the point of sale, and runs
' three article-search stored procedures for a web sales agent. ListScaneo checks the article
' against the company, branch and warehouse. It copies the article's data, branch prices and costs
' into the shared _Cols record, then calls helper methods of this partial class to attach taxes,
' substitutes, discounts, promotions and other tables to _Cols.Datos. Articulo_Scaneo turns a
' loyalty card into arguments for the first ListScaneo overload. The stored-procedure methods and
' Determinar_Alertas append their result tables to _Data instead. Methods report success as a
' Boolean, and failures put their text in _MsgError, in Save_Msg, or in both.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

Partial Public Class TFacturaLinea
    Inherits TManagerTable
    ''' <summary>
    ''' The one line record that every scan writes into. It lives as long as the instance, so a
    ''' second scan overwrites it field by field. A field the second path doesn't assign keeps the
    ''' value from the earlier scan, for example Descuento_Aseguradora, which is set only when the
    ''' insurer discount is above zero.
    ''' </summary>
    Dim _Cols As New TRegFacturaLinea

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Prepares the record before any scan or caller reads or writes it through Col.
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Exposes the scanned line. Setting it replaces the record as a whole, so later scans write
    ''' into the object the caller supplied.
    ''' </summary>
    Public Property Col() As TRegFacturaLinea
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFacturaLinea)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The inherited table operations in this group only return False and touch no data. A line is
    ''' filled through ListScaneo, Determinar_Alertas and the stored-procedure queries instead.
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

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Appends the alerts table for the article to _Data rather than to _Cols.Datos. If the helper
    ''' returns Nothing, the result is False with no message set. An exception's text goes to
    ''' _MsgError only, not to Save_Msg.
    ''' </summary>
    Public Function Determinar_Alertas(pEmp_id As Integer, pSuc_id As Integer, pArt_id As String
                                       ) As Boolean

        Try
            Dim dtaDesc As DataTable = Determina_Alertas(pEmp_id, pSuc_id, pArt_id)
            If dtaDesc IsNot Nothing Then
                _Data.Tables.Add(dtaDesc)
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Full point-of-sale scan. Any failed lookup stops it early with a message in _MsgError.
    ''' Factura_Clase 2 or 3 with a positive key adds an insurer or agreement acceptance check, and
    ''' those two classes skip the laboratory discounts at the end. The optional arguments let older
    ''' callers keep the short signature.
    ''' </summary>
    Public Function ListScaneo(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, _
                               pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer, _
                               pForma_Pago_Tarjeta_Id As Integer, pCliente_Tipo As Integer, _
                               Optional pTarjeta_Id As Integer = 0, Optional pMonederoTarj_Id As String = "0", _
                               Optional pFactura_Clase As Integer = 0, Optional pFactura_Clase_Llave As Long = 0, _
                               Optional pMarca_Comercial_Id As Long = 0
                               ) As Boolean
        Try

            ' Every helper table shares the current transaction's connection, so all lookups read
            ' the same connection.
            Dim tblArticulo As New TArticulo(_Transaccion.Conexion)
            Dim tblArtBod As New TArticuloXBodega(_Transaccion.Conexion)
            Dim tblArtSuc As New TArticuloXSucursal(_Transaccion.Conexion)
            Dim tblCliente As New TCliente(_Transaccion.Conexion)
            Dim tblAseguradoraArticulo As New TAseguradoraArticulo(_Transaccion.Conexion)
            Dim tblConvenioArticulo As New TConvenioXArticulo(_Transaccion.Conexion)
            Dim tblLabXArticulo As New TDescuentoVentaLaboratorioArticulo(_Transaccion.Conexion)

            tblArticulo.Col.Emp_Id = pEmp_id
            tblArticulo.Col.Articulo_Id = pArt_id
            ' Each ListKey here loads its record into that table's Col. The later steps read those
            ' Col values, so the branch and warehouse lookups must stay in this order, after the
            ' article is found.
            If Not tblArticulo.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no existe."
                Return False
            End If

            tblArtSuc.Col.Emp_Id = pEmp_id
            tblArtSuc.Col.Suc_Id = pSuc_id
            tblArtSuc.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
            If Not tblArtSuc.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está en la sucursal de facturación."
                Return False
            End If
            ' The branch record exists but is flagged as not for sale, which rejects the scan just
            ' like a missing record.
            If Not tblArtSuc.Col.Activo_Venta Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está activo para la venta."
                Return False
            End If


            tblArtBod.Col.Emp_Id = pEmp_id
            tblArtBod.Col.Suc_Id = pSuc_id
            tblArtBod.Col.Bodega_Id = pBod_id
            tblArtBod.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
            If Not tblArtBod.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está en la bodega de facturación."
                Return False
            End If

            ' Clase 2 needs the insurer key in Factura_Clase_Llave. A key of 0 skips the
            ' acceptance check entirely. Only a positive article discount from the insurer is
            ' copied into the line.
            If pFactura_Clase = 2 And pFactura_Clase_Llave > 0 Then
                tblAseguradoraArticulo.Col.Aseguradora_Id = pFactura_Clase_Llave
                tblAseguradoraArticulo.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
                If Not tblAseguradoraArticulo.ListKey_Articulo() Then
                    _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no es aceptado por la aseguradora."
                    Return False
                Else
                    If tblAseguradoraArticulo.Col.Articulo_Descuento > 0 Then _Cols.Descuento_Aseguradora = tblAseguradoraArticulo.Col
                End If
            End If
            ' Clase 3 works the same way against the agreement table, but it only checks
            ' acceptance and copies no discount.
            If pFactura_Clase = 3 And pFactura_Clase_Llave > 0 Then
                tblConvenioArticulo.Col.Convenio_Id = pFactura_Clase_Llave
                tblConvenioArticulo.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
                If Not tblConvenioArticulo.ListKey_Articulo() Then
                    _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no es aceptado por el convenio."
                    Return False
                End If
            End If


            ' These two values are copied inside their own Try. A failure reading them leaves the
            ' previous values in _Cols and lets the scan go on.
            Try
                _Cols.Porc_Precio_Sugerido = tblArticulo.Col.Porc_Precio_Sugerido_Cliente
                _Cols.Factor_Unidades = tblArticulo.Col.Factor_Unidades
            Catch ex As Exception
            End Try
            _Cols.Art_id = tblArticulo.Col.Articulo_Id
            _Cols.Articulo_Codigo_Principal = tblArticulo.Col.Codigo_Principal
            _Cols.Nombre = tblArticulo.Col.Nombre
            _Cols.NombreCorto = tblArticulo.Col.Nombre_Corto
            _Cols.Precio_Etiqueta = tblArticulo.Col.Precio_Etiqueta
            _Cols.Precio_Maximo_Publico = tblArticulo.Col.Precio_Maximo_Publico
            _Cols.Solicita_Peso = tblArticulo.Col.Solicita_Peso
            _Cols.Solicita_Observacion = tblArticulo.Col.Solicita_Observacion
            _Cols.GrupoObs_Id = tblArticulo.Col.GrupoObs_Id
            _Cols.Venta_Bajo_Costo = tblArticulo.Col.Venta_Bajo_Costo
            _Cols.NombreCorto = tblArticulo.Col.Nombre_Corto
            _Cols.Observacion = tblArticulo.Col.Observacion
            _Cols.ParticipaEnClienteFrecuente = tblArticulo.Col.Cliente_Frecuente
            _Cols.PermisoDeVenta = tblArticulo.Col.Permiso
            _Cols.Guardar_Serie = tblArticulo.Col.Guardar_Serie
            _Cols.Tiempo_Garantia = tblArticulo.Col.Tiempo_Garantia
            _Cols.Articulo_Servicio_Externo = tblArticulo.Col.Servicio_Externo
            _Cols.Aplica_Regalia = tblArticulo.Col.Aplica_Regalia

            ' Frequent-customer points are worked out from the card id given in pTarjeta_Id. The
            ' second overload passes the client id instead.
            Determinar_Puntaje_Articulos(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, Determinar_Cliente_Frecuente(pEmp_id, pTarjeta_Id))

            _Cols.Sugerencias = tblArticulo.Col.Sugerencia

            ' Stock available for sale is existence minus committed. Existencia 10 with
            ' Comprometido 3 gives 7. Existencia 2 with Comprometido 5 gives 0 rather than -3.
            ' CInt rounds a fractional committed amount half to even, so 2.5 becomes 2.
            If tblArtBod.Col.Existencia < CInt(tblArtBod.Col.Comprometido) Then
                _Cols.Existencia = 0
            Else
                ' A negative committed amount is ignored, so Existencia 10 with Comprometido -4
                ' stays 10 instead of becoming 14.
                If CInt(tblArtBod.Col.Comprometido) < 0 Then
                    _Cols.Existencia = tblArtBod.Col.Existencia
                Else
                    _Cols.Existencia = tblArtBod.Col.Existencia - CInt(tblArtBod.Col.Comprometido)
                End If
            End If
            _Cols.Costo_Promedio = tblArtSuc.Col.Costo_Actual
            _Cols.Costo_Promedio_Dolar = tblArtSuc.Col.Costo_Actual_Dolar
            _Cols.Costo = tblArtSuc.Col.Costo_Actual
            _Cols.Ultimo_Costo = tblArtSuc.Col.Ultimo_Costo

            ' The rate starts at 1.0 and keeps that value when no non-local currency is listed or
            ' the lookup throws. Only the first listed currency's rate is used.
            Dim dblTasaCambio As Double = 1.0
            Try
                Dim tblMonCambio As New TMonedaCambio(_Transaccion.Conexion)
                Dim lstMoneda As List(Of TRegMoneda) = tblMonCambio.List_NoLocal(pEmp_id)
                If Not IsNothing(lstMoneda) Then
                    If lstMoneda.Count > 0 Then dblTasaCambio = lstMoneda(0).Moneda_Cambio
                End If
            Catch ex As Exception

            End Try

            ' Converts the local cost with the rate. A cost of 500 at a rate of 25 gives 20. A
            ' rate of 0 divides by 1 instead, so the dollar cost equals the local cost, 500.
            _Cols.Costo_Dolar = tblArtSuc.Col.Costo_Actual / IIf(dblTasaCambio = 0, 1, dblTasaCambio)
            _Cols.Tipo_Cambio = dblTasaCambio


            ' The six branch prices fill slots 0 to 5. Determina_Lista_Precios runs after them, so
            ' anything it writes to _Cols comes later than these prices.
            _Cols.Precio(0) = tblArtSuc.Col.Precio1
            _Cols.Precio(1) = tblArtSuc.Col.Precio2
            _Cols.Precio(2) = tblArtSuc.Col.Precio3
            _Cols.Precio(3) = tblArtSuc.Col.Precio4
            _Cols.Precio(4) = tblArtSuc.Col.Precio5
            _Cols.Precio(5) = tblArtSuc.Col.Precio6
            Determina_Lista_Precios(pEmp_id, pCliente_id, tblArticulo.Col.Articulo_Id)


            _Cols.Art_id_Conjunto = tblArticulo.Col.Codigo_Conjunto
            ' A non-blank set code triggers a second article lookup just for the set's name. If
            ' that lookup fails, Art_Nombre_Conjunto is simply not assigned.
            If _Cols.Art_id_Conjunto.Trim <> "" Then
                Dim tbl_ArticuloConjunto As New TArticulo(_Transaccion.Conexion)

                tbl_ArticuloConjunto.Col.Emp_Id = pEmp_id
                tbl_ArticuloConjunto.Col.Articulo_Id = _Cols.Art_id_Conjunto

                If tbl_ArticuloConjunto.ListKey Then
                    _Cols.Art_Nombre_Conjunto = tbl_ArticuloConjunto.Col.Nombre
                End If
            End If

            ' An article with a child code loads its loose-unit data and is not itself loose.
            ' Without a child code, it is loose only when it has a parent code.
            If tblArticulo.Col.Codigo_Hijo.Trim <> "" Then
                Determinar_Sueltos(pEmp_id, tblArticulo.Col.Articulo_Id)
                _Cols.EsSuelto = False
            Else
                If tblArticulo.Col.Codigo_Padre = "" Then
                    _Cols.EsSuelto = False
                Else
                    _Cols.EsSuelto = True
                End If
            End If

            _Cols.EsCompuesto = tblArticulo.Col.Compuesto

            tblCliente.Col.Emp_Id = pEmp_id
            tblCliente.Col.Cliente_Id = pCliente_id
            ' The result of the client lookup is not checked. The tax, coupon and discount calls
            ' below receive tblCliente.Col whether or not the client was found.
            tblCliente.ListKey()

            ' Datos is cleared first so tables from an earlier scan on this instance do not pile
            ' up. The order of the Add calls sets the table order in Datos: taxes, substitutes,
            ' coupons, alerts, then the optional discount tables.
            _Cols.Datos.Tables.Clear()
            _Cols.Datos.Tables.Add(Determina_Impuestos(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, tblCliente.Col))
            _Cols.Datos.Tables.Add(Determina_Sustitutos(pEmp_id, tblArticulo.Col.Articulo_Id))
            ' Coupons depend on today's weekday, taken from the machine clock when the scan runs.
            _Cols.Datos.Tables.Add(Determina_Cupones_Descuento(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, Now.Date.DayOfWeek, tblCliente.Col))
            _Cols.Datos.Tables.Add(Determina_Alertas(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id))

            ' Tiene_Precio_Lista is read after Determina_Lista_Precios has run. When it is true,
            ' general discounts are not added and Promociones is not reassigned in this call.
            If Not _Cols.Tiene_Precio_Lista Then
                Dim dtaDesc As DataTable = Determina_Descuentos(tblArtSuc.Col, tblArticulo.Col.Categoria_Id, tblArticulo.Col.Depto_Id, tblCliente.Col, _
                                                               pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, tblArticulo.Col.SubCategoria_Id, tblArticulo.Col.SubCategoria2_Id, tblArticulo.Col.SubCategoria3_Id, tblArticulo.Col.SubCategoria4_Id, _
                                                               False, pMarca_Comercial_Id)
                If dtaDesc IsNot Nothing Then _Cols.Datos.Tables.Add(dtaDesc)

                _Cols.Promociones = Determina_Promociones(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, pCantidad, pCliente_id, pCliente_Tipo)
            End If

            ' Sponsor promotions are looked up whether or not the client has a list price.
            _Cols.PromPatrocinador = Determina_Promocion_Patrocinador(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id)

            ' Bonuses use the warehouse and client as well as the article.
            Determinar_Bonificaciones(pEmp_id, pSuc_id, pBod_id, pCliente_id, tblArticulo.Col.Articulo_Id)


            _Cols.Decimales = tblArticulo.Col.Decimales
            _Cols.LimiteDesc = tblArtSuc.Col.LimiteDesc


            ' The unit of measure comes from the article's weight unit and package weight.
            Determina_Unidad_Medida(tblArticulo.Col.Emp_Id, tblArticulo.Col.Unidad_Id_Peso, tblArticulo.Col.Peso_Empaque)

            _Cols.Imagen_Principal = Determina_Imagen_Principal(pEmp_id, tblArticulo.Col.Articulo_Id)

            _Cols.Variable = tblArticulo.Col.Variable
            _Cols.Variable_Conjunto = tblArticulo.Col.Variable_Conjunto

            ' Laboratory discounts are added only outside clase 2 and 3, and only when the helper
            ' returns a table.
            If pFactura_Clase <> 2 And pFactura_Clase <> 3 Then
                Dim tblDescLab As DataTable = Determina_DescuentosLaboratorio(tblArtSuc.Col, _
                                                       Now.Date.DayOfWeek)
                If Not IsNothing(tblDescLab) Then
                    _Cols.Datos.Tables.Add(tblDescLab)
                End If
            End If


            Return True

        Catch ex As Exception
            ' Unexpected errors go through Save_Msg with the exception's source. The early
            ' validation returns above set _MsgError directly instead.
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Older scan variant. When pMostrarArtsConError is True, a failed lookup records its message
    ''' and the scan carries on with whatever the table records hold. Each later failure overwrites
    ''' _MsgError, so only the last message remains. This variant also fills the Margen slots and
    ''' the wallet percentage. It has no insurer or agreement checks, coupons, alerts, laboratory
    ''' discounts or brand filter.
    ''' </summary>
    Public Function ListScaneo(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, _
                                 pCliente_id As Integer, pCantidad As Double, pMostrarArtsConError As Boolean, _
                                 pForma_Pago_Descuento As Integer, _
                                 pForma_Pago_Tarjeta_Id As Integer, pCliente_Tipo As Integer) As Boolean
        Try

            Dim tblArticulo As New TArticulo(_Transaccion.Conexion)
            Dim tblArtBod As New TArticuloXBodega(_Transaccion.Conexion)
            Dim tblArtSuc As New TArticuloXSucursal(_Transaccion.Conexion)
            Dim tblCliente As New TCliente(_Transaccion.Conexion)


            tblArticulo.Col.Emp_Id = pEmp_id
            tblArticulo.Col.Articulo_Id = pArt_id
            If Not tblArticulo.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no existe."
                ' With pMostrarArtsConError set, a missing article does not stop the scan. The
                ' branch and warehouse lookups below then run with the article id as it stands in
                ' tblArticulo.Col.
                If Not pMostrarArtsConError Then Return False
            End If

            tblArtSuc.Col.Emp_Id = pEmp_id
            tblArtSuc.Col.Suc_Id = pSuc_id
            tblArtSuc.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
            If Not tblArtSuc.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está en la sucursal de facturación."
                If Not pMostrarArtsConError Then Return False
            End If
            If Not tblArtSuc.Col.Activo_Venta Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está activo para la venta."
                If Not pMostrarArtsConError Then Return False
            End If

            tblArtBod.Col.Emp_Id = pEmp_id
            tblArtBod.Col.Suc_Id = pSuc_id
            tblArtBod.Col.Bodega_Id = pBod_id
            tblArtBod.Col.Articulo_Id = tblArticulo.Col.Articulo_Id
            If Not tblArtBod.ListKey() Then
                _MsgError = "El artículo " & tblArticulo.Col.Articulo_Id & " no está en la bodega de facturación."
                If Not pMostrarArtsConError Then Return False
            End If

            Try
                _Cols.Porc_Precio_Sugerido = tblArticulo.Col.Porc_Precio_Sugerido_Cliente
                _Cols.Factor_Unidades = tblArticulo.Col.Factor_Unidades
            Catch ex As Exception
            End Try
            _Cols.Art_id = tblArticulo.Col.Articulo_Id
            _Cols.Articulo_Codigo_Principal = tblArticulo.Col.Codigo_Principal
            _Cols.Nombre = tblArticulo.Col.Nombre
            _Cols.Precio_Etiqueta = tblArticulo.Col.Precio_Etiqueta
            _Cols.Solicita_Peso = tblArticulo.Col.Solicita_Peso
            _Cols.Venta_Bajo_Costo = tblArticulo.Col.Venta_Bajo_Costo
            _Cols.NombreCorto = tblArticulo.Col.Nombre_Corto
            _Cols.Observacion = tblArticulo.Col.Observacion
            _Cols.ParticipaEnClienteFrecuente = tblArticulo.Col.Cliente_Frecuente
            _Cols.PermisoDeVenta = tblArticulo.Col.Permiso
            _Cols.Guardar_Serie = tblArticulo.Col.Guardar_Serie
            _Cols.Tiempo_Garantia = tblArticulo.Col.Tiempo_Garantia
            _Cols.Articulo_Servicio_Externo = tblArticulo.Col.Servicio_Externo

            ' Here the frequent-customer lookup receives the client id, not a card id.
            Determinar_Puntaje_Articulos(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, Determinar_Cliente_Frecuente(pEmp_id, pCliente_id))

            _Cols.Sugerencias = tblArticulo.Col.Sugerencia

            ' Unlike the first overload, any committed amount that does not exceed existence is
            ' subtracted as is. Existencia 10 with Comprometido -4 gives 14, and Comprometido 3
            ' gives 7.
            If tblArtBod.Col.Existencia < CInt(tblArtBod.Col.Comprometido) Then
                _Cols.Existencia = 0
            Else
                _Cols.Existencia = tblArtBod.Col.Existencia - CInt(tblArtBod.Col.Comprometido)
            End If
            _Cols.Costo_Promedio = tblArtSuc.Col.Costo_Actual
            _Cols.Costo_Promedio_Dolar = tblArtSuc.Col.Costo_Actual_Dolar
            _Cols.Costo = tblArtSuc.Col.Costo_Actual
            _Cols.Ultimo_Costo = tblArtSuc.Col.Ultimo_Costo

            ' Same rate rule as the first overload: 1.0 when no non-local currency is found or the
            ' lookup throws.
            Dim dblTasaCambio As Double = 1.0
            Try
                Dim tblMonCambio As New TMonedaCambio(_Transaccion.Conexion)
                Dim lstMoneda As List(Of TRegMoneda) = tblMonCambio.List_NoLocal(pEmp_id)
                If Not IsNothing(lstMoneda) Then
                    If lstMoneda.Count > 0 Then dblTasaCambio = lstMoneda(0).Moneda_Cambio
                End If
            Catch ex As Exception

            End Try

            _Cols.Costo_Dolar = tblArtSuc.Col.Costo_Actual / IIf(dblTasaCambio = 0, 1, dblTasaCambio)
            _Cols.Tipo_Cambio = dblTasaCambio


            _Cols.Precio(0) = tblArtSuc.Col.Precio1
            _Cols.Precio(1) = tblArtSuc.Col.Precio2
            _Cols.Precio(2) = tblArtSuc.Col.Precio3
            _Cols.Precio(3) = tblArtSuc.Col.Precio4
            _Cols.Precio(4) = tblArtSuc.Col.Precio5
            _Cols.Precio(5) = tblArtSuc.Col.Precio6

            ' Margins are copied only in this overload, in the same 0 to 5 slot order as the
            ' prices.
            _Cols.Margen(0) = tblArtSuc.Col.Margen1
            _Cols.Margen(1) = tblArtSuc.Col.Margen2
            _Cols.Margen(2) = tblArtSuc.Col.Margen3
            _Cols.Margen(3) = tblArtSuc.Col.Margen4
            _Cols.Margen(4) = tblArtSuc.Col.Margen5
            _Cols.Margen(5) = tblArtSuc.Col.Margen6

            Determina_Lista_Precios(pEmp_id, pCliente_id, tblArticulo.Col.Articulo_Id)

            _Cols.Art_id_Conjunto = tblArticulo.Col.Codigo_Conjunto
            If _Cols.Art_id_Conjunto.Trim <> "" Then
                Dim tbl_ArticuloConjunto As New TArticulo(_Transaccion.Conexion)

                tbl_ArticuloConjunto.Col.Emp_Id = pEmp_id
                tbl_ArticuloConjunto.Col.Articulo_Id = _Cols.Art_id_Conjunto

                If tbl_ArticuloConjunto.ListKey Then
                    _Cols.Art_Nombre_Conjunto = tbl_ArticuloConjunto.Col.Nombre
                End If
            End If

            ' Loose-unit data is loaded for any article with a child code. EsSuelto below depends
            ' only on the parent code, so an article with both codes ends up loose here.
            If tblArticulo.Col.Codigo_Hijo.Trim <> "" Then Determinar_Sueltos(pEmp_id, tblArticulo.Col.Articulo_Id)

            If tblArticulo.Col.Codigo_Padre <> "" Then
                _Cols.EsSuelto = True
            Else
                _Cols.EsSuelto = False
            End If

            tblCliente.Col.Emp_Id = pEmp_id
            tblCliente.Col.Cliente_Id = pCliente_id
            tblCliente.ListKey()

            ' Only taxes and substitutes go in before the optional discount table. Coupons and
            ' alerts are not part of this variant.
            _Cols.Datos.Tables.Clear()
            _Cols.Datos.Tables.Add(Determina_Impuestos(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, tblCliente.Col))
            _Cols.Datos.Tables.Add(Determina_Sustitutos(pEmp_id, tblArticulo.Col.Articulo_Id))

            If Not _Cols.Tiene_Precio_Lista Then
                ' Brand filter is fixed at 0 in this overload.
                Dim dtaDesc As DataTable = Determina_Descuentos(tblArtSuc.Col, tblArticulo.Col.Categoria_Id, tblArticulo.Col.Depto_Id, tblCliente.Col, _
                                                               pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, tblArticulo.Col.SubCategoria_Id, tblArticulo.Col.SubCategoria2_Id, tblArticulo.Col.SubCategoria3_Id, tblArticulo.Col.SubCategoria4_Id, _
                                                               False, 0)
                If dtaDesc IsNot Nothing Then _Cols.Datos.Tables.Add(dtaDesc)

                _Cols.Promociones = Determina_Promociones(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, pCantidad, pCliente_id, pCliente_Tipo)
            End If


            _Cols.PromPatrocinador = Determina_Promocion_Patrocinador(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id)

            ' The wallet percentage is looked up from the article and its full category chain,
            ' with a fixed "0" as the last argument.
            Determinar_Porc_Monedero(pEmp_id, pSuc_id, tblArticulo.Col.Articulo_Id, _
                                     tblArticulo.Col.Categoria_Id, tblArticulo.Col.SubCategoria_Id, tblArticulo.Col.SubCategoria2_Id, tblArticulo.Col.SubCategoria3_Id, tblArticulo.Col.SubCategoria4_Id, "0")

            Determinar_Bonificaciones(pEmp_id, pSuc_id, pBod_id, pCliente_id, tblArticulo.Col.Articulo_Id)


            _Cols.Decimales = tblArticulo.Col.Decimales
            _Cols.LimiteDesc = tblArtSuc.Col.LimiteDesc


            Determina_Unidad_Medida(tblArticulo.Col.Emp_Id, tblArticulo.Col.Unidad_Id_Peso, tblArticulo.Col.Peso_Empaque)


            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Arguments reach the stored procedure by position in this order: company, branch, warehouse,
    ''' client, article text, category. The client comes before the article even though the
    ''' signature lists them the other way.
    ''' </summary>
    Public Function ListKey_AgenteWeb(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt As String, pCliente_id As Integer, pCategoria_Id As Integer) As Boolean

        Try
            Dim tblSP_BuscarArticulos As New TStoreProcedure(_Transaccion.Conexion)
            tblSP_BuscarArticulos.SpName = "INV_Prefactura_BuscarArticulos"
            tblSP_BuscarArticulos.ResultData = True
            tblSP_BuscarArticulos.Param(New TValue(pEmp_id))
            tblSP_BuscarArticulos.Param(New TValue(pSuc_id))
            tblSP_BuscarArticulos.Param(New TValue(pBod_id))
            tblSP_BuscarArticulos.Param(New TValue(pCliente_id))
            tblSP_BuscarArticulos.Param(New TValue(pArt))
            tblSP_BuscarArticulos.Param(New TValue(pCategoria_Id))

            ' On success the procedure's table is appended to _Data. Repeated calls keep adding
            ' tables, because nothing here clears _Data.
            If tblSP_BuscarArticulos.Execute Then
                _Data.Tables.Add(tblSP_BuscarArticulos.Data)
                Return True
            End If

            ' A failed Execute is logged under this method's name, and the same text is kept in
            ' _MsgError.
            Save_Msg(Me, tblSP_BuscarArticulos.MSG_Error, "ListKey_AgenteWeb")
            _MsgError = tblSP_BuscarArticulos.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same search without a category. Arguments again reach the procedure positionally as company,
    ''' branch, warehouse, client, article.
    ''' </summary>
    Public Function ListKey_Sugeridos_AgenteWeb(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt As String, pCliente_id As Integer) As Boolean

        Try
            Dim tblSP_BuscarArticulos As New TStoreProcedure(_Transaccion.Conexion)
            tblSP_BuscarArticulos.SpName = "INV_Prefactura_BuscarArticulos_Sugeridos"
            tblSP_BuscarArticulos.ResultData = True
            tblSP_BuscarArticulos.Param(New TValue(pEmp_id))
            tblSP_BuscarArticulos.Param(New TValue(pSuc_id))
            tblSP_BuscarArticulos.Param(New TValue(pBod_id))
            tblSP_BuscarArticulos.Param(New TValue(pCliente_id))
            tblSP_BuscarArticulos.Param(New TValue(pArt))

            If tblSP_BuscarArticulos.Execute Then
                _Data.Tables.Add(tblSP_BuscarArticulos.Data)
                Return True
            End If

            Save_Msg(Me, tblSP_BuscarArticulos.MSG_Error, "ListKey_Sugeridos_AgenteWeb")
            _MsgError = tblSP_BuscarArticulos.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The procedure takes the client before the user and the warehouse last, which differs from
    ''' the signature order. Swapping any two would send the wrong values.
    ''' </summary>
    Public Function ListKey_AgenteWebArticulosTemporales(pEmp_id As Integer, pSuc_id As Integer, pUsuario_id As Integer, pCliente_id As Integer, pBod_id As Integer) As Boolean

        Try
            Dim tblSP_BuscarArticulosTemporales As New TStoreProcedure(_Transaccion.Conexion)
            tblSP_BuscarArticulosTemporales.SpName = "INV_Prefactura_web_articulos_temporales"
            tblSP_BuscarArticulosTemporales.ResultData = True
            tblSP_BuscarArticulosTemporales.Param(New TValue(pEmp_id))
            tblSP_BuscarArticulosTemporales.Param(New TValue(pSuc_id))
            tblSP_BuscarArticulosTemporales.Param(New TValue(pCliente_id))
            tblSP_BuscarArticulosTemporales.Param(New TValue(pUsuario_id))
            tblSP_BuscarArticulosTemporales.Param(New TValue(pBod_id))

            If tblSP_BuscarArticulosTemporales.Execute Then
                _Data.Tables.Add(tblSP_BuscarArticulosTemporales.Data)
                Return True
            End If

            Save_Msg(Me, tblSP_BuscarArticulosTemporales.MSG_Error, "ListKey_AgenteWebArticulosTemporales")
            _MsgError = tblSP_BuscarArticulosTemporales.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#Region " Codigo Binario "


#End Region

    ''' <summary>
    ''' The scan of an ordinary sale (ListScaneo) for a client who shows a loyalty card: a points
    ''' card (TTipo_Tarjeta.PUNTOS) with a numeric number prices the frequent-customer points;
    ''' any card number goes on as the wallet card. pConexion, pUrl_Lealtad and pFacturaTipo are
    ''' the caller's context and change nothing here.
    ''' </summary>
    Public Function Articulo_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pUrl_Lealtad As String,
                                    pArt_id As String, pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer,
                                    pForma_Pago_Tarjeta_Id As Integer, pTipo_Tarjeta_Lealtad As Integer, pTarjeta_Lealtad As String,
                                    pFactura_Clase As Integer, pFactura_Clase_Llave As Long, pFacturaTipo As Integer) As Boolean
        ' Stays 0, which means no points card, unless the checks below find a numeric points card.
        Dim mTarjeta_Id As Integer = 0
        ' A numeric card "1234" becomes 1234. IsNumeric also accepts "12.7", which CInt rounds to
        ' 13. A numeric string beyond Integer range makes CInt throw, and nothing in this method
        ' catches it.
        If pTipo_Tarjeta_Lealtad = TTipo_Tarjeta.PUNTOS AndAlso IsNumeric(pTarjeta_Lealtad) Then mTarjeta_Id = CInt(pTarjeta_Lealtad)
        ' The client type is always passed as 0 and the brand filter is left at its default of 0.
        ' The full card string goes on unchanged even when it is not numeric.
        Return ListScaneo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, 0,
                          mTarjeta_Id, pTarjeta_Lealtad, pFactura_Clase, pFactura_Clase_Llave)
    End Function

End Class
