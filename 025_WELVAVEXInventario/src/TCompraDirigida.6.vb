' Writes a directed purchase to the database over the current transaction's connection: a header
' row, its detail lines, and per-line discount and tax rows. There are two paths. The Insertar_*
' methods build rows from _Cols and its Detalle dataset, while the CDirigida_Insertar_* methods
' copy prepared values from the Encabezado, Descuentos and Impuestos tables of _Data. A header
' method must run first, because it gets the new CDirigida_Id from GetNext_Identity and stores it
' in _Cols, and every child insert keys its rows with that id plus Emp_Id and Suc_Id. On failure
' each method logs through Save_Msg, sets _MsgError and returns False instead of throwing.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar


Partial Public Class TCompraDirigida
    Inherits TManagerTable

#Region "Manejo de Transacciones"

    ''' <summary>
    ''' Copies the prepared discount rows from _Data into Inv_Compra_Dirigida_Detalle_Desc, keyed by
    ''' the header ids already held in _Cols.
    ''' </summary>
    Private Function CDirigida_Insertar_Descuentos() As Boolean
        Try
            Dim MyReg As DataRow = Nothing

            ' One TInsert is reused for every row, so it is cleared after each successful Execute;
            ' otherwise the next row would carry the previous row's columns.
            Dim MyInsert As New TInsert(_Transaccion.Conexion)

            ' A missing Descuentos table means there are no discounts to save, which counts as
            ' success.
            If Not _Data.Tables.Contains("Descuentos") Then Return True

            For Each MyReg In _Data.Tables("Descuentos").Rows

                ' Rows with a zero percentage are skipped, so only discounts that actually apply
                ' are stored.
                If MyReg("Detalle_Porcentaje") <> 0 Then
                    MyInsert.Table = "Inv_Compra_Dirigida_Detalle_Desc"
                    MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    MyInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    MyInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))

                    MyInsert.Into("Detalle_Id", New TValue(MyReg("Detalle_Id")))
                    MyInsert.Into("Articulo_Id", New TValue(MyReg("Articulo_Id")))
                    ' The discount definition id comes from the row's generic Id column, not from
                    ' a column named DefDesc_Id.
                    MyInsert.Into("DefDesc_Id", New TValue(MyReg("Id")))

                    MyInsert.Into("Detalle_Porcentaje", New TValue(MyReg("Detalle_Porcentaje")))
                    MyInsert.Into("Detalle_Monto", New TValue(MyReg("Detalle_Monto")))

                    If MyInsert.Execute Then
                        MyInsert.Clear()
                    Else
                        ' The first failed row stops the loop, so rows inserted before it stay
                        ' written on the connection, and the caller must treat False as a reason
                        ' to abandon the whole save.
                        Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Descuentos")
                        _MsgError = MyInsert.MSG_Error
                        Return False
                    End If
                End If

            Next


            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Computes taxes from the database for each detail line in _Cols.Detalle instead of reading
    ''' prepared values. For every article it looks up the taxes marked as applying to purchases and
    ''' writes one Inv_Compra_Dirigida_Detalle_Imp row per tax with a positive percentage.
    ''' </summary>
    Private Function Insertar_Impuestos() As Boolean
        Dim mCostoDesc As Double = 0
        Dim iDet_Id As Integer = 0
        Try
            For Each MyReg As DataRow In _Cols.Detalle.Tables(0).Rows
                ' The query joins Impuesto_Articulo to Impuesto on company and tax id, then keeps
                ' only this company, this article and taxes with Impuesto_Aplica_Compra = 1.
                Dim MyQry As New TQuery(_Transaccion.Conexion)
                MyQry.Selected(New TField("B", "Impuesto_Id"))
                MyQry.Selected(New TField("B", "Impuesto_Porcentaje"))
                MyQry.From(New TFrom("Impuesto_Articulo", "A", True))
                MyQry.From(New TFrom("Impuesto", "B", True))
                MyQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                MyQry.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
                MyQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                MyQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(MyReg("Articulo_Id")))
                MyQry.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

                ' If the query fails to open or returns no rows, the article simply gets no tax
                ' rows, and the method still returns True.
                If MyQry.Open Then
                    If MyQry.Data.Rows.Count > 0 Then

                        For Each MyRegimp As DataRow In MyQry.Data.Rows
                            If MyRegimp("Impuesto_Porcentaje") > 0 Then

                                ' A fresh TInsert is built for each tax, so no Clear call is
                                ' needed between inserts.
                                Dim MyInsert As New TInsert(_Transaccion.Conexion)

                                ' The tax base is the line cost after discount, for example gross
                                ' 200 minus discount 20 gives 180.
                                mCostoDesc = MyReg("Detalle_Costo_Bruto") - MyReg("Detalle_Descuento")

                                MyInsert.Table = "Inv_Compra_Dirigida_Detalle_Imp"
                                MyInsert.Into("Emp_id", New TValue(_Cols.Emp_Id))
                                MyInsert.Into("Suc_id", New TValue(_Cols.Suc_Id))
                                MyInsert.Into("CDirigida_id", New TValue(_Cols.CDirigida_Id))
                                MyInsert.Into("Articulo_id", New TValue(MyReg("Articulo_Id")))
                                ' The tax row's Detalle_Id comes from Determinar_Detalle_Id_Imp on
                                ' every insert, not from the detail line's own Detalle_Id, so an
                                ' article with two taxes gets two separate ids.
                                iDet_Id = Determinar_Detalle_Id_Imp()
                                MyInsert.Into("Detalle_id", New TValue(iDet_Id))
                                MyInsert.Into("Impuesto_id", New TValue(MyRegimp("Impuesto_Id")))
                                MyInsert.Into("Detalle_CostoConDesc", New TValue(mCostoDesc))
                                MyInsert.Into("Detalle_Impuesto_Porc", New TValue(MyRegimp("Impuesto_Porcentaje")))
                                ' The amount is base times percentage over 100; with a base of 180
                                ' and 15 percent this gives 180 * 15 / 100 = 27.
                                MyInsert.Into("Detalle_Impuesto_Monto", New TValue(mCostoDesc * MyRegimp("Impuesto_Porcentaje") / 100))


                                If Not MyInsert.Execute() Then
                                    Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Descuento")
                                    _MsgError = MyInsert.MSG_Error
                                    Return False
                                End If
                            End If

                        Next
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the prepared tax rows from _Data's Impuestos table without recalculating anything,
    ''' using the same target table that Insertar_Impuestos fills.
    ''' </summary>
    Private Function CDirigida_Insertar_Impuestos() As Boolean
        Try
            Dim MyInsert As New TInsert(_Transaccion.Conexion)
            Dim MyReg As DataRow = Nothing

            ' A missing Impuestos table means there is nothing to insert, and the method returns
            ' success.
            If Not _Data.Tables.Contains("Impuestos") Then Return True

            For Each MyReg In _Data.Tables("Impuestos").Rows
                MyInsert.Table = "Inv_Compra_Dirigida_Detalle_Imp"
                MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                MyInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                MyInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))

                MyInsert.Into("Detalle_Id", New TValue(MyReg("Detalle_Id")))
                MyInsert.Into("Articulo_Id", New TValue(MyReg("Articulo_Id")))
                ' The tax id is read from the row's Id column.
                MyInsert.Into("Impuesto_Id", New TValue(MyReg("Id")))

                MyInsert.Into("Detalle_CostoConDesc", New TValue(MyReg("Detalle_CostoConDesc")))
                MyInsert.Into("Detalle_Impuesto_Porc", New TValue(MyReg("Detalle_Impuesto_Porc")))
                MyInsert.Into("Detalle_Impuesto_Monto", New TValue(MyReg("Detalle_Impuesto_Monto")))

                If MyInsert.Execute Then
                    MyInsert.Clear()
                Else
                    Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Impuestos")
                    _MsgError = MyInsert.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts the header from the values in _Cols and fixes its starting state here, rather than
    ''' taking it from the caller.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim MyInsert As New TInsert(_Transaccion.Conexion)

            ' The new id is stored in _Cols before the insert, and Insertar_Detalle,
            ' Insertar_Impuestos and the discount and tax copy methods all read it from there, so
            ' this method must run before them.
            _Cols.CDirigida_Id = GetNext_Identity()

            MyInsert.Table = "Inv_Compra_Dirigida_Encabezado"
            MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            MyInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            MyInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
            MyInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            MyInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            MyInsert.Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
            MyInsert.Into("CDirigida_Descuento_Global", New TValue(_Cols.Descuento_Global))
            MyInsert.Into("CDirigida_Observacion", New TValue(_Cols.Observacion))
            MyInsert.Into("CDirigida_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            MyInsert.Into("CDirigida_Descuento", New TValue(_Cols.Descuento))
            MyInsert.Into("CDirigida_Impuesto", New TValue(_Cols.Impuesto))
            MyInsert.Into("CDirigida_Gasto", New TValue(_Cols.Gasto))
            MyInsert.Into("CDirigida_Bonificacion_Monto", New TValue(_Cols.Bonificacion_Monto))
            ' A new header always starts in state GU, the same state Insertar_Detalle gives each
            ' line.
            MyInsert.Into("CDirigida_Estado", New TValue("GU"))
            MyInsert.Into("CDirigida_Fecha_Crea", New TValue(Now))
            MyInsert.Into("CDirigida_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            ' The cancel and apply dates are filled with a fixed literal date rather than left
            ' empty.
            MyInsert.Into("CDirigida_Fecha_Anula", New TValue(#1/1/1900#))
            MyInsert.Into("CDirigida_Fecha_Aplica", New TValue(#1/1/1900#))
            ' The estimated entry date is the creation moment, not a value supplied in _Cols.
            MyInsert.Into("CDirigida_Fecha_Entrada_Estimada", New TValue(Now))


            If MyInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Encabezado")
                _MsgError = MyInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts the header from the first row of _Data's Encabezado table. Unlike
    ''' Insertar_Encabezado, it takes the state, creation date and creating user from that row and
    ''' does not set the cancel or apply dates.
    ''' </summary>
    Private Function CDirigida_Insertar_Encabezado() As Boolean
        Try
            Dim moneda As New TMonedaCambio(_Transaccion.Conexion)
            Dim MyInsert As New TInsert(_Transaccion.Conexion)
            ' If the Encabezado table is missing or empty, this line throws; the catch turns that
            ' into a False result with the message in _MsgError.
            Dim Reg_Enc As DataRow = _Data.Tables("Encabezado").Rows(0)
            ' Company, branch and warehouse are copied into _Cols so the detail, discount and tax
            ' inserts that follow use the same keys as this header.
            _Cols.Emp_Id = Reg_Enc("Emp_Id")
            _Cols.Suc_Id = Reg_Enc("Suc_Id")
            _Cols.Bodega_Id = Reg_Enc("Bodega_Id")

            ' As in Insertar_Encabezado, the new id is placed in _Cols for the child inserts to
            ' use.
            _Cols.CDirigida_Id = GetNext_Identity()

            MyInsert.Table = "Inv_Compra_Dirigida_Encabezado"
            MyInsert.Into("Emp_Id", New TValue(Reg_Enc("Emp_Id")))
            MyInsert.Into("Suc_Id", New TValue(Reg_Enc("Suc_Id")))
            MyInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
            MyInsert.Into("Bodega_Id", New TValue(Reg_Enc("Bodega_Id")))
            MyInsert.Into("Prov_Id", New TValue(Reg_Enc("Prov_Id")))
            MyInsert.Into("Agencia_Id", New TValue(Reg_Enc("Agencia_Id")))
            MyInsert.Into("CDirigida_Descuento_Global", New TValue(Reg_Enc("CDirigida_Descuento_Global")))
            MyInsert.Into("CDirigida_Observacion", New TValue(Reg_Enc("CDirigida_Observacion")))
            MyInsert.Into("CDirigida_Costo_Bruto", New TValue(Reg_Enc("CDirigida_Costo_Bruto")))
            MyInsert.Into("CDirigida_Descuento", New TValue(Reg_Enc("CDirigida_Descuento")))
            MyInsert.Into("CDirigida_Impuesto", New TValue(Reg_Enc("CDirigida_Impuesto")))
            MyInsert.Into("CDirigida_Gasto", New TValue(Reg_Enc("CDirigida_Gasto")))
            MyInsert.Into("CDirigida_Bonificacion_Monto", New TValue(Reg_Enc("CDirigida_Bonificacion_Monto")))
            MyInsert.Into("CDirigida_Estado", New TValue(Reg_Enc("CDirigida_Estado")))
            MyInsert.Into("CDirigida_Fecha_Crea", New TValue(Reg_Enc("CDirigida_Fecha_Crea")))
            MyInsert.Into("CDirigida_Usuario_Crea", New TValue(Reg_Enc("CDirigida_Usuario_Crea")))
            ' Only the estimated entry date is forced to the current time; every other column
            ' comes from the header row.
            MyInsert.Into("CDirigida_Fecha_Entrada_Estimada", New TValue(Now))

            If MyInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Encabezado")
                _MsgError = MyInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one Inv_Compra_Dirigida_Detalle row for each row in the first table of
    ''' _Cols.Detalle, and gives each line a new id as it goes.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim Det_Id As Integer = 0
            Dim MyInsert As New TInsert(_Transaccion.Conexion)

            ' A missing detail dataset is raised as an exception so the catch records this message
            ' and returns False; a dataset with no rows inserts nothing and returns True.
            If IsNothing(_Cols.Detalle) Then Throw New Exception("No hay detalle en la Compra Dirigida")

            For Each MyReg As DataRow In _Cols.Detalle.Tables(0).Rows

                Det_Id = Determinar_Detalle_Id()
                ' The new id is written back into the in-memory row, so any later code reading
                ' _Cols.Detalle sees the same Detalle_Id that was stored in the database.
                MyReg("Detalle_Id") = Det_Id

                MyInsert.Table = "Inv_Compra_Dirigida_Detalle"
                MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                MyInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                MyInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
                MyInsert.Into("Detalle_Id", New TValue(MyReg("Detalle_Id")))
                MyInsert.Into("Articulo_Id", New TValue(MyReg("Articulo_Id")))
                MyInsert.Into("Detalle_Existencia", New TValue(MyReg("Detalle_Existencia")))
                MyInsert.Into("Detalle_Transito", New TValue(MyReg("Detalle_Transito")))
                MyInsert.Into("Detalle_Minimo", New TValue(MyReg("Detalle_Minimo")))
                MyInsert.Into("Detalle_Maximo", New TValue(MyReg("Detalle_Maximo")))
                MyInsert.Into("Detalle_Rotacion_Dias", New TValue(MyReg("Detalle_Rotacion_Dias")))
                MyInsert.Into("Detalle_PVD", New TValue(MyReg("Detalle_PVD")))
                MyInsert.Into("Detalle_Sugerido", New TValue(MyReg("Detalle_Sugerido")))
                MyInsert.Into("Detalle_Factor_Unitario", New TValue(MyReg("Detalle_Factor_Unitario")))
                MyInsert.Into("Detalle_Factor_Empaque", New TValue(MyReg("Detalle_Factor_Empaque")))
                MyInsert.Into("Detalle_Cantidad", New TValue(MyReg("Detalle_Cantidad")))
                MyInsert.Into("Detalle_Bonifica", New TValue(MyReg("Detalle_Bonifica")))
                MyInsert.Into("Detalle_Costo_Bruto", New TValue(MyReg("Detalle_Costo_Bruto")))
                MyInsert.Into("Detalle_Porc_Descuento", New TValue(MyReg("Detalle_Porc_Descuento")))
                MyInsert.Into("Detalle_Descuento", New TValue(MyReg("Detalle_Descuento")))
                MyInsert.Into("Detalle_Porc_Impuesto", New TValue(MyReg("Detalle_Porc_Impuesto")))
                MyInsert.Into("Detalle_Impuesto", New TValue(MyReg("Detalle_Impuesto")))
                MyInsert.Into("Detalle_Gasto", New TValue(MyReg("Detalle_Gasto")))
                MyInsert.Into("Detalle_Bonificacion_Monto", New TValue(MyReg("Detalle_Bonificacion_Monto")))
                ' Each line starts in state GU and is stamped with the current time, whatever
                ' values the row held for these columns.
                MyInsert.Into("Detalle_Estado", New TValue("GU"))
                MyInsert.Into("Detalle_Fecha", New TValue(Now))

                If MyInsert.Execute Then
                    ' Clearing resets the shared TInsert before the next line; on failure the loop
                    ' stops and lines already inserted stay written.
                    MyInsert.Clear()
                Else
                    Save_Msg(Me, MyInsert.MSG_Error, "Insertar_Detalle")
                    _MsgError = MyInsert.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Detalle")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

End Class
