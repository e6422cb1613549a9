' Imports a batch of article rows from the "DtArticulos" table of the shared DataSet into the
' catalog, one TArticulo insert per row, and optionally a child article sold loose whose cost and
' prices are divided by a box factor. Insert first resolves the company's default weight and
' volume units into fields, then calls Insertar_Articulo per row, which validates, fills the
' single reused _Articulo.Col and inserts it. Each failure sets _MsgError and then calls
' Agregar_Error, which copies that message into an "Errores" table added to the same DataSet. Row
' status is written back as 1 for success or 2 for failure.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TFichaArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Private _Articulo As TArticulo
    Private _Unidad_Id_Peso As Integer
    Private _Unidad_Id_Volumen As Integer

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' The article manager is built on the base class's transaction connection, so every insert
        ' below goes through that connection; it is created once and its Col is overwritten for
        ' each row.
        _Articulo = New TArticulo(_Transaccion.Conexion)
    End Sub
    ''' <summary>
    ''' Returns True whenever the loop finishes, even if some rows failed; callers must read
    ''' Articulo_Estado and the "Errores" table for per-row results. An empty DtArticulos makes
    ''' Rows(0) throw, which is caught and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Reset so units left over from an earlier call are not reused when the lookup finds
            ' none.
            _Unidad_Id_Peso = 0
            _Unidad_Id_Volumen = 0

            ' Units are resolved once from the first row's Emp_Id and applied to every row.
            If Determina_Unidad_Medida(CInt(_Data.Tables("DtArticulos").Rows(0).Item("Emp_Id"))) = False Then
                Throw New Exception(_MsgError)
            End If

            Dim pDr As DataRow = Nothing
            For Each pDr In _Data.Tables("DtArticulos").Rows
                If Insertar_Articulo(pDr) Then
                    pDr.Item("Articulo_Estado") = 1
                Else
                    pDr.Item("Articulo_Estado") = 2
                End If
            Next

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Insert is supported; the remaining overrides return False, zero or do nothing.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Private Function Insertar_Articulo_Hijo(pCodigo_Hijo As String, pFactor As Integer) As Boolean
        Try
            ' Relies on _Articulo.Col still holding the parent that Insertar_Articulo just
            ' inserted; the parent code must be saved into Codigo_Padre before Articulo_Id is
            ' overwritten with the child code.
            _Articulo.Col.Codigo_Padre = _Articulo.Col.Articulo_Id
            _Articulo.Col.Articulo_Id = pCodigo_Hijo
            ' A child code already in the database is rejected, so a parent can be stored even
            ' though its row ends up with status 2.
            If _Articulo.ArticuloEnBD = True Then
                _MsgError = "Ya existe un artículo con el código " & _Articulo.Col.Articulo_Id
                Agregar_Error(_Articulo.Col.Articulo_Id)
                Return False
            End If
            ' Rejects zero and negative factors, which also keeps the divisions below from
            ' dividing by zero.
            If pFactor > 0 = False Then
                _MsgError = "El factor de menudeo debe ser mayor que uno."
                Agregar_Error(_Articulo.Col.Articulo_Id)
                Return False
            End If

            With _Articulo.Col
                .Codigo_Hijo = ""
                .Factor_Unitario = pFactor
                .Observacion = "Artículo Hijo generado mediante Ficha Básica"

                ' Cost and prices scale to one unit of the box, e.g. factor 12 turns Precio1 120
                ' into 10. Margen_Simp is not recomputed, yet stays correct because price and cost
                ' are divided by the same factor.
                .Costo_Actual = .Costo_Actual / pFactor
                .Ultimo_costo = .Ultimo_costo / pFactor
                .Precio1 = .Precio1 / pFactor
                .Precio2 = .Precio2 / pFactor
                .Precio3 = .Precio3 / pFactor
                .Precio4 = .Precio4 / pFactor
                .Precio5 = .Precio5 / pFactor
                .Precio6 = .Precio6 / pFactor

                .Precio_Simp1 = .Precio_Simp1 / pFactor
                .Precio_Simp2 = .Precio_Simp2 / pFactor
                .Precio_Simp3 = .Precio_Simp3 / pFactor
                .Precio_Simp4 = .Precio_Simp4 / pFactor
                .Precio_Simp5 = .Precio_Simp5 / pFactor
                .Precio_Simp6 = .Precio_Simp6 / pFactor
                .Prov_Parte = ""
            End With

            If _Articulo.InsertarHijo = True Then
                Return True
            Else
                _MsgError = _Articulo.MSG_Error
                Agregar_Error(_Articulo.Col.Articulo_Id)
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if the article, and its child when one is requested, are both inserted;
    ''' every False path records an error row first.
    ''' </summary>
    Private Function Insertar_Articulo(pDr As DataRow) As Boolean
        Try
            _Articulo.Col.Emp_Id = CInt(pDr.Item("Emp_Id"))
            _Articulo.Col.Articulo_Id = CStr(pDr.Item("Articulo_Id"))

            ' The empty check runs on the value already copied into Col, so a blank code never
            ' reaches the database lookup.
            If _Articulo.Col.Articulo_Id = "" Then
                _MsgError = "El código es un campo requerido, no puede ser vacío"
                Agregar_Error(CStr(pDr.Item("Articulo_Id")))
                Return False
            End If
            ' ListKey returning True means the code already exists for this company, so the row is
            ' refused as a duplicate.
            If _Articulo.ListKey Then
                _MsgError = "Ya existe un árticulo con el código " & _Articulo.Col.Articulo_Id
                Agregar_Error(CStr(pDr.Item("Articulo_Id")))
                Return False
            End If

            Dim pParam As TRegParamEmpresa = Nothing
            ' Company parameters are reloaded for every row because each row carries its own
            ' Emp_Id.
            Dim pPe As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            If pPe.Load(CInt(pDr.Item("Emp_Id"))) Then
                pParam = pPe.Param
            End If
            If pParam Is Nothing Then
                _MsgError = "No fue posible cargar los parámetros de la empresa " & pDr.Item("Emp_Id").ToString
                Agregar_Error(CStr(pDr.Item("Articulo_Id")))
                Return False
            End If

            ' When the company allows only one tax, any tax list other than "N/A" that is three or
            ' more characters long is rejected; a two-character value passes.
            If pParam.Permite_Multiples_Impuestos = False Then
                If pDr.Item("Articulo_Lista_Impuestos").ToString <> "N/A" Then
                    If pDr.Item("Articulo_Lista_Impuestos").ToString.Length >= 3 Then
                        _MsgError = "Artículo posee más de un impuesto asociado "
                        Agregar_Error(CStr(pDr.Item("Articulo_Id")))
                        Return False
                    End If
                End If
            End If

            With _Articulo.Col
                .Emp_Id = CInt(pDr.Item("Emp_Id")) '1
                .Articulo_Id = CStr(pDr.Item("Articulo_Id"))   '2
                .Casa_Id = CInt(pDr.Item("Casa_Id"))           '3
                .Categoria_Id = CInt(pDr.Item("Categoria_Id")) '4
                .SubCategoria_Id = CInt(pDr.Item("SubCategoria_Id")) '5
                .SubCategoria2_Id = CInt(pDr.Item("SubCategoria2_Id")) '6
                .SubCategoria3_Id = CInt(pDr.Item("SubCategoria3_Id")) '7
                .SubCategoria4_Id = CInt(pDr.Item("SubCategoria4_Id")) '8
                .Depto_Id = CInt(pDr.Item("Depto_Id")) '9
                .Marca_Id = CInt(pDr.Item("Marca_Id")) '10
                ' Fields with a trailing number are set in a fixed order; constants here are
                ' defaults for every imported article, and only the fields read from pDr vary by
                ' row.
                .Nauca_Id = "1" '11
                .Unidad_Id = 1 '12
                .Nombre = CStr(pDr.Item("Articulo_Nombre")) '13
                .Nombre_Corto = "" '14
                .Codigo_Conjunto = "" '15
                .Codigo_Interno = CStr(pDr.Item("Articulo_Codigo_Interno")) '16
                .Codigo_Hijo = "" '17
                .Codigo_Padre = "" '18
                .Custom1 = "" '19
                .Custom2 = "" '20
                .Custom3 = "" '21
                .Custom4 = "" '22
                .Custom5 = "" '23
                .Factor_Unitario = 1 '24
                .Observacion = "Artículo generado mediante Ficha Básica" '25
                .Puntaje = 0 '26
                .ABC = "C" '27
                .ABC_Auto = CBool(pDr.Item("Articulo_ABC_Automatico")) '28
                .Rotacion_Dias = True '29
                .Rotacion_Maximo = 1 '30
                .Rotacion_Minimo = 1 '31
                .Costo_Actual = CDbl(pDr.Item("Articulo_Costo_Actual")) '32
                ' Rejecting a cost of zero or less before the margins are computed keeps the
                ' Margen_Simp divisions below from dividing by zero or producing negative margins.
                If .Costo_Actual <= 0 Then
                    _MsgError = "El Costo no puede ser menor o igual a cero"
                    Agregar_Error(.Articulo_Id)
                    Return False
                End If
                .Margen1 = CDbl(pDr.Item("Articulo_Margen1")) '33
                .Margen2 = CDbl(pDr.Item("Articulo_Margen2")) '34
                .Margen3 = CDbl(pDr.Item("Articulo_Margen3")) '35
                .Margen4 = CDbl(pDr.Item("Articulo_Margen4")) '36
                .Margen5 = CDbl(pDr.Item("Articulo_Margen5")) '37
                .Margen6 = CDbl(pDr.Item("Articulo_Margen6")) '38
                .Precio1 = CDbl(pDr.Item("Articulo_Precio1")) '39
                .Precio2 = CDbl(pDr.Item("Articulo_Precio2")) '40
                .Precio3 = CDbl(pDr.Item("Articulo_Precio3")) '41
                .Precio4 = CDbl(pDr.Item("Articulo_Precio4")) '42
                .Precio5 = CDbl(pDr.Item("Articulo_Precio5")) '43
                .Precio6 = CDbl(pDr.Item("Articulo_Precio6")) '44
                .Precio_Ext1 = CDbl(pDr.Item("Articulo_Precio_Ext1")) '45
                .Precio_Ext2 = CDbl(pDr.Item("Articulo_Precio_Ext2")) '46
                .Precio_Ext3 = CDbl(pDr.Item("Articulo_Precio_Ext3")) '47
                .Precio_Ext4 = CDbl(pDr.Item("Articulo_Precio_Ext4")) '48
                .Precio_Ext5 = CDbl(pDr.Item("Articulo_Precio_Ext5")) '49
                .Precio_Ext6 = CDbl(pDr.Item("Articulo_Precio_Ext6")) '50
                ' Margin over cost of the tax-inclusive price, in percent: Precio1 100 with tax 13
                ' and cost 80 gives 113 / 80 = 1.4125, minus 1, times 100 = 41.25.
                .Margen_Simp1 = ((((.Precio1 + (.Precio1 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '51
                .Margen_Simp2 = ((((.Precio2 + (.Precio2 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '52
                .Margen_Simp3 = ((((.Precio3 + (.Precio3 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '53
                .Margen_Simp4 = ((((.Precio4 + (.Precio4 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '54
                .Margen_Simp5 = ((((.Precio5 + (.Precio5 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '55
                .Margen_Simp6 = ((((.Precio6 + (.Precio6 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) / .Costo_Actual) - 1) * 100) '56
                ' Tax-inclusive price: Precio1 100 with tax 13 gives 113, the same figure used in
                ' the margin above.
                .Precio_Simp1 = (.Precio1 + (.Precio1 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '57
                .Precio_Simp2 = (.Precio2 + (.Precio2 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '58
                .Precio_Simp3 = (.Precio3 + (.Precio3 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '59
                .Precio_Simp4 = (.Precio4 + (.Precio4 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '60
                .Precio_Simp5 = (.Precio5 + (.Precio5 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '61
                .Precio_Simp6 = (.Precio6 + (.Precio6 * (pDr.Item("Articulo_Porc_Impuesto") / 100))) '62
                .Cliente_Frecuente = False '63
                .Compuesto = CBool(pDr.Item("Articulo_Compuesto")) '64
                .Precio_Compuesto = 0 '65
                .Activo = True '66
                .Permiso = CBool(pDr.Item("Articulo_Permiso_Facturar")) '67
                .Precio_Etiqueta = False '68
                .Solicita_Peso = False '69
                .Venta_Bajo_Costo = False '70
                .Precio_Fijo = CInt(pDr.Item("Articulo_Precio_Fijo")) '71
                ' Update date, validity start, validity end and last-cost date all take the same
                ' moment of the import.
                .Fec_Actualizacion = Now '72
                .Vigencia_Inicio = Now '73
                .Vigencia_Fin = Now '74
                .Datos_Garantia = False '75
                .Tiempo_Garantia = 0 '76
                ' Last cost starts equal to the current cost read from the row.
                .Ultimo_costo = CDbl(pDr.Item("Articulo_Costo_Actual")) '77
                .Fecha_Act_UC = Now '78
                .Sugerencia = "" '79
                .Cantidad_Minima = 1 '80
                .Costo_Actual_Dolar = 0.0 '81
                .Ultimo_Costo_Dolar = 0.0 '82
                .Tipo_Cambio = 0.0 '83
                .Aplicar_Todas_Sucursales = CBool(pDr.Item("Articulo_Activar_Sucursales")) '84
                .Paga_Impuestos = CBool(pDr.Item("Articulo_Paga_Impuestos")) '85
                .Prov_Id = CInt(pDr.Item("Prov_Id")) '86
                .Prov_Parte = CStr(pDr.Item("Prov_Parte")) '87
                .Corporativo = CBool(pDr.Item("Articulo_Corporativo"))
                .Lista_Impuestos = CStr(pDr.Item("Articulo_Lista_Impuestos"))
                .LimiteDesc = CDbl(pDr.Item("Articulo_Limite_Desc"))
                ' Units come from Determina_Unidad_Medida run in Insert and stay 0 when no unit
                ' was found.
                .Unidad_Id_Peso = _Unidad_Id_Peso
                .Unidad_Id_Volumen = _Unidad_Id_Volumen
                .Activo_Venta = True
                .Visibilidad = "CB"
                .TipoArticulo_Id = 1
            End With

            If _Articulo.Insert() = True Then
                ' A non-empty loose-article code makes the row's result depend on the child
                ' insert, which divides by Articulo_Factor_Caja.
                If pDr.Item("Articulo_Suelto_Id") <> "" Then
                    Return Insertar_Articulo_Hijo(CStr(pDr.Item("Articulo_Suelto_Id")), CInt(pDr.Item("Articulo_Factor_Caja")))
                Else
                    Return True
                End If
            Else
                _MsgError = _Articulo.MSG_Error
                Agregar_Error(CStr(pDr.Item("Articulo_Id")))
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The exception path also records an error row, so every failed row has an entry in
            ' "Errores".
            Agregar_Error(pDr.Item("Articulo_Id").ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the "Errores" table (Articulo_Id, Error) on first use and appends the current
    ''' _MsgError, so callers must set the message before calling.
    ''' </summary>
    Private Sub Agregar_Error(pArticulo_Id As String)
        If IsNothing(_Data.Tables("Errores")) Then
            Dim pTb As New DataTable("Errores")
            pTb.Columns.Add("Articulo_Id")
            pTb.Columns.Add("Error")
            _Data.Tables.Add(pTb)
        End If

        Dim pDr As DataRow = Nothing
        pDr = _Data.Tables("Errores").NewRow
        pDr.Item("Articulo_Id") = pArticulo_Id
        pDr.Item("Error") = _MsgError
        _Data.Tables("Errores").Rows.Add(pDr)
    End Sub

    ''' <summary>
    ''' Returns True even when no unit is found, leaving the field at 0; False comes only from an
    ''' exception, with its message appended to _MsgError.
    ''' </summary>
    Private Function Determina_Unidad_Medida(pEmpresa As Integer) As Boolean
        Try
            Dim pUnidad As TUnidad = Nothing
            Dim pParam As New ParamFilter

            pParam.Empresa = pEmpresa
            pParam.TipoFiltro = TParam.Tipo_Unidad
            pParam.Tipo_Unidad = TTipo_Unidad_Medida.Peso

            pUnidad = New TUnidad(_Transaccion.Conexion)
            ' The company's default unit wins; failing that, the "Id" of the first listed unit of
            ' that type is taken.
            If pUnidad.Obtener_Default(pParam) Then
                _Unidad_Id_Peso = pUnidad.Col.Unidad_Id
            Else
                If pUnidad.List(pParam) Then
                    If pUnidad.Data.Tables(0).Rows.Count > 0 Then
                        _Unidad_Id_Peso = CInt(pUnidad.Data.Tables(0).Rows(0).Item("Id"))
                    End If
                End If
            End If

            ' The same filter is reused with only the unit type changed, so company and filter
            ' kind carry over to the volume lookup.
            pParam.Tipo_Unidad = TTipo_Unidad_Medida.Volumen
            ' A fresh TUnidad keeps data listed for weight from being read as the volume result.
            pUnidad = New TUnidad(_Transaccion.Conexion)
            If pUnidad.Obtener_Default(pParam) Then
                _Unidad_Id_Volumen = pUnidad.Col.Unidad_Id
            Else
                If pUnidad.List(pParam) Then
                    If pUnidad.Data.Tables(0).Rows.Count > 0 Then
                        _Unidad_Id_Volumen = CInt(pUnidad.Data.Tables(0).Rows(0).Item("Id"))
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            _MsgError = "No fue posible determinar las unidades de medida predeterminadas para el artículo(s)." & ex.Message
            Return False
        End Try
    End Function

End Class
