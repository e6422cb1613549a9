' Reads a company's sellable articles for one branch and prices them for a customer through a
' working table whose name is held in NombreTablaTemp. List queries Articulo joined with
' Articulo_x_Sucursal, optionally narrowed by article id or by a fuzzy name score, and leaves the
' rows in a DataTable named Articulos. It also copies company, branch and article into Col, which
' ListKey_Articulos uses as its filter when it reads the working table back. ActualizarPrecio,
' ActualizarListaPrecio, ActualizarImpuesto and ActualizarDescuento each rewrite columns of that
' working table in place, so the table must exist and hold every column they name. Each Boolean
' method returns False on failure and leaves the reason in _MsgError.
Imports WELVAVEX.AccesoDatos

Public Class TSolicitudArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Filter record shared across calls: List fills Emp_Id, Suc_Id, Articulo_Id and
    ''' Articulo_Nombre, ListKey_Articulos filters on the first three, and Record_Load overwrites
    ''' them from the first loaded row.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegArticuloXSucursal
    ''' <summary>
    ''' Name of the working table that every Actualizar method updates and ListKey_Articulos reads;
    ''' it starts empty, so the NombreTablaTemp property has to be set before any of those calls.
    ''' </summary>
    Private _NombreTablaTemp As String = String.Empty

    ''' <summary>
    ''' The connection goes to the base class, which exposes it through _Transaccion.Conexion for
    ''' every query and update built here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replaces the filter record with a fresh one and empties the table name, so a later call on
    ''' this instance has neither the old filter nor the old working table.
    ''' </summary>
    Public Sub Finalizar()
        _Cols = New AccesoTablas.TRegArticuloXSucursal
        _NombreTablaTemp = String.Empty
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Returns the live filter record rather than a copy, so a caller can set Emp_Id, Suc_Id and
    ''' Articulo_Id on it directly before ListKey_Articulos; assigning replaces the whole record.
    ''' </summary>
    Public Property Col As AccesoTablas.TRegArticuloXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegArticuloXSucursal)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Must name a table that already holds the columns read and written below, for example
    ''' AxS_Precio, AxS_Precio1 to AxS_Precio6, AxS_Margen1 to AxS_Margen6, Score,
    ''' Impuesto_Porcentaje and Desc_Porcentaje.
    ''' </summary>
    Public Property NombreTablaTemp As String
        Get
            Return _NombreTablaTemp
        End Get
        Set(ByVal value As String)
            _NombreTablaTemp = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the priced rows back from the working table for the company and branch in Col, not
    ''' from pParam. The result replaces _Data's content as a table named Articulos, and an empty
    ''' result still counts as success.
    ''' </summary>
    Public Function ListKey_Articulos(ByVal pParam As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)

            With cmd
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("Articulo_Id"))
                .Selected(New TField("Articulo_Nombre"))
                .Selected(New TField("Articulo_Factor_Unidades"))

                .Selected(New TField("AxS_Precio"))
                .Selected(New TField("Lista_Precio"))
                .Selected(New TField("AxS_Costo_Actual"))
                ' A null Score, tax or discount comes out as 0 under the same column name, so
                ' articles that no update reached still show numbers.
                .Selected(New TIsNull(New TField("Score"), New TValue(0), "Score"))
                .Selected(New TIsNull(New TField("Impuesto_Porcentaje"), New TValue(0), "Impuesto_Porcentaje"))
                .Selected(New TIsNull(New TField("Desc_Porcentaje"), New TValue(0), "Desc_Porcentaje"))
                .Selected(New TField("Es_Suelto"))


                .From(New TFrom(_NombreTablaTemp, True))

                ' Company and branch come from Col, so List, or a direct assignment through Col,
                ' must have set them first.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                ' Keeps only rows priced above zero and strictly above their current cost. For
                ' example, a row with price 120 and cost 100 stays, while price 100 and cost 100
                ' is dropped.
                .Where(New TField("AxS_Precio"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("AxS_Precio"), OperadoresFiltros.Mayor, New TField("AxS_Costo_Actual"))

                ' An empty Articulo_Id leaves the article out of the filter, so every qualifying
                ' article of the branch is returned.
                If _Cols.Articulo_Id <> "" Then
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                End If

                ' Highest Score first, so the closest name matches computed by List come at the
                ' top of the table.
                .OrdenBy(New TField("Score"), TipoOrden.Descendente)

            End With

            ' Open succeeding only means the query ran; the row count then decides _Eof.
            If cmd.Open Then

                If cmd.RowCount > 0 Then
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' An empty read also resets Col, so a repeated call without setting Col again
                    ' filters on whatever Initialize leaves in it.
                    _Cols.Initialize()
                End If

                ' Clear runs before the new table is added, and Record_Load reads the first table
                ' of _Data, so the Articulos table has to be the one that ends up first.
                Me.Clear()
                cmd.Data.TableName = "Articulos"
                _Data.Tables.Add(cmd.Data)

                Return True

            Else
                ' This method stores the query's error text without writing it through Save_Msg,
                ' unlike List and the Actualizar methods.
                _MsgError = cmd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the candidate article list for one company and branch, adding a fuzzy name match when
    ''' pParam.Nombre is given, and stores it as the Articulos table.
    ''' </summary>
    Public Overrides Function List(ByVal pParam As AccesoTablas.ParamFilter) As Boolean
        Try

            ' Copied before the query runs, so even a failed List leaves these filter values in
            ' Col for ListKey_Articulos.
            _Cols.Emp_Id = pParam.Empresa
            _Cols.Suc_Id = pParam.Sucursal
            _Cols.Articulo_Id = pParam.Articulo
            _Cols.Articulo_Nombre = pParam.Nombre

            ' The join type is INNER and it matches only on company and article, so articles with
            ' no Articulo_x_Sucursal row disappear; the branch itself is narrowed by the B.Suc_Id
            ' condition in the WHERE clause.
            Dim LeftJoin As New TJoin(TTipoJoin.INNER, "Articulo_x_Sucursal", "B", True)
            With LeftJoin
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            ' The ELSE value is 1 and the single WHEN maps an empty parent code to 0, so Es_Suelto
            ' is 0 for an article with Articulo_Codigo_Padre '' and 1 for one with any other code.
            ' A NULL parent code never equals '' in a simple CASE and also yields 1.
            Dim Case_Suelto As New TCase(New TField("A", "Articulo_Codigo_Padre"), New TValue(1), "Es_Suelto")
            Case_Suelto.AddWhen(New TValue(""), New TValue(0))

            Dim cmd As New TQuery(_Transaccion.Conexion)
            With cmd
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("B", "Suc_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Factor_Unidades"))
                ' All six price levels and all six margins are returned so that the working table
                ' can carry them; ActualizarPrecio picks among AxS_Precio1 to AxS_Precio6, and the
                ' client branch of ActualizarDescuento picks among AxS_Margen1 to AxS_Margen6.
                .Selected(New TField("B", "AxS_Precio1"))
                .Selected(New TField("B", "AxS_Precio2"))
                .Selected(New TField("B", "AxS_Precio3"))
                .Selected(New TField("B", "AxS_Precio4"))
                .Selected(New TField("B", "AxS_Precio5"))
                .Selected(New TField("B", "AxS_Precio6"))
                .Selected(New TField("B", "AxS_Costo_Actual"))
                .Selected(New TField("B", "AxS_Margen1"))
                .Selected(New TField("B", "AxS_Margen2"))
                .Selected(New TField("B", "AxS_Margen3"))
                .Selected(New TField("B", "AxS_Margen4"))
                .Selected(New TField("B", "AxS_Margen5"))
                .Selected(New TField("B", "AxS_Margen6"))
                .Selected(Case_Suelto)


                .From(New TFrom("Articulo", "A", True))
                .From(LeftJoin)

                ' The company is matched on A and the branch on B, which together with the join
                ' restrict the listed prices to the requested branch.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                ' Only articles active for sale at the branch and not flagged as external services
                ' are listed.
                .Where(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))
                .Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))

                ' A NULL or 0 in Articulo_Venta_Bajo_Costo drops the article, because the
                ' comparison has to be true for the row to stay.
                .Where(New TField("A", "Articulo_Venta_Bajo_Costo"), OperadoresFiltros.Diferente, New TValue(0))

                ' An empty pParam.Articulo lists every qualifying article of the branch.
                If pParam.Articulo <> "" Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))


                ' Without a name there is no CROSS APPLY and therefore no Score column, so the
                ' Score that ListKey_Articulos orders by has to come from a List that ran with a
                ' name. The field text carries a second select item after the comma, a SOUNDEX
                ' code of the article name aliased as SoundexCode.
                If pParam.Nombre <> "" Then
                    'Calcular similitud =>  SELECT dbo.FuzzyMatchString('Mueble para Televisor LIVING 518   Amanerado 61846', A.Articulo_Nombre) AS Score
                    .Selected(New TField("CA", "Score,  SOUNDEX(Articulo_Nombre) AS SoundexCode"))
                    ' The search text goes straight into the SQL literal with each single quote
                    ' doubled, so a name like D'Or becomes 'D''Or' and the literal stays closed.
                    ' The CROSS APPLY computes one Score per article row.
                    .CrossApply(New TCrossApply("SELECT dbo.FuzzyMatchString('" & pParam.Nombre.Replace("'", "''") & "', A.Articulo_Nombre) AS Score", "CA"))
                    ' The minimum score is 70 percent of the search text's length, rounded to the
                    ' nearest integer by Convert.ToInt32. For example, 10 characters require 7, 6
                    ' characters give 4.2 and require 4, and 8 characters give 5.6 and require 6.
                    .Where(New TField("CA", "Score"), OperadoresFiltros.MayorOIgual, New TValue(Convert.ToInt32((pParam.Nombre.Length * 0.70))))
                End If

            End With

            ' As in ListKey_Articulos, zero rows still return True; callers must check _Eof to
            ' tell an empty list from a full one.
            If cmd.Open Then

                If cmd.RowCount > 0 Then
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No se encontraron artículos relacionados"
                End If

                Me.Clear()
                cmd.Data.TableName = "Articulos"
                _Data.Tables.Add(cmd.Data)

                Return True

            Else
                ' Query failures are logged with the source text List, while exceptions below are
                ' logged with the exception's own source.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "List")
                _MsgError = cmd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sets AxS_Precio in the working table to one of the six price levels, chosen per row by
    ''' nested CASE expressions. A branch price type wins when the company parameter
    ''' Utiliza_Tipo_Precio_Sucursal is 'SI'. Otherwise the price level of a discount is used when
    ''' Descuento_Precio_Default is 1, and in every remaining case the client's own price level is
    ''' used. Any level outside 1 to 6 falls back to AxS_Precio1.
    ''' </summary>
    Function ActualizarPrecio(ByVal pParam As AccesoTablas.ParamFilter) As Boolean

        Try

            ' CASE on the branch parameter's value: 1 to 6 pick AxS_Precio1 to AxS_Precio6, and
            ' anything else falls back to AxS_Precio1, so a value of 9 still prices at level 1.
            Dim Precio As New TCase(New TField("B", "Parametro_Valor"), New TField("T", "AxS_Precio1"))
            With Precio
                .AddWhen(New TValue(1), New TField("T", "AxS_Precio1"))
                .AddWhen(New TValue(2), New TField("T", "AxS_Precio2"))
                .AddWhen(New TValue(3), New TField("T", "AxS_Precio3"))
                .AddWhen(New TValue(4), New TField("T", "AxS_Precio4"))
                .AddWhen(New TValue(5), New TField("T", "AxS_Precio5"))
                .AddWhen(New TValue(6), New TField("T", "AxS_Precio6"))

            End With

            '-------------------------- Para el pedido se realiza distinto 
            Dim Case_ClienteSoloUnPrecio As New TCase(New TField("C", "Cliente_Precio"), New TField("T", "AxS_Precio1"))
            ' The same mapping driven by the client's Cliente_Precio, for example Cliente_Precio 4
            ' gives AxS_Precio4.
            With Case_ClienteSoloUnPrecio
                .AddWhen(New TValue(1), New TField("T", "AxS_Precio1"))
                .AddWhen(New TValue(2), New TField("T", "AxS_Precio2"))
                .AddWhen(New TValue(3), New TField("T", "AxS_Precio3"))
                .AddWhen(New TValue(4), New TField("T", "AxS_Precio4"))
                .AddWhen(New TValue(5), New TField("T", "AxS_Precio5"))
                .AddWhen(New TValue(6), New TField("T", "AxS_Precio6"))
            End With

            '----------------  Descuento 
            Dim Case_Descuento_Precio As New TCase(New TField("T", "Descuento_Precio"), New TField("T", "AxS_Precio1"))
            ' The same mapping driven by the working table's Descuento_Precio, which
            ' ActualizarDescuento writes; it only reflects a discount if that update ran before
            ' this one.
            With Case_Descuento_Precio
                .AddWhen(New TValue(1), New TField("T", "AxS_Precio1"))
                .AddWhen(New TValue(2), New TField("T", "AxS_Precio2"))
                .AddWhen(New TValue(3), New TField("T", "AxS_Precio3"))
                .AddWhen(New TValue(4), New TField("T", "AxS_Precio4"))
                .AddWhen(New TValue(5), New TField("T", "AxS_Precio5"))
                .AddWhen(New TValue(6), New TField("T", "AxS_Precio6"))
            End With

            ' A searched CASE with no tested field: when Descuento_Precio_Default is 1 the
            ' discount's price level is used, otherwise the client's.
            Dim Case_Descuento As New TCase(Nothing, Case_ClienteSoloUnPrecio)
            With Case_Descuento
                .AddWhen(New TField("T", "Descuento_Precio_Default"), OperadoresFiltros.Igual, New TValue(1), Case_Descuento_Precio)
            End With

            ' The outermost choice, for example with Parametro_Valor 'NO',
            ' Descuento_Precio_Default 1 and Descuento_Precio 3, the row gets AxS_Precio3.
            Dim Case_Utilizatiposucursal As New TCase(Nothing, Case_Descuento)
            With Case_Utilizatiposucursal
                .AddWhen(New TField("A", "Parametro_Valor"), OperadoresFiltros.Igual, New TValue("SI"), Precio)
            End With


            ' All three joins are INNER and are narrowed in the WHERE clause to one parameter row,
            ' one branch parameter row and one client, so if any of them is missing no row of the
            ' working table is updated.
            Dim Armado_LeftJoin_Param As New TJoin(TTipoJoin.INNER, "Parametro", "A", True)
            With Armado_LeftJoin_Param
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            End With

            Dim Armado_LeftJoin_ParamSuc As New TJoin(TTipoJoin.INNER, "Parametro_Sucursal", "B", True)
            With Armado_LeftJoin_ParamSuc
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("T", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            End With

            Dim Armado_LeftJoin_Clientes As New TJoin(TTipoJoin.INNER, "Cliente", "C", True)
            With Armado_LeftJoin_Clientes
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

            End With


            ' Built as UPDATE ... FROM with the working table aliased as T, so the CASE can read
            ' T's own price columns together with A, B and C.
            Dim Cmd_Update_Precios As New TUpdate(_Transaccion.Conexion)
            With Cmd_Update_Precios
                .Table = _NombreTablaTemp
                .SetValue("AxS_Precio", Case_Utilizatiposucursal)

                .From(New TFrom(_NombreTablaTemp, "T", True))
                .From(Armado_LeftJoin_Param)
                .From(Armado_LeftJoin_ParamSuc)
                .From(Armado_LeftJoin_Clientes)

                ' Cliente is joined on company only; this condition is what ties the update to the
                ' single client in pParam.
                .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))
                .Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Utiliza_Tipo_Precio_Sucursal"))
                .Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Tipo_Precio_Sucursal"))
            End With

            ' Execute returning True only means the statement ran; it can still have touched no
            ' rows.
            If Cmd_Update_Precios.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd_Update_Precios.MSG_Error, "ActualizarPrecio")
                _MsgError = Cmd_Update_Precios.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces AxS_Precio and Lista_Precio with the detail price of any price list assigned to the
    ''' client that is active and current. Articles not in such a list keep their price, and because
    ''' this and ActualizarPrecio both write AxS_Precio, whichever runs later decides the value.
    ''' </summary>
    Function ActualizarListaPrecio(ByVal pParam As AccesoTablas.ParamFilter) As Boolean

        Try


            ' The detail row is matched to the working row by company and article; the list header
            ' and the client assignment are then reached through ListaP_id.
            Dim LeftJoin_PVDetalle As New TJoin(TTipoJoin.INNER, "PV_Lista_Precios_Detalle", "A", True)
            With LeftJoin_PVDetalle
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim LeftJoin_PVCliente As New TJoin(TTipoJoin.INNER, "PV_Lista_Precios_Clientes", "B", True)
            With LeftJoin_PVCliente
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TField("B", "ListaP_id"))
            End With

            Dim LeftJoin_PVListaPrecio As New TJoin(TTipoJoin.INNER, "PV_Lista_Precios_Encabezado", "C", True)
            With LeftJoin_PVListaPrecio
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TField("C", "ListaP_id"))
            End With

            Dim Cmd_Update_Precios As New TUpdate(_Transaccion.Conexion)
            With Cmd_Update_Precios
                .Table = _NombreTablaTemp
                ' Both columns get the same list price, so ListKey_Articulos shows Lista_Precio
                ' equal to AxS_Precio for articles a list reached.
                .SetValue("AxS_Precio", New TField("A", "Detalle_Precio"))
                .SetValue("Lista_Precio", New TField("A", "Detalle_Precio"))

                .From(New TFrom(_NombreTablaTemp, "T", True))
                .From(LeftJoin_PVDetalle)
                .From(LeftJoin_PVCliente)
                .From(LeftJoin_PVListaPrecio)


                ' When more than one current list holds the same article for this client, the
                ' statement itself sets no order among them.
                .Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))
                ' Both bounds are inclusive and compared against the current local date and time,
                ' not just the date.
                .Where(New TField("C", "ListaP_Desde"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("C", "ListaP_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(Now))
                .Where(New TField("C", "ListaP_Activa"), OperadoresFiltros.Igual, New TValue(1))

            End With

            If Cmd_Update_Precios.Execute() Then
                Return True
            Else
                ' Failures here are logged under the source text ActualizarPrecio, the same text
                ' the price update uses.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd_Update_Precios.MSG_Error, "ActualizarPrecio")
                _MsgError = Cmd_Update_Precios.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sets Impuesto_Porcentaje per article to the sum of every sales tax that the branch applies
    ''' to it. A grouped query computes the sums first, and then one UPDATE per result row writes
    ''' them. Articles with no applicable tax are not updated.
    ''' </summary>
    Function ActualizarImpuesto(ByVal pParam As AccesoTablas.ParamFilter) As Boolean

        Try

            ' Impuesto_Articulo lists the taxes of an article, and Impuesto_Sucursal keeps only
            ' those configured for a branch, filtered below to pParam.Sucursal.
            Dim LeftJoin_ImpuestoArt As New TJoin(TTipoJoin.INNER, "Impuesto_Articulo", "A", True)
            With LeftJoin_ImpuestoArt
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim LeftJoin_Impuesto_To_Suc As New TJoin(TTipoJoin.INNER, "Impuesto_Sucursal", "B", True)
            With LeftJoin_Impuesto_To_Suc
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Impuesto_id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_id"))
            End With

            Dim cmd_Impuesto As New TQuery(_Transaccion.Conexion)
            With cmd_Impuesto
                .Selected(New TField("B", "Emp_Id"))
                .Selected(New TField("B", "Suc_Id"))
                .Selected(New TField("T", "Articulo_Id"))

                ' Sums percentages per company, branch and article. For example, an article
                ' carrying taxes of 13 and 2 at the branch gets Sum_Impuesto 15.
                .Selected(New TSum(New TField("B", "Impuesto_Porcentaje"), "Sum_Impuesto"))

                .From(New TFrom(_NombreTablaTemp, "T", True))
                .From(LeftJoin_ImpuestoArt)
                .From(LeftJoin_Impuesto_To_Suc)

                ' The company is tested on T and the branch on B, so the branch configuration
                ' decides which taxes count.
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

                ' Grouping on company, branch and article yields one row per article, which the
                ' loop below turns into one UPDATE each.
                .GroupBy("B", "Emp_Id")
                .GroupBy("B", "Suc_Id")
                .GroupBy("T", "Articulo_Id")

            End With


            ' If the query fails the method still reaches Return True; only a failed UPDATE or an
            ' exception returns False.
            If cmd_Impuesto.Open Then

                If cmd_Impuesto.RowCount > 0 Then

                    ' One command object is reused; Clear at the top of each pass drops the
                    ' previous row's SET and WHERE, so each statement carries only this row's
                    ' article.
                    Dim cmd_Update_Impuesto As New TUpdate(_Transaccion.Conexion)

                    For Each Row As DataRow In cmd_Impuesto.Data.Rows

                        With cmd_Update_Impuesto
                            .Clear()
                            .Table = _NombreTablaTemp

                            .SetValue("Impuesto_Porcentaje", New TValue(Row("Sum_Impuesto")))

                            ' The working rows are matched on pParam's company and branch rather
                            ' than on the queried B columns, which the query's WHERE already made
                            ' equal.
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Row("Articulo_Id")))

                        End With

                        ' Throwing sends control to the Catch, so the remaining rows are skipped,
                        ' and the rows already updated are not undone by this method.
                        If Not cmd_Update_Impuesto.Execute() Then
                            Throw New Exception(cmd_Update_Impuesto.MSG_Error)
                        End If

                    Next
                End If

            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the best automatic discount for each article of the working table into
    ''' Desc_Porcentaje, together with Descuento_Precio and Descuento_Precio_Default. Four queries
    ''' collect candidates: per article, per category and subcategory, per department, and the
    ''' client's own discount. A UNION of them is grouped to keep the highest amount per article,
    ''' and a single UPDATE joins that result back to the working table.
    ''' </summary>
    Function ActualizarDescuento(ByVal pParam As AccesoTablas.ParamFilter, ByVal pCliente As AccesoTablas.TRegCliente) As Boolean
        Try

            ' Shared by the first three queries: a discount only counts if
            ' Descuento_Venta_Sucursal enables it for pParam.Sucursal.
            Dim Sub_Join_Descuento_Sucursal As New TJoin(TTipoJoin.INNER, "Descuento_Venta_Sucursal", "S", True)
            With Sub_Join_Descuento_Sucursal
                .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("DV", "Descuento_Id"), OperadoresFiltros.Igual, New TField("S", "Descuento_Id"))
            End With

            ' Reaches Articulo through T.Articulo_Id, so the category and department queries add
            ' it after their T join; it supplies Categoria_Id, SubCategoria_Id and Depto_Id.
            Dim InnerJoin_Articulo As New TJoin(TTipoJoin.INNER, "Articulo", "AR", True)
            With InnerJoin_Articulo
                .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("AR", "Emp_Id"))
                .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AR", "Articulo_Id"))

            End With


            '----------------------------------------------------------------------------------

            Dim Union As New TUnion(_Transaccion.Conexion)


            '-------------  Descuentos que se aplican al articulo 
            Dim cmd_Descuento_Articulo As New TQuery(_Transaccion.Conexion)
            ' All four queries must return the same five columns in the same order, Emp_Id,
            ' Articulo_Id, Descuento_Precio, Descuento_Precio_Default and Descuento_Monto, because
            ' they are stacked by the UNION below.
            Dim cmd_Descuento_Categoria As New TQuery(_Transaccion.Conexion)
            Dim cmd_Descuento_Departamento As New TQuery(_Transaccion.Conexion)
            Dim cmd_Descuento_Cliente As New TQuery(_Transaccion.Conexion)


            ' When Descuento_Global is 1, the amount is the per-article Descuento_Porcentaje from
            ' A, and when it is 0 it is the header's Descuento_Monto. The expression is named
            ' Descuento_Monto so that it lines up with the other UNION branches.
            Dim Case_PorcentajeContado = New TCase(New TField("DV", "Descuento_Global"), "Descuento_Monto")
            With Case_PorcentajeContado
                .AddWhen(New TValue(1), New TField("A", "Descuento_Porcentaje"))
                .AddWhen(New TValue(0), New TField("DV", "Descuento_Monto"))
            End With

            ' Candidates from discounts that list the article itself in Descuento_Venta_Articulo.
            With cmd_Descuento_Articulo

                .Selected(New TField("DV", "Emp_Id"))
                .Selected(New TField("T", "Articulo_Id"))
                .Selected(New TField("DV", "Descuento_Precio"))
                .Selected(New TField("DV", "Descuento_Precio_Default"))

                .Selected(Case_PorcentajeContado)

                .From(New TFrom("Descuento_Venta", "DV", True))
                .From(Sub_Join_Descuento_Sucursal)

                Dim Join_Articulo As New TJoin(TTipoJoin.INNER, "Descuento_Venta_Articulo", "A", True)
                With Join_Articulo
                    .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("DV", "Descuento_Id"), OperadoresFiltros.Igual, New TField("A", "Descuento_Id"))
                End With
                .From(Join_Articulo)

                ' A LEFT join, but the WHERE clause on T.Emp_Id removes every row without a
                ' matching working-table article, so only articles in the working table get
                ' candidates.
                Dim Join_Temp As New TJoin(TTipoJoin.LEFT, _NombreTablaTemp, "T", True)
                With Join_Temp
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("T", "Articulo_Id"))
                End With
                .From(Join_Temp)

                Dim Join_Excluido As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Articulo_Excluido", "DVAE", True)
                With Join_Excluido
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Descuento_Id"))
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Articulo_Id"))
                End With
                .From(Join_Excluido)

                ' Both client joins are LEFT joins, so a missing match leaves VC or TC null
                ' instead of dropping the row; the raw conditions below then decide with that
                ' null.
                Dim Join_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Cliente", "VC", True)
                With Join_Cliente
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("VC", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("VC", "Descuento_Id"))
                    .Where(New TField("VC", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))
                End With
                .From(Join_Cliente)

                Dim Join_Tipo_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Tipo_Cliente", "TC", True)
                With Join_Tipo_Cliente
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("TC", "Emp_Id"))
                    .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("TC", "Descuento_Id"))
                    .Where(New TField("TC", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))
                End With
                .From(Join_Tipo_Cliente)

                ' These filters repeat in every discount query: positive id, not Express, applied
                ' automatically, today within the date range, the current time within the hour
                ' range, and today's day flag set.
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("DV", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                .Where(New TField("DV", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
                .Where(New TField("DV", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
                ' DayOfWeek numbers Monday to Saturday as 1 to 6 and Sunday as 0, which is mapped
                ' to 7. For example, a Wednesday tests Descuento_Dia3 and a Sunday tests
                ' Descuento_Dia7.
                .Where(New TField("DV", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))
                ' DVAE is left-joined per discount and article: articles listed in
                ' Descuento_Venta_Articulo_Excluido take no discount.
                .Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
                ' The field text, the equality operator and ' 0 )' join into
                ' ((Descuento_Aplica_Cliente=1 AND VC.Cliente_Id IS NOT NULL) OR
                ' Descuento_Aplica_Cliente = 0). A discount limited to listed clients therefore
                ' applies only when this client is listed, and an unlimited one applies to
                ' everybody.
                .Where(New TField("", "(( Descuento_Aplica_Cliente=1 AND VC.Cliente_Id IS NOT NULL) OR Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))
                ' The same rule for client types, using pCliente.Tipo_Id through the TC join.
                .Where(New TField("", "(( Descuento_Aplica_Tipo_Cliente=1 AND TC.Tipo_Cliente_Id IS NOT NULL) OR Descuento_Aplica_Tipo_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))


            End With

            ' Candidates from discounts defined by category and subcategory of the article;
            ' several matching discounts collapse to their highest Porcentaje_Contado per article
            ' and price setting.
            With cmd_Descuento_Categoria

                .Selected(New TField("DV", "Emp_Id"))
                .Selected(New TField("T", "Articulo_Id"))
                .Selected(New TField("DV", "Descuento_Precio"))
                .Selected(New TField("DV", "Descuento_Precio_Default"))

                .Selected(New TMax(New TField("C", "Porcentaje_Contado"), "Descuento_Monto"))


                .From(New TFrom("Descuento_Venta", "DV", True))
                .From(Sub_Join_Descuento_Sucursal)

                ' Joined on company only, so each discount first meets every article of the
                ' working table; the category join below then keeps just the articles whose
                ' category and subcategory both match.
                Dim Join_Temp As New TJoin(TTipoJoin.INNER, _NombreTablaTemp, "T", True)
                With Join_Temp
                    .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
                End With
                .From(Join_Temp)
                .From(InnerJoin_Articulo)

                ' An article in category 4 and subcategory 2 matches only rows with Categoria_Id 4
                ' and SubCategoria_Id 2; a match on the category alone is not enough.
                Dim Join_Categoria As New TJoin(TTipoJoin.INNER, "Descuento_Venta_Categoria", "C", True)
                With Join_Categoria
                    .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("DV", "Descuento_Id"), OperadoresFiltros.Igual, New TField("C", "Descuento_Id"))
                    .Where(New TField("AR", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
                    .Where(New TField("AR", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C", "SubCategoria_Id"))
                End With
                .From(Join_Categoria)

                ' The exclusion test uses T.Articulo_Id here because this discount has no
                ' per-article row of its own.
                Dim Join_Excluido As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Articulo_Excluido", "DVAE", True)
                With Join_Excluido
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Emp_Id"))
                    .Where(New TField("C", "Descuento_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Descuento_Id"))
                    .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Articulo_Id"))
                End With
                .From(Join_Excluido)

                Dim Join_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Cliente", "VC", True)
                With Join_Cliente
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("VC", "Emp_Id"))
                    .Where(New TField("C", "Descuento_Id"), OperadoresFiltros.Igual, New TField("VC", "Descuento_Id"))
                    .Where(New TField("VC", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))
                End With
                .From(Join_Cliente)

                Dim Join_Tipo_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Tipo_Cliente", "TC", True)
                With Join_Tipo_Cliente
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("TC", "Emp_Id"))
                    .Where(New TField("C", "Descuento_Id"), OperadoresFiltros.Igual, New TField("TC", "Descuento_Id"))
                    .Where(New TField("TC", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))
                End With
                .From(Join_Tipo_Cliente)

                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("DV", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                .Where(New TField("DV", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
                .Where(New TField("DV", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
                .Where(New TField("DV", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
                .Where(New TField("", "(( Descuento_Aplica_Cliente=1 AND VC.Cliente_Id IS NOT NULL)  OR Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))
                .Where(New TField("", "(( Descuento_Aplica_Tipo_Cliente=1 AND TC.Tipo_Cliente_Id IS NOT NULL) OR Descuento_Aplica_Tipo_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))

                ' Descuento_Precio and Descuento_Precio_Default are grouped too, so the same
                ' article can yield one row for each distinct pair of these values.
                .GroupBy("DV", "Emp_Id")
                .GroupBy("T", "Articulo_Id")
                .GroupBy("DV", "Descuento_Precio")
                .GroupBy("DV", "Descuento_Precio_Default")


            End With


            ' Candidates from discounts defined by department, matched on the article's Depto_Id;
            ' the header's Descuento_Monto is returned as it is, without grouping.
            With cmd_Descuento_Departamento

                .Selected(New TField("DV", "Emp_Id"))
                .Selected(New TField("T", "Articulo_Id"))
                .Selected(New TField("DV", "Descuento_Precio"))
                .Selected(New TField("DV", "Descuento_Precio_Default"))
                ' The amount comes from the discount header, unlike the article query, which can
                ' take a per-article percentage.
                .Selected(New TField("DV", "Descuento_Monto"))

                .From(New TFrom("Descuento_Venta", "DV", True))
                .From(Sub_Join_Descuento_Sucursal)

                ' A LEFT join again; the WHERE condition on T.Emp_Id keeps only articles present
                ' in the working table.
                Dim Join_Temp As New TJoin(TTipoJoin.LEFT, _NombreTablaTemp, "T", True)
                With Join_Temp
                    .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
                End With
                .From(Join_Temp)
                .From(InnerJoin_Articulo)

                Dim Join_Departamento As New TJoin(TTipoJoin.INNER, "Descuento_Venta_Departamento", "D", True)
                With Join_Departamento
                    .Where(New TField("DV", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("DV", "Descuento_Id"), OperadoresFiltros.Igual, New TField("D", "Descuento_Id"))
                    .Where(New TField("AR", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))
                End With
                .From(Join_Departamento)

                Dim Join_Excluido As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Articulo_Excluido", "DVAE", True)
                With Join_Excluido
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Emp_Id"))
                    .Where(New TField("D", "Descuento_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Descuento_Id"))
                    .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Articulo_Id"))
                End With
                .From(Join_Excluido)

                Dim Join_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Cliente", "VC", True)
                With Join_Cliente
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("VC", "Emp_Id"))
                    .Where(New TField("D", "Descuento_Id"), OperadoresFiltros.Igual, New TField("VC", "Descuento_Id"))
                    .Where(New TField("VC", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))
                End With
                .From(Join_Cliente)

                Dim Join_Tipo_Cliente As New TJoin(TTipoJoin.LEFT, "Descuento_Venta_Tipo_Cliente", "TC", True)
                With Join_Tipo_Cliente
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("TC", "Emp_Id"))
                    .Where(New TField("D", "Descuento_Id"), OperadoresFiltros.Igual, New TField("TC", "Descuento_Id"))
                    .Where(New TField("TC", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))
                End With
                .From(Join_Tipo_Cliente)

                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("DV", "Descuento_id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                .Where(New TField("DV", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                .Where(New TField("DV", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
                .Where(New TField("DV", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
                .Where(New TField("DV", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
                .Where(New TField("DV", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                .Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)

                .Where(New TField("", "(( Descuento_Aplica_Cliente=1 AND VC.Cliente_Id IS NOT NULL) OR Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))
                .Where(New TField("", "(( Descuento_Aplica_Tipo_Cliente=1 AND TC.Tipo_Cliente_Id IS NOT NULL) OR Descuento_Aplica_Tipo_Cliente"), OperadoresFiltros.Igual, New TField("", " 0 )"))

            End With

            ' The client's own standing discount, Cliente_Descuento, offered for each article of
            ' the working table whose margin reaches the client's minimum Cliente_Utilidad.
            With cmd_Descuento_Cliente

                .Selected(New TField("T", "Emp_Id"))
                .Selected(New TField("T", "Articulo_Id"))
                ' Constant zeros fill the two price-setting columns, so a client-only discount
                ' never sets Descuento_Precio_Default to 1.
                .Selected(New TField("", 0, "Descuento_Precio"))
                .Selected(New TField("", 0, "Descuento_Precio_Default"))
                ' The Cliente join requires both the client id and the client type to match
                ' pCliente and a positive discount; otherwise this query contributes no rows.
                .Selected(New TField("C", "Cliente_Descuento", "Descuento_Monto"))

                .From(New TFrom(_NombreTablaTemp, "T", True))

                Dim Join_Cliente As New TJoin(TTipoJoin.INNER, "Cliente", "C", True)
                With Join_Cliente
                    .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))
                    .Where(New TField("C", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))
                    .Where(New TField("C", "Cliente_Descuento"), OperadoresFiltros.Mayor, New TValue(0))
                End With
                .From(Join_Cliente)

                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

                ' Picks the margin at the client's price level, for example Cliente_Precio 2 reads
                ' AxS_Margen2; a level outside 1 to 6 gives 0.
                Dim Case_ClienteSoloUnPrecio As New TCase(New TField("C", "Cliente_Precio"), New TValue(0))
                With Case_ClienteSoloUnPrecio
                    .AddWhen(New TValue(1), New TField("T", "AxS_Margen1"))
                    .AddWhen(New TValue(2), New TField("T", "AxS_Margen2"))
                    .AddWhen(New TValue(3), New TField("T", "AxS_Margen3"))
                    .AddWhen(New TValue(4), New TField("T", "AxS_Margen4"))
                    .AddWhen(New TValue(5), New TField("T", "AxS_Margen5"))
                    .AddWhen(New TValue(6), New TField("T", "AxS_Margen6"))
                End With

                ' Articles with a cost of zero or less count as 100 percent margin. Otherwise the
                ' margin of the client's level is used, for example a margin of 25 against a
                ' Cliente_Utilidad of 30 excludes the article, while 35 includes it.
                Dim Utilidad As New TCase(Nothing, New TValue(100), "Utilidad")
                With Utilidad
                    .AddWhen(New TField("T", "AxS_Costo_Actual"), OperadoresFiltros.Mayor, New TValue(0), Case_ClienteSoloUnPrecio)
                End With


                .Where(Utilidad, OperadoresFiltros.MayorOIgual, New TField("C", "Cliente_Utilidad"))


            End With

            ' The union is cleared before the four queries are added in order; their column lists
            ' must match position by position.
            Union.Clear()
            Union.AddSql(cmd_Descuento_Articulo)
            Union.AddSql(cmd_Descuento_Categoria)
            Union.AddSql(cmd_Descuento_Departamento)
            Union.AddSql(cmd_Descuento_Cliente)

            ' Keeps the highest amount per company, article and price setting. For example, an
            ' article with 10 from an article discount and 15 from the client discount, both with
            ' Descuento_Precio 0 and Default 0, ends up with 15.
            Dim cmd_Descuento_MayorMenor As New TQuery(_Transaccion.Conexion)
            With cmd_Descuento_MayorMenor
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Articulo_Id"))
                .Selected(New TField("Descuento_Precio_Default"))
                .Selected(New TField("Descuento_Precio"))
                .Selected(New TMax(New TField("Descuento_Monto"), "Descuento_Monto"))

                .From(New TFrom(Union, "tmp"))

                .GroupBy("tmp", "Emp_Id")
                .GroupBy("tmp", "Articulo_Id")
                .GroupBy("tmp", "Descuento_Precio")
                .GroupBy("tmp", "Descuento_Precio_Default")

            End With

            ' The derived table is joined on company and article only, so an article with several
            ' rows in tmp2 meets all of them in the UPDATE.
            Dim Sub_Join_Descuento As New TJoin(TTipoJoin.INNER, cmd_Descuento_MayorMenor, "tmp2")
            With Sub_Join_Descuento
                .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("tmp2", "Emp_Id"))
                .Where(New TField("T", "Articulo_Id"), OperadoresFiltros.Igual, New TField("tmp2", "Articulo_Id"))
            End With


            ' The update touches only working rows that have a candidate; articles with no
            ' discount keep their previous discount columns.
            Dim Cmd_Update_Descuento As New TUpdate(_Transaccion.Conexion)
            Cmd_Update_Descuento.Clear()

            With Cmd_Update_Descuento
                .Table = _NombreTablaTemp
                .From(New TFrom(_NombreTablaTemp, "T", True))

                ' Besides the amount, the chosen price level and its default flag are written, and
                ' ActualizarPrecio reads both when it runs afterwards.
                .SetValue("Desc_Porcentaje", New TField("tmp2", "Descuento_Monto"))
                .SetValue("Descuento_Precio_Default", New TField("tmp2", "Descuento_Precio_Default"))
                .SetValue("Descuento_Precio", New TField("tmp2", "Descuento_Precio"))

                .From(Sub_Join_Descuento)

            End With

            ' Only this method clears _MsgError on success, so a message from an earlier failed
            ' call does not linger.
            If Cmd_Update_Descuento.Execute() Then
                _MsgError = String.Empty
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd_Update_Descuento.MSG_Error, "ActualizarDescuento")
                _MsgError = Cmd_Update_Descuento.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires _Data to hold at least one table with at least one row. A DBNull in Emp_Id, Suc_Id
    ''' or Articulo_Id makes its CType conversion fail.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row of the first table is read, so after ListKey_Articulos that is the
        ' article with the highest Score.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(.Item("Emp_Id"), Int32)
            _Cols.Suc_Id = CType(.Item("Suc_Id"), Int32)
            _Cols.Articulo_Id = CType(.Item("Articulo_Id"), String)

        End With
    End Sub


    ''' <summary>
    ''' Always returns 1; no identity value is read from the database.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
