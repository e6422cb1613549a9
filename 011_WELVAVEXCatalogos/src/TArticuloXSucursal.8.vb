' Keeps the per-branch price and margin rows in Articulo_X_Sucursal in step between an article and
' the linked child article named by its Codigo_Hijo, and logs child price changes in
' Inv_Bitacora_Ent_Cambio_Precio. One method writes the margins and prices held in _Cols straight
' onto the article's own branch row. The others copy the same margins onto the child's branch row
' and divide each price by the article's Factor_Unitario, taking the child code and factor either
' from a fresh TArticulo lookup or from a DataRow the caller supplies. The log method reads the
' child's current branch row as its previous values, so it must run before the child row is
' updated if those columns are to hold the prior prices. Every method runs its queries on
' _Transaccion.Conexion and reports failure by returning False, after storing the message in
' _MsgError and passing it to Save_Msg.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PRECIO
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable


        ''' <summary>
        ''' Writes one log row for the child article in the current branch, pairing its stored
        ''' prices and cost with the new values from _Cols. Returns True without writing when the
        ''' article is not found, has no child code, or its child does not inherit price. Any
        ''' failure is caught and turns into False. pUsuario_Id defaults to -1 when the caller
        ''' passes no user.
        ''' </summary>
        Private Function Inserta_Bitacora_Cambio_Precios_Hijo(ByVal pDocumentoTipo As String, Optional ByVal pUsuario_Id As Int32 = -1) As Boolean
            Try


                ' The article is reloaded by company and article id to get Codigo_Hijo,
                ' Hijo_Hereda_Precio and Factor_Unitario; if ListKey finds nothing, this method
                ' still returns True.
                Dim M As New TArticulo(_Transaccion.Conexion)
                M.Col.Emp_Id = _Cols.Emp_Id
                M.Col.Articulo_Id = _Cols.Articulo_Id
                If (M.ListKey) Then
                    If (M.Col.Codigo_Hijo <> "" And M.Col.Hijo_Hereda_Precio) Then
                        'INSERTO EN BITACORA DE CAMBIO DE PRECIO
                        Dim oParame As TRegParamEmpresa = Nothing
                        Dim S_Costo_Por_Sucursal As String = ""
                        Dim S_Precio_Por_Sucursal As String = ""
                        Dim Parame As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                        ' If the company parameters fail to load, both flags stay as empty strings
                        ' and the log row is still written with them.
                        If (Parame.Load(_Cols.Emp_Id)) Then
                            oParame = Parame.Param
                            S_Costo_Por_Sucursal = IIf(oParame.Costo_X_Sucursal, "SI", "NO")
                            S_Precio_Por_Sucursal = IIf(oParame.Precios_X_Sucursal, "SI", "NO")
                        End If

                        Dim ODatos As New TQuery(_Transaccion.Conexion)
                        Dim Qy As New TInsert(_Transaccion.Conexion)

                        Dim SQL2 As TQuery = ODatos
                        With SQL2
                            .Clear()
                            .Selected(New TAsterisco)
                            .From(New TFrom("Articulo_x_Sucursal", "A"))
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            ' The child's row is fetched before anything here writes to it, so its
                            ' current columns serve as the previous values in the log.
                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(M.Col.Codigo_Hijo))

                        End With

                        If Not ODatos.Open Then Throw New Exception(ODatos.MSG_Error)

                        Qy.Clear()
                        Qy.Table = "Inv_Bitacora_Ent_Cambio_Precio"
                        Qy.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        Qy.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        Qy.Into("Articulo_Id", New TValue(M.Col.Codigo_Hijo))

                        Qy.Into("Documento_Tipo", New TValue(pDocumentoTipo))
                        Qy.Into("Bitacora_Fecha", New TValue(Now))

                        ' Only the first returned row is read; if the child has no row for this
                        ' branch, Rows(0) throws, the insert is skipped and the method returns
                        ' False.
                        Qy.Into("Bitacora_Precio_Fijo", New TValue(ODatos.Data.Rows(0)("AxS_Precio_Fijo")))

                        ' The old cost comes from the stored child row, while the new cost is
                        ' _Cols.Costo_Bruto as given, not divided by the factor.
                        Qy.Into("Bit_Costo_Bruto_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Costo_Bruto")))
                        Qy.Into("Bit_Costo_Bruto", New TValue(_Cols.Costo_Bruto))

                        ' The previous prices are logged as stored on the child row, while the new
                        ' ones below are divided by Factor_Unitario; for example Precio1 = 120
                        ' with a factor of 12 logs Bit_Precio1 = 10.
                        Qy.Into("Bit_Precio1_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio1")))
                        Qy.Into("Bit_Precio2_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio2")))
                        Qy.Into("Bit_Precio3_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio3")))
                        Qy.Into("Bit_Precio4_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio4")))
                        Qy.Into("Bit_Precio5_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio5")))
                        Qy.Into("Bit_Precio6_Ant", New TValue(ODatos.Data.Rows(0)("AxS_Precio6")))

                        'Se calcula el precio unitario para poder guardar el precio correcto
                        Qy.Into("Bit_Precio1", New TValue(_Cols.Precio1 / M.Col.Factor_Unitario))
                        Qy.Into("Bit_Precio2", New TValue(_Cols.Precio2 / M.Col.Factor_Unitario))
                        Qy.Into("Bit_Precio3", New TValue(_Cols.Precio3 / M.Col.Factor_Unitario))
                        Qy.Into("Bit_Precio4", New TValue(_Cols.Precio4 / M.Col.Factor_Unitario))
                        Qy.Into("Bit_Precio5", New TValue(_Cols.Precio5 / M.Col.Factor_Unitario))
                        Qy.Into("Bit_Precio6", New TValue(_Cols.Precio6 / M.Col.Factor_Unitario))

                        ' Margins are logged as they are in _Cols, without the factor division
                        ' that is applied to prices.
                        Qy.Into("Bit_Margen1", New TValue(_Cols.Margen1))
                        Qy.Into("Bit_Margen2", New TValue(_Cols.Margen2))
                        Qy.Into("Bit_Margen3", New TValue(_Cols.Margen3))
                        Qy.Into("Bit_Margen4", New TValue(_Cols.Margen4))
                        Qy.Into("Bit_Margen5", New TValue(_Cols.Margen5))
                        Qy.Into("Bit_Margen6", New TValue(_Cols.Margen6))

                        ' The column named for company receives the per-branch price flag and the
                        ' next one the per-branch cost flag, each as "SI" or "NO" when parameters
                        ' loaded.
                        Qy.Into("Bit_Precio_x_Empresa", New TValue(S_Precio_Por_Sucursal))
                        Qy.Into("Bit_Costo_x_Empresa", New TValue(S_Costo_Por_Sucursal))

                        ' Bit_Ultimo_Costo is the unit cost: a Costo_Bruto of 60 with a factor of
                        ' 12 is stored as 5.
                        Qy.Into("Bit_Ultimo_Costo", New TValue(_Cols.Costo_Bruto / M.Col.Factor_Unitario))

                        Qy.Into("Usuario_Id", New TValue(pUsuario_Id))

                        ' A failed insert is raised as an exception so that it leaves through the
                        ' same catch that logs the error and returns False.
                        If Not Qy.Execute Then Throw New Exception(Qy.MSG_Error)
                    End If
                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the margins, prices, fixed-price flag, active flags, discount limit and update
        ''' time from _Cols onto the article's own branch row, keyed by company, article and branch.
        ''' Prices are stored as given, with no Factor_Unitario division, and no article lookup or
        ''' child check is made. An Execute failure and a thrown exception both end in False with
        ''' _MsgError set.
        ''' </summary>
        Private Function Actualizar_Precio_Margen_Padre() As Boolean
            Try
                With New TUpdate(_Transaccion.Conexion)
                    .Table = "Articulo_X_Sucursal"
                    .SetValue("AxS_Margen1", New TValue(_Cols.Margen1))
                    .SetValue("AxS_Margen2", New TValue(_Cols.Margen2))
                    .SetValue("AxS_Margen3", New TValue(_Cols.Margen3))
                    .SetValue("AxS_Margen4", New TValue(_Cols.Margen4))
                    .SetValue("AxS_Margen5", New TValue(_Cols.Margen5))
                    .SetValue("AxS_Margen6", New TValue(_Cols.Margen6))

                    'SI EL PRCIO DEL PRODUCTO PADRE CAMBIO
                    'ACTUALIZO LOS PRECIOS DEL PRODUCTO PADRE YA QUE AQUI RESPONDE Q ACTUALIZO SUS MARGENES.
                    .SetValue("AxS_Precio1", New TValue(_Cols.Precio1))
                    .SetValue("AxS_Precio2", New TValue(_Cols.Precio2))
                    .SetValue("AxS_Precio3", New TValue(_Cols.Precio3))
                    .SetValue("AxS_Precio4", New TValue(_Cols.Precio4))
                    .SetValue("AxS_Precio5", New TValue(_Cols.Precio5))
                    .SetValue("AxS_Precio6", New TValue(_Cols.Precio6))

                    .SetValue("AxS_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                    .SetValue("AxS_Activo", New TValue(_Cols.Activo))
                    .SetValue("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))
                    .SetValue("AxS_Limite_Desc", New TValue(_Cols.LimiteDesc))
                    ' The timestamp comes from Now on the machine running this code.
                    .SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                    If (.Execute) Then
                        Return True
                    Else
                        Save_Msg(Me, .MSG_Error, "Actualizar_Precio_Margen_Padre")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
           
        End Function

        ''' <summary>
        ''' Copies the margins and per-unit prices from _Cols onto the child article's branch row
        ''' when the article has a child code that inherits price. Unlike the logging method, it
        ''' returns False when the article itself cannot be loaded. It returns True without writing
        ''' when there is no inheriting child.
        ''' </summary>
        Private Function Actualizar_Precio_Margen_Hijo() As Boolean
            Try


                Dim M As New TArticulo(_Transaccion.Conexion)
                M.Col.Emp_Id = _Cols.Emp_Id
                M.Col.Articulo_Id = _Cols.Articulo_Id
                If (M.ListKey) Then
                    'TENGO QUE ACTUALIZAR TODOS LOS MARGENES PARA CADA ARTICULO U UNIDADES
                    'TENGO QUE OBTENER TODAS LAS UNIDADES DEL ARTICULO
                    'ME PARO EN EL ARTICULO PADRE
                    'HAGO EL RECORRIDO DE TODAS LAS UNIDADES DEL MISMO ARTICULO
                    'APLICO EL CALCULO PARA CADA UNA DE LAS UNIDADES    

                    If (M.Col.Codigo_Hijo <> "" And M.Col.Hijo_Hereda_Precio) Then
                        'AL ACTUALIZAR TENGO QUE RECORRER TODAS LAS UNIDADES
                        'DE ACUERDO A LA UNIDAD ACTUAL TENGO QUE DEVOLVER
                        'EL PORCENTAJE DE MARGEN Y HACERLO PARA TODAS LA UNIDADES.
                        With New TUpdate(_Transaccion.Conexion)
                            .Table = "Articulo_X_Sucursal"
                            .SetValue("AxS_Margen1", New TValue(_Cols.Margen1))
                            .SetValue("AxS_Margen2", New TValue(_Cols.Margen2))
                            .SetValue("AxS_Margen3", New TValue(_Cols.Margen3))
                            .SetValue("AxS_Margen4", New TValue(_Cols.Margen4))
                            .SetValue("AxS_Margen5", New TValue(_Cols.Margen5))
                            .SetValue("AxS_Margen6", New TValue(_Cols.Margen6))

                            ' Each price is divided by the parent's Factor_Unitario to get the
                            ' child's unit price: Precio2 = 36 with a factor of 6 stores 6 on the
                            ' child row.
                            .SetValue("AxS_Precio1", New TValue(_Cols.Precio1 / M.Col.Factor_Unitario))
                            .SetValue("AxS_Precio2", New TValue(_Cols.Precio2 / M.Col.Factor_Unitario))
                            .SetValue("AxS_Precio3", New TValue(_Cols.Precio3 / M.Col.Factor_Unitario))
                            .SetValue("AxS_Precio4", New TValue(_Cols.Precio4 / M.Col.Factor_Unitario))
                            .SetValue("AxS_Precio5", New TValue(_Cols.Precio5 / M.Col.Factor_Unitario))
                            .SetValue("AxS_Precio6", New TValue(_Cols.Precio6 / M.Col.Factor_Unitario))

                            .SetValue("AxS_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                            .SetValue("AxS_Activo", New TValue(_Cols.Activo))
                            .SetValue("AxS_Limite_Desc", New TValue(_Cols.LimiteDesc))
                            .SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                            .SetValue("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            ' The filter uses the child code as Articulo_Id, so this targets the
                            ' child's row in the same company and branch, not the row described by
                            ' _Cols.
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(M.Col.Codigo_Hijo))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                            If Not .Execute Then
                                Save_Msg(Me, .MSG_Error, "Actualizar_Precio_Margen_Hijo")
                                _MsgError = .MSG_Error
                                Return False
                            End If
                        End With
                    End If
                Else
                    Return False
                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Overload that takes the child code, inherit flag and factor from a DataRow instead of
        ''' reloading the article; a Nothing row is treated as nothing to do and returns True. pDr
        ''' must carry Articulo_Codigo_Hijo, Articulo_Hereda_Precio and Articulo_Factor_Unitario; a
        ''' missing column throws and is caught as False.
        ''' </summary>
        Private Function Actualizar_Precio_Margen_Hijo(ByVal pDr As DataRow) As Boolean
            Try
                If Not IsNothing(pDr) Then
                    ' Only the child identity, the inherit flag and the factor come from pDr; the
                    ' margins and the prices being divided still come from _Cols.
                    If (pDr("Articulo_Codigo_Hijo") <> "" And pDr("Articulo_Hereda_Precio")) Then
                        'AL ACTUALIZAR TENGO QUE RECORRER TODAS LAS UNIDADES
                        'DE ACUERDO A LA UNIDAD ACTUAL TENGO QUE DEVOLVER
                        'EL PORCENTAJE DE MARGEN Y HACERLO PARA TODAS LA UNIDADES.
                        With New TUpdate(_Transaccion.Conexion)
                            .Table = "Articulo_X_Sucursal"
                            .SetValue("AxS_Margen1", New TValue(_Cols.Margen1))
                            .SetValue("AxS_Margen2", New TValue(_Cols.Margen2))
                            .SetValue("AxS_Margen3", New TValue(_Cols.Margen3))
                            .SetValue("AxS_Margen4", New TValue(_Cols.Margen4))
                            .SetValue("AxS_Margen5", New TValue(_Cols.Margen5))
                            .SetValue("AxS_Margen6", New TValue(_Cols.Margen6))

                            ' Same division as the parameterless overload, using the row's factor:
                            ' Precio1 = 100 with an Articulo_Factor_Unitario of 4 stores 25.
                            .SetValue("AxS_Precio1", New TValue(_Cols.Precio1 / pDr("Articulo_Factor_Unitario")))
                            .SetValue("AxS_Precio2", New TValue(_Cols.Precio2 / pDr("Articulo_Factor_Unitario")))
                            .SetValue("AxS_Precio3", New TValue(_Cols.Precio3 / pDr("Articulo_Factor_Unitario")))
                            .SetValue("AxS_Precio4", New TValue(_Cols.Precio4 / pDr("Articulo_Factor_Unitario")))
                            .SetValue("AxS_Precio5", New TValue(_Cols.Precio5 / pDr("Articulo_Factor_Unitario")))
                            .SetValue("AxS_Precio6", New TValue(_Cols.Precio6 / pDr("Articulo_Factor_Unitario")))

                            .SetValue("AxS_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                            .SetValue("AxS_Activo", New TValue(_Cols.Activo))
                            .SetValue("AxS_Limite_Desc", New TValue(_Cols.LimiteDesc))
                            .SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                            .SetValue("AxS_Activo_Venta", New TValue(_Cols.Activo_Venta))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pDr("Articulo_Codigo_Hijo")))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                            ' On failure the message goes to Save_Msg under the same method name
                            ' as the other overload, so the log does not tell the two apart.
                            If Not .Execute Then
                                Save_Msg(Me, .MSG_Error, "Actualizar_Precio_Margen_Hijo")
                                _MsgError = .MSG_Error
                                Return False
                            End If
                        End With
                    End If
                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


End Class
