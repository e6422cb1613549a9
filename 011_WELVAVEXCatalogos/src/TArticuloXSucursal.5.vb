' Applies a bulk margin and price update for article-per-branch records, and also loads single
' records, lists hierarchy levels and builds price-log detail rows. Actualizar_Margenes_Precios
' creates a per-call physical scratch table and parses the XML. It then reads a parameter flag,
' builds the main query and fills the scratch table from it. Next it applies the pricing formula
' chosen by _Formula, writes the price-change log, and finally drops the scratch table on both
' success and failure. The loaders copy the first row of _Data.Tables(0) into _Cols.
' Agregar_Detalle_Bitacora pairs a row of previous values with the current _Cols to build one log
' detail row. Errors are reported by returning False or Nothing, with the text stored in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

#Region "Actualizar márgenes y precios"

    ''' <summary>
    ''' Returns True only if every step succeeds: create table, parse XML, read the parameter, build
    ''' and insert the main query, apply the formula, and write the log. Any False or exception ends
    ''' in the outer Catch, which drops the scratch table, records the message in _MsgError and
    ''' returns False.
    ''' </summary>
    Public Function Actualizar_Margenes_Precios(ByVal pXml As String, ByVal pUsuario_Id As Integer) As Boolean
        ' A fresh GUID per call keeps concurrent runs from colliding on the scratch table name.
        Dim pTablaTemporal As String = Guid.NewGuid.ToString
        ' Mid takes the first 8 characters, which stop just before the first hyphen. For example,
        ' a GUID starting "3f2a9c1e-4b..." gives "Temp_Margenes_Precios_3f2a9c1e", a valid
        ' unquoted SQL identifier; taking 9 or more characters would include the hyphen and break
        ' the CREATE statement.
        Dim pTablaTemp As String = "Temp_Margenes_Precios_" & Mid(pTablaTemporal, 1, 8)

        Try

            ' The name has no '#' prefix, so this is a regular table that outlives this
            ' connection. A local temp table would be dropped when this Using block closes it, and
            ' the later steps would not find it.
            Using Cn As New SqlClient.SqlConnection(Me._Transaccion.Conexion.StringDeConexion)

                Try
                    ' One batch creates the table and a nonclustered index on (Emp_Id, Suc_Id,
                    ' Articulo_Id). The index name reuses the same suffix, so it is unique per
                    ' call as well. The _Ant columns hold previous prices and margins, and
                    ' Valor1..Valor6 hold per-level values for the formula steps.
                    Dim pCmd As New SqlClient.SqlCommand("Create Table " & pTablaTemp & " (Emp_Id SmallInt, " & _
                                                    "Suc_Id SmallInt, " & _
                                                    "Articulo_Id Varchar(25), " & _
                                                    "Precio1_Ant Money, " & _
                                                    "Precio2_Ant Money, " & _
                                                    "Precio3_Ant Money, " & _
                                                    "Precio4_Ant Money, " & _
                                                    "Precio5_Ant Money, " & _
                                                    "Precio6_Ant Money, " & _
                                                   "Margen1_Ant Money, " & _
                                                    "Margen2_Ant Money, " & _
                                                    "Margen3_Ant Money, " & _
                                                    "Margen4_Ant Money, " & _
                                                    "Margen5_Ant Money, " & _
                                                    "Margen6_Ant Money, " & _
                                                    "Valor1 Money, " & _
                                                    "Valor2 Money, " & _
                                                    "Valor3 Money, " & _
                                                    "Valor4 Money, " & _
                                                    "Valor5 Money, " & _
                                                    "Valor6 Money, " & _
                                                    "Porc_Impuesto Money, " & _
                                                    "Impuesto Money) " & _
                                                    "Create NonClustered Index IX_" & pTablaTemp & " On " & _
                                                    pTablaTemp & " (Emp_Id, Suc_Id, Articulo_Id)", Cn)
                    pCmd.Connection.Open()
                    pCmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' The wrapped exception is still inside the outer Try, so the outer Catch
                    ' runs; its If Exists guard makes the drop harmless when creation never
                    ' happened.
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try

            End Using

            ' Parsing happens after the table exists, so a parse failure also reaches the Catch
            ' that drops it.
            If ObtenerValoresFromXML(pXml) = False Then
                Throw New Exception(MyBase._MsgError)
            End If

            ' The same flag is passed both to the query builder and to the margin formulas, so
            ' both steps see one consistent setting.
            Dim pFecha_Act_UC As Boolean = Obtener_Parametro()

            Dim pConsulta_Principal As TQuery = Obtener_Consulta_Principal(pFecha_Act_UC)

            ' If the main query is Nothing or the insert reports False, no formula runs and no log
            ' is written: the outer Catch drops the table and the function returns False.
            If IsNothing(pConsulta_Principal) = False Then
                If Insertar_Datos_Consulta_Principal(pTablaTemp, pConsulta_Principal) Then

                    ' _Formula 0 uses the fixed-price formula, and 1 and 2 share one method that
                    ' differs only by its last argument (False or True). Any other value matches
                    ' no Case, so no formula runs, yet the log is still written and the method
                    ' returns True.
                    Select Case _Formula
                        Case 0
                            If Utilizar_Formula_PrecioFijo(pTablaTemp) = False Then
                                Throw New Exception(MyBase._MsgError)
                            End If
                        Case 1
                            If Utilizar_Formula_MargenSobreCosto_MargenSobreCostoMenosDescuento(pTablaTemp, pFecha_Act_UC, False) = False Then
                                Throw New Exception(MyBase._MsgError)
                            End If
                        Case 2
                            If Utilizar_Formula_MargenSobreCosto_MargenSobreCostoMenosDescuento(pTablaTemp, pFecha_Act_UC, True) = False Then
                                Throw New Exception(MyBase._MsgError)
                            End If
                    End Select

                    ' The log receives the original XML and the scratch table name, so it must run
                    ' before the table is dropped below.
                    If Insertar_Bitacora_Cambio_Precios(pXml, pUsuario_Id, pTablaTemp) = False Then
                        Throw New Exception(MyBase._MsgError)
                    End If
                Else
                    Throw New Exception(MyBase._MsgError)
                End If
            Else
                Throw New Exception(MyBase._MsgError)
            End If

            Using Cn As New SqlClient.SqlConnection(Me._Transaccion.Conexion.StringDeConexion)
                ' The drop is guarded by a lookup of the name in sys.objects, so running it when
                ' the table is already gone does not raise an error.
                Dim pCmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _
                                                     pTablaTemp & "') Begin Drop Table " & pTablaTemp & " End", Cn)
                pCmd.Connection.Open()
                pCmd.ExecuteNonQuery()
            End Using

            Return True

        Catch ex As Exception

            ' The same guarded drop runs here so that a failure at any step after creation still
            ' removes the scratch table.
            Using Cn As New SqlClient.SqlConnection(Me._Transaccion.Conexion.StringDeConexion)
                Dim pCmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _
                                                     pTablaTemp & "') Begin Drop Table " & pTablaTemp & " End", Cn)
                pCmd.Connection.Open()
                pCmd.ExecuteNonQuery()
            End Using

            ' Failures are both saved through Save_Msg and exposed in _MsgError, so callers can
            ' read the text after receiving False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the subset of pArticulos_Ids whose AxS_Precio_Fijo is greater than 0 for the Emp_Id
    ''' and Suc_Id currently held in _Cols, so _Cols must be set first. The result is an empty list
    ''' when nothing matches or the query does not open, and Nothing only when an exception occurs.
    ''' </summary>
    Public Function AXS_Articulos_Utilizan_Precio_Fijo(ByVal pArticulos_Ids As String) As List(Of TRegArticuloXSucursal)
        Try
            Dim pQy As New TQuery(Me._Transaccion.Conexion)

            pQy.Selected(New TField("A", "Articulo_Id"))

            pQy.From(New TFrom("Articulo_x_Sucursal", "A", True))

            ' TConjunto turns the id string into the operand of an IN filter.
            pQy.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos_Ids))
            pQy.Where(New TField("A", "AxS_Precio_Fijo"), OperadoresFiltros.Mayor, New TValue(0))

            pQy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            pQy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))

            If pQy.Open Then
                If pQy.RowCount > 0 Then
                    ' Only Articulo_Id is filled in each returned register; every other field
                    ' keeps its default.
                    Return (From A In pQy.Data.Rows
                       Select New TRegArticuloXSucursal With {.Articulo_Id = A("Articulo_Id")}).ToList()
                End If
            End If

            Return New List(Of TRegArticuloXSucursal)

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#Region "Sobrecarga metodos"

    ''' <summary>
    ''' Maps the first row of the first table in _Data onto _Cols. There must be at least one table
    ''' with one row, or Rows(0) throws. Initialize runs first so values from an earlier record
    ''' never leak into this one.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim pRowArticuloXSucursal As DataRow
        pRowArticuloXSucursal = Me._Data.Tables(0).Rows(0)

        Me._Cols.Emp_Id = CType(pRowArticuloXSucursal("Emp_Id"), Integer)
        Me._Cols.Suc_Id = CType(pRowArticuloXSucursal("Suc_Id"), Integer)
        Me._Cols.Articulo_Id = CType(pRowArticuloXSucursal("Articulo_Id"), String)
        ' Articulo_Codigo_Principal and Articulo_Nombre are the only optional columns here and
        ' become an empty string when absent. Every other column must exist, and CType on a DBNull
        ' value throws InvalidCastException.
        Me._Cols.Articulo_Codigo_Principal = CType(If(_Data.Tables(0).Columns.Contains("Articulo_Codigo_Principal"), pRowArticuloXSucursal("Articulo_Codigo_Principal"), String.Empty), String)
        Me._Cols.Articulo_Nombre = CType(If(_Data.Tables(0).Columns.Contains("Articulo_Nombre"), pRowArticuloXSucursal("Articulo_Nombre"), String.Empty), String)
        ' The column Documento_tipo is stored in the field tipo.
        Me._Cols.tipo = CType(pRowArticuloXSucursal("Documento_tipo"), String)
        Me._Cols.Documento_id = CType(pRowArticuloXSucursal("Documento_id"), Integer)
        Me._Cols.Costo_Bruto = CType(pRowArticuloXSucursal("AxS_Costo_Bruto"), Double)
        Me._Cols.Descuento = CType(pRowArticuloXSucursal("AxS_Descuento"), Double)
        Me._Cols.Descuento_Precios = CType(pRowArticuloXSucursal("AxS_Desc_Precios"), Double)
        Me._Cols.Porc_Descuento = CType(pRowArticuloXSucursal("AxS_Porc_Descuento"), Double)
        Me._Cols.Pronto_Pago = CType(pRowArticuloXSucursal("AxS_Pronto_Pago"), Double)
        Me._Cols.Porc_Pronto_Pago = CType(pRowArticuloXSucursal("AxS_Porc_Pronto_Pago"), Double)
        Me._Cols.Costo_Neto = CType(pRowArticuloXSucursal("AxS_Costo_Neto"), Double)
        Me._Cols.Impuesto = CType(pRowArticuloXSucursal("AxS_Impuesto"), Double)
        Me._Cols.Porc_Impuesto = CType(pRowArticuloXSucursal("AxS_Porc_Impuesto"), Double)
        Me._Cols.Costo_Total = CType(pRowArticuloXSucursal("AxS_Costo_Total"), Double)
        Me._Cols.Prov_id = CType(pRowArticuloXSucursal("Prov_id"), Integer)
        Me._Cols.Costo_Actual = CType(pRowArticuloXSucursal("AxS_Costo_Actual"), Double)
        Me._Cols.Costo_Anterior = CType(pRowArticuloXSucursal("AxS_Costo_Anterior"), Double)
        Me._Cols.Ultimo_Costo = CType(pRowArticuloXSucursal("AxS_Ultimo_Costo"), Double)
        ' Precio_Fijo is read as an Integer, matching the greater-than-0 test used in
        ' AXS_Articulos_Utilizan_Precio_Fijo.
        Me._Cols.Precio_Fijo = CType(pRowArticuloXSucursal("AxS_Precio_Fijo"), Integer)

        Me._Cols.Margen1 = CType(pRowArticuloXSucursal("AxS_Margen1"), Double)
        Me._Cols.Margen2 = CType(pRowArticuloXSucursal("AxS_Margen2"), Double)
        Me._Cols.Margen3 = CType(pRowArticuloXSucursal("AxS_Margen3"), Double)
        Me._Cols.Margen4 = CType(pRowArticuloXSucursal("AxS_Margen4"), Double)
        Me._Cols.Margen5 = CType(pRowArticuloXSucursal("AxS_Margen5"), Double)
        Me._Cols.Margen6 = CType(pRowArticuloXSucursal("AxS_Margen6"), Double)

        Me._Cols.Precio1 = CType(pRowArticuloXSucursal("AxS_Precio1"), Double)
        Me._Cols.Precio2 = CType(pRowArticuloXSucursal("AxS_Precio2"), Double)
        Me._Cols.Precio3 = CType(pRowArticuloXSucursal("AxS_Precio3"), Double)
        Me._Cols.Precio4 = CType(pRowArticuloXSucursal("AxS_Precio4"), Double)
        Me._Cols.Precio5 = CType(pRowArticuloXSucursal("AxS_Precio5"), Double)
        Me._Cols.Precio6 = CType(pRowArticuloXSucursal("AxS_Precio6"), Double)

        Me._Cols.Activo = CType(pRowArticuloXSucursal("AxS_Activo"), Boolean)
        Me._Cols.Fec_Actualizacion = CType(pRowArticuloXSucursal("AxS_Fec_Actualizacion"), Date)
        Me._Cols.Fecha_Act_UC = CType(pRowArticuloXSucursal("AxS_Fecha_Act_UC"), Date)
        Me._Cols.ABC = CType(pRowArticuloXSucursal("AxS_ABC"), String)
        Me._Cols.ABC_Auto = CType(pRowArticuloXSucursal("AxS_ABC_Auto"), Boolean)
        Me._Cols.Costo_Bruto_Dolar = CType(pRowArticuloXSucursal("AxS_Costo_Bruto_Dolar"), Double)
        Me._Cols.Costo_Actual_Dolar = CType(pRowArticuloXSucursal("AxS_Costo_Actual_Dolar"), Double)
        Me._Cols.Ultimo_Costo_Dolar = CType(pRowArticuloXSucursal("AxS_Ultimo_Costo_Dolar"), Double)
        Me._Cols.Tipo_Cambio = CType(pRowArticuloXSucursal("AxS_Tipo_Cambio"), Double)
        Me._Cols.LimiteDesc = CType(pRowArticuloXSucursal("AxS_Limite_Desc"), Double)
        Me._Cols.Activo_Venta = CType(pRowArticuloXSucursal("AxS_Activo_Venta"), Boolean)

        pRowArticuloXSucursal = Nothing
    End Sub

    ''' <summary>
    ''' A narrower loader for a row that also carries brand, department and article-type names.
    ''' Unlike Record_Load, Articulo_Codigo_Principal and Articulo_Nombre are required here.
    ''' Fecha_Act_UC comes from Articulo_Fecha_Act_UC rather than AxS_Fecha_Act_UC.
    ''' </summary>
    Protected Sub Record_Load_Detalles_AXS()
        Me._Cols.Initialize()
        Dim pRowArticuloXSucursal As DataRow
        pRowArticuloXSucursal = Me._Data.Tables(0).Rows(0)

        Me._Cols.Emp_Id = CType(pRowArticuloXSucursal("Emp_Id"), Integer)
        Me._Cols.Suc_Id = CType(pRowArticuloXSucursal("Suc_Id"), Integer)
        Me._Cols.Articulo_Id = CType(pRowArticuloXSucursal("Articulo_Id"), String)
        Me._Cols.Articulo_Codigo_Principal = CType(pRowArticuloXSucursal("Articulo_Codigo_Principal"), String)
        Me._Cols.Activo = CType(pRowArticuloXSucursal("AxS_Activo"), Boolean)
        Me._Cols.Articulo_Nombre = CType(pRowArticuloXSucursal("Articulo_Nombre"), String)
        Me._Cols.Costo_Actual = CType(pRowArticuloXSucursal("AxS_Costo_Actual"), Double)
        Me._Cols.Precio_Fijo = CType(pRowArticuloXSucursal("AxS_Precio_Fijo"), Integer)
        Me._Cols.Precio1 = CType(pRowArticuloXSucursal("AxS_Precio1"), Double)
        Me._Cols.Precio2 = CType(pRowArticuloXSucursal("AxS_Precio2"), Double)
        Me._Cols.Precio3 = CType(pRowArticuloXSucursal("AxS_Precio3"), Double)
        Me._Cols.Precio4 = CType(pRowArticuloXSucursal("AxS_Precio4"), Double)
        Me._Cols.Precio5 = CType(pRowArticuloXSucursal("AxS_Precio5"), Double)
        Me._Cols.Precio6 = CType(pRowArticuloXSucursal("AxS_Precio6"), Double)
        Me._Cols.Activo_Venta = CType(pRowArticuloXSucursal("AxS_Activo_Venta"), Boolean)
        Me._Cols.Marca = CType(pRowArticuloXSucursal("Marca_Id"), Integer)
        Me._Cols.Marca_Articulo = CType(pRowArticuloXSucursal("Marca_Nombre"), String)
        Me._Cols.Depto = CType(pRowArticuloXSucursal("Depto_Id"), Integer)
        Me._Cols.Departamento_Articulo = CType(pRowArticuloXSucursal("Depto_Nombre"), String)
        Me._Cols.Tipo_Articulo = CType(pRowArticuloXSucursal("Tipo_Articulo_Nombre"), String)
        Me._Cols.Fecha_Act_UC = CType(pRowArticuloXSucursal("Articulo_Fecha_Act_UC"), Date)
        Me._Cols.Prov_id = CType(pRowArticuloXSucursal("Prov_id"), Integer)

        pRowArticuloXSucursal = Nothing
    End Sub

    ''' <summary>
    ''' Returns the constant 1 on every call.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Lists every Empresa, Nivel1, Nivel2, Nivel3 and Sucursal chain for Param.Empresa. It
    ''' cross-joins the five tables and links each level to the one above through matching Emp_Id
    ''' and level ids. A level whose own id is 0 is excluded.
    ''' </summary>
    Protected Function Obtener_Niveles(ByVal Param As ParamFilter) As Boolean
        Dim Qy As New TQuery(Me._Transaccion.Conexion)

        Qy.Selected(New TField("A", "Emp_Id"))
        Qy.Selected(New TField("A", "Emp_Nombre"))
        Qy.Selected(New TField("B", "Nivel1_Id"))
        Qy.Selected(New TField("B", "Nivel1_Nombre"))
        Qy.Selected(New TField("C", "Nivel2_Id"))
        Qy.Selected(New TField("C", "Nivel2_Nombre"))
        Qy.Selected(New TField("D", "Nivel3_Id"))
        Qy.Selected(New TField("D", "Nivel3_Nombre"))
        Qy.Selected(New TField("E", "Suc_Id"))
        Qy.Selected(New TField("E", "Suc_Nombre"))
        ' Every returned row starts with the constant columns Activo and Asociado set to False.
        Qy.Selected(New TValue(False, "Activo"))
        Qy.Selected(New TValue(False, "Asociado"))

        Qy.From(New TFrom("Empresa", "A", True))
        Qy.From(New TFrom("Nivel1", "B", True))
        Qy.From(New TFrom("Nivel2", "C", True))
        Qy.From(New TFrom("Nivel3", "D", True))
        Qy.From(New TFrom("Sucursal", "E", True))

        Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

        Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qy.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))

        Qy.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Qy.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Qy.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))

        Qy.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Qy.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Qy.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Qy.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))

        Qy.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Qy.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
        ' Keeps only branches whose Suc_CEDI differs from Param.EsCedi. For example, EsCedi = True
        ' returns only branches with Suc_CEDI False.
        Qy.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Diferente, New TValue(Param.EsCedi))
        Qy.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Qy.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Qy.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        Qy.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Qy.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Qy.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Qy.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Qy.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        ' On success the result becomes the new content of _Data, _Eof marks an empty result, and
        ' _Cols is reset, so no row is loaded into the fields until a loader runs. On failure the
        ' query's own error text is saved and returned through _MsgError.
        If Qy.Open Then
            Me._Eof = (Qy.RowCount <= 0)
            Me.Clear()
            Me._Data.Tables.Add(Qy.Data)
            Me._MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "Obtener_Niveles")
            Me._MsgError = Qy.MSG_Error
            Return False
        End If

    End Function
#End Region


    ''' <summary>
    ''' Builds one detail row for the price log, with previous prices and margins from pDr and new
    ''' ones from _Cols. _Cols must therefore already hold the updated record for the same article,
    ''' and it also supplies Suc_Id and Articulo_Id. pRegBitacora.Detalle needs a table named
    ''' "Detalle" with all these columns. A missing column throws, which is caught and returned as
    ''' False.
    ''' </summary>
    Private Function Agregar_Detalle_Bitacora(ByVal pDr As DataRow, ByRef pRegBitacora As TRegBitacoraPrecios) As Boolean

        Try
            Dim pDrDetalle As DataRow = Nothing

            pDrDetalle = pRegBitacora.Detalle.Tables("Detalle").NewRow

            pDrDetalle("Suc_Id") = Me._Cols.Suc_Id
            pDrDetalle("Articulo_Id") = Me._Cols.Articulo_Id
            'Anteriores
            pDrDetalle("Precio1_Ant") = pDr("Precio1")
            ' pDr supplies columns named Precio1..Precio6 and Margen1..Margen6, which are stored
            ' in the _Ant columns of the detail row.
            pDrDetalle("Precio2_Ant") = pDr("Precio2")
            pDrDetalle("Precio3_Ant") = pDr("Precio3")
            pDrDetalle("Precio4_Ant") = pDr("Precio4")
            pDrDetalle("Precio5_Ant") = pDr("Precio5")
            pDrDetalle("Precio6_Ant") = pDr("Precio6")

            pDrDetalle("Precio1") = Me._Cols.Precio1
            pDrDetalle("Precio2") = Me._Cols.Precio2
            pDrDetalle("Precio3") = Me._Cols.Precio3
            pDrDetalle("Precio4") = Me._Cols.Precio4
            pDrDetalle("Precio5") = Me._Cols.Precio5
            pDrDetalle("Precio6") = Me._Cols.Precio6

            pDrDetalle("Margen1_Ant") = pDr("Margen1")
            pDrDetalle("Margen2_Ant") = pDr("Margen2")
            pDrDetalle("Margen3_Ant") = pDr("Margen3")
            pDrDetalle("Margen4_Ant") = pDr("Margen4")
            pDrDetalle("Margen5_Ant") = pDr("Margen5")
            pDrDetalle("Margen6_Ant") = pDr("Margen6")

            pDrDetalle("Margen1") = Me._Cols.Margen1
            pDrDetalle("Margen2") = Me._Cols.Margen2
            pDrDetalle("Margen3") = Me._Cols.Margen3
            pDrDetalle("Margen4") = Me._Cols.Margen4
            pDrDetalle("Margen5") = Me._Cols.Margen5
            pDrDetalle("Margen6") = Me._Cols.Margen6

            ' NewRow returns a detached row, so a failure while filling its columns leaves the
            ' Detalle table unchanged; only this Add attaches it.
            pRegBitacora.Detalle.Tables("Detalle").Rows.Add(pDrDetalle)

            Return True

        Catch ex As Exception

            ' Unlike the other methods, the error is only placed in _MsgError and is not saved
            ' through Save_Msg.
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
