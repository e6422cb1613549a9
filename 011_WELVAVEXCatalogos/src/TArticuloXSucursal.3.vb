' Reads article-per-branch records for the company and branch held in _Cols, and builds the
' article sets used by the price and cost screens. Several methods take a comma-separated list of
' article ids. Two of them send that list to a stored procedure in size-limited batches and merge
' every batch into a single table named "Tabla". The lookup methods fill _Data through Clear and a
' Record_Load_* call, setting _eof and _Cols as they go. Every method catches its own exceptions,
' logs them through MENSAJES.Save_Msg and copies the text to _MsgError, so callers must check the
' returned value rather than expect an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXSucursal
   Inherits TManagerTable

    '-----------------------------------------------------------------------------
    '-- Retorna cadena de instruccion SQL para efectuar cambios de articulos
    '-- equivalentes en detalles de transacciones
    '-----------------------------------------------------------------------------
    Public Function Retorna_Equivalentes(ByVal pArticulos As String) As String
        Dim AuxDr As DataRow
        Dim AuxDt As DataTable = Nothing

        Try
            ' Reads the equivalence map for the current company and rewrites the input in place,
            ' so the input is expected in quoted-list form such as 'A','B'. On any failure it
            ' returns an empty string instead of the list.
            Dim AuxQry As New TQuery(_Transaccion.Conexion)
            AuxQry.Clear()
            AuxQry.Selected(New TField("A", "Articulo_Id"))
            AuxQry.Selected(New TField("A", "Equivalente_Id"))

            AuxQry.From(New TFrom("Articulo_Equivalente", "A", True))

            AuxQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Only rows whose Equivalente_Id appears in the incoming list are fetched, so each
            ' returned row names a substitution that can actually apply.
            AuxQry.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))

            If AuxQry.Open Then
                For Each AuxDr In AuxQry.Data.Rows
                    ' Each quoted equivalent id becomes its Articulo_Id, for example "'10','20'"
                    ' with a row Articulo_Id 5, Equivalente_Id 20 gives "'10','5'". The quotes in
                    ' the search text keep a short id from matching inside a longer one.
                    pArticulos = pArticulos.Replace("'" & AuxDr("Equivalente_Id") & "'", "'" & AuxDr("Articulo_Id") & "'")
                Next
                Return pArticulos
            Else
                ' A failed open is turned into an exception so the single Catch block handles
                ' logging and the empty return.
                Throw New Exception(AuxQry.MSG_Error)
            End If

        Catch AuxEx As Exception
            MENSAJES.Save_Msg(Me, AuxEx.Message, AuxEx.Source)
            _MsgError = AuxEx.Message
            Return ""
        End Try
    End Function

    'Funcion que me verifica los articulos si tienen una costruccion, de lo contrario
    'no se muestra en la pantalla de ajuste masivo de costos para las recetas
    Public Function AXS_Verifica_Articulos_Ajuste_Costos(ByVal pArticulos As String) As DataSet
        ' Asks the Inv_Ajuste_Costo_Verifica_Articulos procedure which of the given articles
        ' qualify for the branch in _Cols. Returns one merged table, an empty DataSet when no
        ' batch yields data, or Nothing for empty input or any error.
        Dim AuxDs As New DataSet
        Dim Articulos As String = ""
        Dim Aux As String
        Try
            Dim AuxSp As New TStoreProcedure(_Transaccion.Conexion)
            ' Quotes are stripped, so the batches below split a bare list such as 10,20,30. An
            ' input made only of quotes therefore counts as empty.
            pArticulos = pArticulos.Replace("'", "")
            Aux = pArticulos
            Aux = Aux.Replace("'", "")
            If Aux = "" Then Return Nothing
            'Manejo ciclico de los articulos
            Articulos = ""
            Do While True
                ' Splitting a list longer than 5000 characters can cut an id in half. The text
                ' after the last comma of the 5000-character slice is moved to the front of the
                ' remainder. For example, a slice ending ",AB" followed by "CD,EF" sends
                ' everything before ",AB" now, and "ABCD,EF" becomes the next remainder.
                If Aux.Length > 5000 Then
                    Articulos = Aux.Substring(0, 5000)
                    Aux = Aux.Substring(5000, Aux.Length - 5000)
                    Aux = Articulos.Substring(Articulos.LastIndexOf(",") + 1, Articulos.Length - Articulos.LastIndexOf(",") - 1) & Aux
                    ' The batch is cut at its last comma, so it never ends with a partial id or a
                    ' trailing comma.
                    Articulos = Articulos.Substring(0, Articulos.LastIndexOf(","))
                Else
                    Articulos = Aux
                    Aux = ""
                End If
                ' AuxSp is reused across batches, so each pass clears it and sets the procedure
                ' name and all three parameters again.
                AuxSp.Clear()
                AuxSp.ResultData = True
                AuxSp.SpName = "Inv_Ajuste_Costo_Verifica_Articulos"
                AuxSp.Param(New TValue(_Cols.Emp_Id))
                AuxSp.Param(New TValue(_Cols.Suc_Id))
                AuxSp.Param(New TConjuntoString(Articulos))
                If AuxSp.Execute Then
                    If Not IsNothing(AuxSp.Data) Then
                        ' The first non-null result is renamed "Tabla" and becomes the DataSet's
                        ' only table. Later batches are merged into it from a copy, so every
                        ' batch's rows end up in one table.
                        If AuxDs.Tables.Count = 0 Then
                            AuxSp.Data.TableName = "Tabla"
                            AuxDs.Tables.Add(AuxSp.Data)
                        Else
                            AuxDs.Tables(0).Merge(AuxSp.Data.Copy)
                        End If
                    End If
                Else
                    Throw New Exception(AuxSp.MSG_Error)
                End If
                ' The loop ends only after the batch that consumed the last of the remainder has
                ' been executed.
                If Aux = "" Then
                    Exit Do
                End If
            Loop
            Return AuxDs
        Catch AuxEx As Exception
            MENSAJES.Save_Msg(Me, AuxEx.Message, AuxEx.Source)
            _MsgError = AuxEx.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same batching as AXS_Verifica_Articulos_Ajuste_Costos, but it calls
    ''' Cambio_Precios_Equivalentes with 2000-character batches. Empty input or any error returns
    ''' Nothing.
    ''' </summary>
    Public Function AXS_Conjunto_Articulos(ByVal pArticulos As String) As DataSet
        Dim AuxDs As New DataSet
        Dim Articulos As String = ""
        Dim Aux As String
        Try
            Dim AuxSp As New TStoreProcedure(_Transaccion.Conexion)
            pArticulos = pArticulos.Replace("'", "")
            Aux = pArticulos
            Aux = Aux.Replace("'", "")
            If Aux = "" Then Return Nothing
            'Manejo ciclico de los articulos
            Articulos = ""
            Do While True
                ' The smaller limit means more procedure calls for the same list. The tail after
                ' the last comma still carries over to the next batch.
                If Aux.Length > 2000 Then
                    Articulos = Aux.Substring(0, 2000)
                    Aux = Aux.Substring(2000, Aux.Length - 2000)
                    Aux = Articulos.Substring(Articulos.LastIndexOf(",") + 1, Articulos.Length - Articulos.LastIndexOf(",") - 1) & Aux
                    Articulos = Articulos.Substring(0, Articulos.LastIndexOf(","))
                Else
                    Articulos = Aux
                    Aux = ""
                End If
                AuxSp.Clear()
                AuxSp.ResultData = True
                AuxSp.SpName = "Cambio_Precios_Equivalentes"
                AuxSp.Param(New TValue(_Cols.Emp_Id))
                ' The branch is sent as a one-element set string built from Suc_Id, unlike the
                ' verification method, which passes it as a plain value.
                AuxSp.Param(New TConjuntoString(CStr(_Cols.Suc_Id)))
                AuxSp.Param(New TConjuntoString(Articulos))
                If AuxSp.Execute Then
                    If Not IsNothing(AuxSp.Data) Then
                        If AuxDs.Tables.Count = 0 Then
                            AuxSp.Data.TableName = "Tabla"
                            AuxDs.Tables.Add(AuxSp.Data)
                        Else
                            ' Merging into table 0 keeps one combined result regardless of how
                            ' many batches ran.
                            AuxDs.Tables(0).Merge(AuxSp.Data.Copy)
                        End If
                    End If
                Else
                    Throw New Exception(AuxSp.MSG_Error)
                End If
                If Aux = "" Then
                    Exit Do
                End If
            Loop
            Return AuxDs
        Catch AuxEx As Exception
            MENSAJES.Save_Msg(Me, AuxEx.Message, AuxEx.Source)
            _MsgError = AuxEx.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads one article's branch row with its name, prices, brand, department and type names into
    ''' _Data. On success _eof is False and the detail values are loaded. With no row, _eof is True
    ''' and _Cols is reinitialized.
    ''' </summary>
    Public Function Consulta_Detalle_PrecioXArticulo(ByVal pArticulo As String) As Boolean
        Dim AuxDt As DataTable = Nothing

        Try
            Dim AuxQry As New TQuery(_Transaccion.Conexion)

            AuxQry.Selected(New TField("A", "Emp_Id"))
            AuxQry.Selected(New TField("A", "Suc_Id"))
            AuxQry.Selected(New TField("A", "Articulo_Id"))
            AuxQry.Selected(New TField("B", "Articulo_Codigo_Principal"))
            AuxQry.Selected(New TField("A", "AxS_Activo"))
            AuxQry.Selected(New TField("B", "Articulo_Nombre"))
            AuxQry.Selected(New TField("A", "AxS_Precio_Fijo"))

            '-- Agregados 06/03/2007
            AuxQry.Selected(New TField("A", "AxS_Costo_Actual"))
            AuxQry.Selected(New TField("A", "AxS_Precio1"))
            AuxQry.Selected(New TField("A", "AxS_Precio2"))
            AuxQry.Selected(New TField("A", "AxS_Precio3"))
            AuxQry.Selected(New TField("A", "AxS_Precio4"))
            AuxQry.Selected(New TField("A", "AxS_Precio5"))
            AuxQry.Selected(New TField("A", "AxS_Precio6"))

            '-- Agregados 27/02/2008
            AuxQry.Selected(New TField("A", "AxS_Activo_Venta"))

            '-- Agregados 14/01/2009
            AuxQry.Selected(New TField("B", "Marca_Id"))
            AuxQry.Selected(New TField("B", "Depto_Id"))

            '-- Nombres de marca y departamento
            AuxQry.Selected(New TField("C", "Marca_Nombre"))
            AuxQry.Selected(New TField("D", "Depto_Nombre"))
            AuxQry.Selected(New TField("E", "Tipo_Articulo_Nombre"))

            '-- Se agregaron las fechas de actualizacion de costo y precio del articulo padre

            AuxQry.Selected(New TField("B", "Articulo_Fecha_Act_UC"))
            ' Prov_Id is a constant 0 column, so consumers of the row always see that field
            ' without a provider lookup.
            AuxQry.Selected(New TValue(0, "Prov_Id")) 'Proveedor por default

            'Sentencia FROM

            AuxQry.From(New TFrom("Articulo_x_Sucursal", "A", True))
            AuxQry.From(New TFrom("Articulo", "B", True))
            AuxQry.From(New TFrom("Marca", "C", True))
            AuxQry.From(New TFrom("Departamento", "D", True))
            AuxQry.From(New TFrom("Tipo_Articulo", "E", True))

            '-- Sentencia WHERE

            AuxQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            AuxQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id)) 'Sucursal Actual.
            AuxQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))

            '-- Condición para recuperar a la Sucursal actual con los valores de precio

            '-- Datos de Sucursal

            AuxQry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Articulo is tied to the branch row by company and article. The brand, department and
            ' type tables below are tied the same way through company and the ids in Articulo.
            AuxQry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            '-- Nombre de la Marca y Departamento
            AuxQry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            AuxQry.Where(New TField("C", "Marca_Id"), OperadoresFiltros.Igual, New TField("B", "Marca_Id"))

            AuxQry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            AuxQry.Where(New TField("D", "Depto_Id"), OperadoresFiltros.Igual, New TField("B", "Depto_Id"))

            '-- Tipo de Articulo

            AuxQry.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' These links are equality filters, so an article with no matching brand, department
            ' or type row yields no result, and the method returns False with "No hay datos".
            AuxQry.Where(New TField("E", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Articulo_id"))

            If AuxQry.Open Then
                ' Clear runs only when a row exists and before the table is added, so an empty
                ' result leaves the previous _Data untouched.
                If AuxQry.RowCount > 0 Then
                    _eof = False
                    Clear()
                    _Data.Tables.Add(AuxQry.Data)
                    'Se cargan los valores del maestro de precios
                    Record_Load_Detalles_AXS()
                    Return True
                Else
                    ' The no-rows path reinitializes _Cols, so callers should not rely on earlier
                    ' column values after a False return.
                    _eof = True 'Sin Registros
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed open is logged under the method name, but _eof and _Cols are left as
                ' they were.
                MENSAJES.Save_Msg(Me, AuxQry.MSG_Error, "Consulta_Detalle_PrecioXArticulo")
                _MsgError = AuxQry.MSG_Error
                Return False
            End If

        Catch AuxEx As Exception
            MENSAJES.Save_Msg(Me, AuxEx.Message, AuxEx.Source)
            _MsgError = AuxEx.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads price, cost and margin data for _Cols.Articulo_Id. It uses the article returned by
    ''' Determina_Equivalente, so an equivalent article reads its related article's prices. A second
    ''' query then adds the purchase tax rate into _Cols.Porc_Impuesto.
    ''' </summary>
    Public Function ListKey_AxS_Precios() As Boolean
        Try
            Dim AuxEquivalente As String
            'Se determina si hay equivalente aqui tengo que buscar el padre con equivalencia en el maestro de equivalencias
            AuxEquivalente = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)
            Dim AuxQry As New TQuery(_Transaccion.Conexion)
            AuxQry.Selected(New TField("A", "Emp_Id"))
            AuxQry.Selected(New TField("A", "Suc_Id"))
            AuxQry.Selected(New TField("A", "Articulo_Id"))
            AuxQry.Selected(New TField("B", "Articulo_Codigo_Principal"))
            AuxQry.Selected(New TField("A", "AxS_Activo"))
            AuxQry.Selected(New TField("B", "Articulo_Nombre"))
            AuxQry.Selected(New TField("A", "AxS_Precio_Fijo"))
            AuxQry.Selected(New TField("A", "AxS_Costo_Actual"))
            AuxQry.Selected(New TField("A", "AxS_Margen1"))
            AuxQry.Selected(New TField("A", "AxS_Margen2"))
            AuxQry.Selected(New TField("A", "AxS_Margen3"))
            AuxQry.Selected(New TField("A", "AxS_Margen4"))
            AuxQry.Selected(New TField("A", "AxS_Margen5"))
            AuxQry.Selected(New TField("A", "AxS_Margen6"))
            AuxQry.Selected(New TField("A", "AxS_Precio1"))
            AuxQry.Selected(New TField("A", "AxS_Precio2"))
            AuxQry.Selected(New TField("A", "AxS_Precio3"))
            AuxQry.Selected(New TField("A", "AxS_Precio4"))
            AuxQry.Selected(New TField("A", "AxS_Precio5"))
            AuxQry.Selected(New TField("A", "AxS_Precio6"))
            AuxQry.Selected(New TField("A", "AxS_Costo_Bruto"))
            AuxQry.Selected(New TField("A", "AxS_Desc_Precios"))
            '-- Agregado 18/12/2006
            AuxQry.Selected(New TField("B", "Articulo_Codigo_Hijo"))
            AuxQry.Selected(New TField("B", "Articulo_Codigo_Padre"))
            AuxQry.Selected(New TField("B", "Articulo_Factor_Unitario"))
            AuxQry.Selected(New TField("B", "Articulo_Hijo_Hereda_Precio"))
            '-- Agregado 27/02/2008
            AuxQry.Selected(New TField("A", "AxS_Activo_Venta"))
            '-- Agregado 15/01/2009
            AuxQry.Selected(New TField("B", "Marca_Id"))
            AuxQry.Selected(New TField("B", "Depto_Id"))
            '-- Se agregaron las fechas de actualizacion de precio del articulo padre
            AuxQry.Selected(New TField("B", "Articulo_Fecha_Act_UC"))


            AuxQry.Selected(New TValue(0, "Prov_Id")) 'Proveedor default

            'Sentencia FROM

            AuxQry.From(New TFrom("Articulo_x_Sucursal", "A", True))
            AuxQry.From(New TFrom("Articulo", "B", True))

            '-- Sentencia WHERE

            AuxQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            AuxQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Both this query and the tax query below filter on AuxEquivalente, not on
            ' _Cols.Articulo_Id.
            AuxQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(AuxEquivalente))

            '-- Condición para obtener los valores del articulo padre
            '-- Datos de Sucursal

            AuxQry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            AuxQry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If AuxQry.Open Then
                If AuxQry.RowCount > 0 Then
                    _eof = False
                    Clear()
                    ' The price row is added and loaded through Record_Load_Precios before AuxQry
                    ' is cleared and reused for the tax query.
                    _Data.Tables.Add(AuxQry.Data)
                    'Se cargan los valores del maestro de precios
                    Record_Load_Precios()
                    'Aqui se carga el porcentaje de impuesto que aplica
                    'para el calculo de precios

                    AuxQry.Clear()
                    ' The percentages of all matching taxes are summed into one value. For
                    ' example, two applicable taxes of 16 and 3 give 19.
                    AuxQry.Selected(New TSum(New TField("D", "Impuesto_Porcentaje"), "AxS_Porc_Impuesto"))

                    AuxQry.From(New TFrom("Impuesto_Articulo", "C", True))
                    AuxQry.From(New TFrom("Impuesto_Sucursal", "D", True))

                    AuxQry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    ' Tax id 0 is excluded from the sum.
                    AuxQry.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
                    AuxQry.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(AuxEquivalente))

                    AuxQry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    AuxQry.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    AuxQry.Where(New TField("D", "Impuesto_id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_id"))

                    ' Only taxes flagged as applying to purchases are counted, for the current
                    ' branch.
                    AuxQry.Where(New TField("D", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

                    ' If the tax query fails, the method reports failure and reinitializes _Cols,
                    ' even though the price row was already loaded.
                    If Not AuxQry.Open Then
                        _eof = True 'Sin Registros
                        _MsgError = "No se pudo cargar el impuesto"
                        _Cols.Initialize()
                        Return False
                    Else
                        ' A sum over no matching taxes comes back null, so Porc_Impuesto is not
                        ' assigned in that case and the method still returns True.
                        If Not AuxQry.Data.Rows(0).IsNull("AxS_Porc_Impuesto") Then _Cols.Porc_Impuesto = CDbl(AuxQry.Data.Rows(0).Item("AxS_Porc_Impuesto"))
                        Return True
                    End If
                Else
                    ' No price row for the resolved article gives the same no-data state as
                    ' Consulta_Detalle_PrecioXArticulo.
                    _eof = True 'Sin Registros
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' An open failure is logged with this method's name and leaves _eof and _Cols
                ' unchanged.
                MENSAJES.Save_Msg(Me, AuxQry.MSG_Error, "ListKey_AxS_Precios")
                _MsgError = AuxQry.MSG_Error
                Return False
            End If

        Catch AuxEx As Exception
            MENSAJES.Save_Msg(Me, AuxEx.Message, AuxEx.Source)
            _MsgError = AuxEx.Message
            Return False
        End Try
    End Function

End Class
