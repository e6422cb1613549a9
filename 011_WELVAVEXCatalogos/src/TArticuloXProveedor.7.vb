Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Seguridad

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable

    ''' <summary>
    ''' Upserts the link for every branch of the supplier, as listed by company and supplier. Each
    ''' branch gets the part, cost and packing factor currently in _Cols.
    ''' </summary>
    Private Sub VerificarArticuloEnAgencias(pArticulo_Id As String)

        Dim _objAgencias As TProveedorAgencia = New TProveedorAgencia(_Transaccion.Conexion)
        Dim _filtro As ParamFilter
        Dim _dsAgxp As DataSet = Nothing

        _filtro = New ParamFilter()
        _filtro.Empresa = _Cols.Emp_Id
        _filtro.Proveedor = _Cols.Prov_Id
        _filtro.TipoFiltro = TParam.ByEmpByProv

        ' If the listing fails, _dsAgxp stays Nothing and no branch is touched, with no message
        ' logged here.
        If (_objAgencias.List(_filtro)) Then _dsAgxp = _objAgencias.Data

        If Not (IsNothing(_dsAgxp)) Then
            If Not (IsNothing(_dsAgxp.Tables(0))) Then
                If (_dsAgxp.Tables(0).Rows.Count > 0) Then
                    For Each _drAgxp As DataRow In _dsAgxp.Tables(0).Rows
                        ' Branch rows expose their key as column Id, while the target table names
                        ' it Agencia_Id.
                        If (EstaArticuloEnAgencia(_drAgxp!Id, pArticulo_Id)) Then
                            Dim _update As TUpdate = New TUpdate(_Transaccion.Conexion)
                            _update.Table = "Articulo_x_Proveedor_Agencia"
                            ' Establece los valores a actualizar
                            _update.SetValue("AxPA_Parte", New TValue(_Cols.Parte))
                            _update.SetValue("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            _update.SetValue("AxPA_Costo", New TValue(_Cols.Costo))
                            ' An update always marks the branch link available again, even if it
                            ' had been switched off.
                            _update.SetValue("AxPA_Disponible", New TValue(True))
                            _update.SetValue("AxPA_Fec_Actualizacion", New TValue(Now))
                            ' Define el filtro que se va aplicar en la consulta SQL
                            _update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                            _update.Where(New TField("Prov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Prov_Id))
                            _update.Where(New TField("Agencia_Id"), OperadoresFiltros.igual, New TValue(_drAgxp!Id))
                            _update.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))
                            ' Ejecuta la consulta SQL que actualiza el registro
                            If Not (_update.Execute) Then Save_Msg(Me, _update.MSG_Error, "VerificarArticuloEnAgencias")
                        Else ' Si el pArticulo_Id, no esta asociado a la agencia -> Se insertan los datos
                            Dim _insert As New TInsert(_Transaccion.Conexion)
                            _insert.Table = "Articulo_x_Proveedor_Agencia"
                            ' Define los campos y valores que se van a insertar
                            _insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            _insert.Into("Articulo_Id", New TValue(pArticulo_Id))
                            _insert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            _insert.Into("Agencia_Id", New TValue(_drAgxp!Id))
                            _insert.Into("AxPA_Parte", New TValue(_Cols.Parte))
                            _insert.Into("AxPA_Costo", New TValue(_Cols.Costo))
                            ' Discounts start at zero only for new links. The update branch never
                            ' touches them, so discounts already stored survive a save.
                            _insert.Into("AxPA_Desc_Financiero", New TValue(0))
                            _insert.Into("AxPA_Desc_Comercial", New TValue(0))
                            _insert.Into("AxPA_Disponible", New TValue(True))
                            _insert.Into("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            _insert.Into("AxPA_Fec_Actualizacion", New TValue(Now))
                            ' Ejecuta la consulta SQL que inserta el registro
                            If Not (_insert.Execute) Then Save_Msg(Me, _insert.MSG_Error, "VerificarArticuloEnAgencias")
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Guarda o actualiza la asociación articulo_x_proveedor_x_agencia
    ''' </summary>
    ''' <param name="pArticulo_Id">Identificador del articulo</param>
    Private Sub VerificarArticuloEnAgencias(pArticulo_Id As String, pAgencias As List(Of TRegProveedorAgencia))

        Dim _objAgencias As TProveedorAgencia = New TProveedorAgencia(_Transaccion.Conexion)
        Dim _filtro As ParamFilter
        Dim _dsAgxp As DataSet = Nothing

        _filtro = New ParamFilter()
        _filtro.Empresa = _Cols.Emp_Id
        _filtro.Proveedor = _Cols.Prov_Id
        _filtro.TipoFiltro = TParam.ByEmpByProv

        'vaidar cada agencia seleccionada si el articulo  esta asociado 
        If Not (IsNothing(pAgencias)) Then
            If Not (IsNothing(pAgencias.Count)) Then
                If (pAgencias.Count > 0) Then
                    For Each itemAgencia As TRegProveedorAgencia In pAgencias
                        ' Update versus insert is decided per branch, so a list mixing linked and
                        ' unlinked branches is handled in one pass.
                        If (EstaArticuloEnAgencia(itemAgencia.Agencia_Id, pArticulo_Id)) Then
                            Dim _update As TUpdate = New TUpdate(_Transaccion.Conexion)
                            _update.Table = "Articulo_x_Proveedor_Agencia"
                            ' Establece los valores a actualizar
                            _update.SetValue("AxPA_Parte", New TValue(_Cols.Parte))
                            _update.SetValue("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            _update.SetValue("AxPA_Costo", New TValue(_Cols.Costo))
                            _update.SetValue("AxPA_Disponible", New TValue(True))
                            _update.SetValue("AxPA_Fec_Actualizacion", New TValue(Now))
                            ' Define el filtro que se va aplicar en la consulta SQL
                            _update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                            _update.Where(New TField("Prov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Prov_Id))
                            _update.Where(New TField("Agencia_Id"), OperadoresFiltros.igual, New TValue(itemAgencia.Agencia_Id))
                            _update.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))
                            ' Ejecuta la consulta SQL que actualiza el registro
                            If Not (_update.Execute) Then Save_Msg(Me, _update.MSG_Error, "VerificarArticuloEnAgencias")
                        Else ' Si el pArticulo_Id, no esta asociado a la agencia -> Se insertan los datos
                            Dim _insert As New TInsert(_Transaccion.Conexion)
                            _insert.Table = "Articulo_x_Proveedor_Agencia"
                            ' Define los campos y valores que se van a insertar
                            _insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            _insert.Into("Articulo_Id", New TValue(pArticulo_Id))
                            _insert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            _insert.Into("Agencia_Id", New TValue(itemAgencia.Agencia_Id))
                            _insert.Into("AxPA_Parte", New TValue(_Cols.Parte))
                            _insert.Into("AxPA_Costo", New TValue(_Cols.Costo))
                            _insert.Into("AxPA_Desc_Financiero", New TValue(0))
                            _insert.Into("AxPA_Desc_Comercial", New TValue(0))
                            _insert.Into("AxPA_Disponible", New TValue(True))
                            _insert.Into("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            _insert.Into("AxPA_Fec_Actualizacion", New TValue(Now))
                            ' Ejecuta la consulta SQL que inserta el registro
                            If Not (_insert.Execute) Then Save_Msg(Me, _insert.MSG_Error, "VerificarArticuloEnAgencias")
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Guarda o actualiza la asociación de articulo_x_proveedor
    ''' </summary>
    ''' <param name="pArticulo_Id">Identificador del articulo</param>
    Private Sub VerificarArticuloEnProveedor(pAsociar_Agencias As Boolean, pArticulo_Id As String)
        ' Verifica si el pArticulo_Id, ya está asociado al proveedor                
        If (EstaArticuloAsociadoProveedor(pArticulo_Id)) Then
            Dim _update As TUpdate = New TUpdate(_Transaccion.Conexion)
            ' Define la tabla
            _update.Table = "Articulo_x_Proveedor"
            ' Establece los valores a actualizar
            _update.SetValue("Prov_Parte", New TValue(_Cols.Parte))
            _update.SetValue("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            _update.SetValue("Prov_Costo", New TValue(_Cols.Costo))
            _update.SetValue("Prov_Disponible", New TValue(True))
            _update.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            ' Define el filtro que se va aplicar en la consulta SQL
            _update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            _update.Where(New TField("Prov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Prov_Id))
            _update.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))
            ' Ejecuta la consulta SQL que actualiza el registro
            If Not (_update.Execute) Then Save_Msg(Me, _update.MSG_Error, "VerificarArticuloEnProveedor")
        Else ' Si el pArticulo_Id, no esta asociado proveedor -> Se insertan los datos
            Dim _insert As New TInsert(_Transaccion.Conexion)
            ' Define la tabla a la que se insertarán los datos
            _insert.Table = "Articulo_x_Proveedor"
            ' Define los campos y valores que se van a insertar
            _insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _insert.Into("Articulo_Id", New TValue(pArticulo_Id))
            _insert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            _insert.Into("Prov_Parte", New TValue(_Cols.Parte))
            ' New links are never created as principal. The update branch leaves Prov_Principal
            ' alone, so an existing principal flag is kept.
            _insert.Into("Prov_Principal", New TValue(False))
            _insert.Into("Prov_costo", New TValue(_Cols.Costo))
            ' Discounts are zeroed only on insert. The update keeps stored discounts, as with the
            ' branch links.
            _insert.Into("Prov_Desc_Financiero", New TValue(0))
            _insert.Into("Prov_Desc_Comercial", New TValue(0))
            _insert.Into("Prov_Disponible", New TValue(True))
            _insert.Into("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            _insert.Into("Prov_Fec_Actualizacion", New TValue(Now))
            ' Ejecuta la consulta SQL que inserta el articulo por proveedor
            If Not (_insert.Execute) Then Save_Msg(Me, _insert.MSG_Error, "VerificarArticuloEnProveedor")
        End If
        ' The branch step runs after the supplier write whether that write succeeded or not, since
        ' failures are only logged.
        If (pAsociar_Agencias) Then VerificarArticuloEnAgencias(pArticulo_Id)
    End Sub
    ''' <summary>
    ''' Same supplier upsert as the overload above, but branches come from pAgencias rather than
    ''' from the stored branch list.
    ''' </summary>
    Private Sub VerificarArticuloEnProveedor(pAsociar_Agencias As Boolean, pArticulo_Id As String, pAgencias As List(Of TRegProveedorAgencia))
        ' Verifica si el pArticulo_Id, ya está asociado al proveedor                
        If (EstaArticuloAsociadoProveedor(pArticulo_Id)) Then
            Dim _update As TUpdate = New TUpdate(_Transaccion.Conexion)
            ' Define la tabla
            _update.Table = "Articulo_x_Proveedor"
            ' Establece los valores a actualizar
            _update.SetValue("Prov_Parte", New TValue(_Cols.Parte))
            _update.SetValue("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            _update.SetValue("Prov_Costo", New TValue(_Cols.Costo))
            _update.SetValue("Prov_Disponible", New TValue(True))
            _update.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            ' Define el filtro que se va aplicar en la consulta SQL
            _update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            _update.Where(New TField("Prov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Prov_Id))
            _update.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))
            ' Ejecuta la consulta SQL que actualiza el registro
            If Not (_update.Execute) Then Save_Msg(Me, _update.MSG_Error, "VerificarArticuloEnProveedor")
        Else ' Si el pArticulo_Id, no esta asociado proveedor -> Se insertan los datos
            Dim _insert As New TInsert(_Transaccion.Conexion)
            ' Define la tabla a la que se insertarán los datos
            _insert.Table = "Articulo_x_Proveedor"
            ' Define los campos y valores que se van a insertar
            _insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _insert.Into("Articulo_Id", New TValue(pArticulo_Id))
            _insert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            _insert.Into("Prov_Parte", New TValue(_Cols.Parte))
            _insert.Into("Prov_Principal", New TValue(False))
            _insert.Into("Prov_costo", New TValue(_Cols.Costo))
            _insert.Into("Prov_Desc_Financiero", New TValue(0))
            _insert.Into("Prov_Desc_Comercial", New TValue(0))
            _insert.Into("Prov_Disponible", New TValue(True))
            _insert.Into("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            _insert.Into("Prov_Fec_Actualizacion", New TValue(Now))
            ' Ejecuta la consulta SQL que inserta el articulo por proveedor
            If Not (_insert.Execute) Then Save_Msg(Me, _insert.MSG_Error, "VerificarArticuloEnProveedor")
        End If
        ' With pAsociar_Agencias False, pAgencias is ignored.
        If (pAsociar_Agencias) Then VerificarArticuloEnAgencias(pArticulo_Id, pAgencias)
    End Sub

    ''' <summary>
    ''' Writes only part, packing factor and date. Cost, discounts, availability and the principal
    ''' flag keep their stored values.
    ''' </summary>
    Private Sub ActualizarParteFactor()
        'Actualiza la parte y el factor en todos los registros de la tabla Proveedor-Articulo.
        Dim _update As TUpdate = New TUpdate(_Transaccion.Conexion)
        ' Define la tabla a actualizar
        _update.Table = "Articulo_x_Proveedor"
        ' Establece los valores a actualizar
        _update.SetValue("Prov_Parte", New TValue(_Cols.Parte))
        _update.SetValue("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
        _update.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
        ' Define el filtro que se va aplicar en la consulta SQL
        _update.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
        ' The article is taken from _Cols.Articulo_Id, not from a parameter, so _Cols must hold
        ' the intended article first.
        _update.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))
        _update.Where(New TField("Prov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Prov_Id))
        ' Ejecuta la consulta SQL que actualiza el registro
        If Not (_update.Execute) Then Save_Msg(Me, _update.MSG_Error, "ActualizarParteFactor")
    End Sub
    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data. That table must have at least
    ''' one row, or Rows(0) throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Resets _Cols first, so fields not read below keep their initial values instead of data
        ' from a previous load.
        _Cols.Initialize()

        Dim _row As DataRow = _Data.Tables(0).Rows(0)

        ' IIf evaluates both arguments before choosing, so the fallback values must stay constants
        ' that cannot throw.
        _Cols.Emp_Id = IIf(Not IsDBNull(_row("Emp_Id")), _row("Emp_Id"), 0)
        _Cols.Articulo_Id = IIf(Not IsDBNull(_row("Articulo_Id")), _row("Articulo_Id"), "")
        _Cols.Prov_Id = IIf(Not IsDBNull(_row("Prov_Id")), _row("Prov_Id"), 0)
        _Cols.Parte = IIf(Not IsDBNull(_row("Prov_Parte")), _row("Prov_Parte"), "")
        _Cols.Principal = IIf(Not IsDBNull(_row("Prov_Principal")), _row("Prov_Principal"), False)
        _Cols.Costo = IIf(Not IsDBNull(_row("Prov_costo")), _row("Prov_costo"), 0)
        _Cols.Desc_Financiero = IIf(Not IsDBNull(_row("Prov_Desc_Financiero")), _row("Prov_Desc_Financiero"), 0)
        _Cols.Desc_Comercial = IIf(Not IsDBNull(_row("Prov_Desc_Comercial")), _row("Prov_Desc_Comercial"), 0)
        ' A null Disponible loads as 1 (available), and a null packing factor as 1, so a missing
        ' factor means one unit per pack.
        _Cols.Disponible = IIf(Not IsDBNull(_row("Prov_Disponible")), _row("Prov_Disponible"), 1)
        _Cols.Factor_Empaque = IIf(Not IsDBNull(_row("Prov_Factor_Empaque")), _row("Prov_Factor_Empaque"), 1)
        ' These four columns have no null fallback, so the row must carry values for them.
        _Cols.Impuesto_Especifico = _row("Prov_Impuesto_Especifico")
        _Cols.Monto_Estiba = _row("Prov_Monto_Estiba")
        _Cols.Monto_Bonificacion = _row("Prov_Bonificacion_Monto")
        _Cols.Precio_Maximo = _row("Prov_Precio_Maximo")

        _row = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1. Rows in this table are matched by Emp_Id, Prov_Id and Articulo_Id in every
    ''' update above, not by a generated number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
