' Raises the sale discount percentage stored on the detail rows of one inventory count so that it
' matches active automatic discounts. Each function builds a single UPDATE on INV_Conteo_Detalle.
' It joins Descuento_Venta through its branch rows, then through either its department rows to
' Articulo or its provider rows to Articulo_X_Proveedor, and finally by article to the count
' detail. The count is identified by Emp_id, Suc_id, Bodega_id, Tipo and Conteo_id in _Cols. The
' statement runs on the connection of _Transaccion, so it takes part in whatever transaction the
' caller has open.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Declaracion de Variables"

#End Region

#Region "Metodos Prox Version"
    ''' <summary>
    ''' Updates the count details whose article belongs to a department covered by a discount with
    ''' Tipo_Id 2. It returns True on success and returns False with the error text in _MsgError on
    ''' any failure.
    ''' </summary>
    Private Function Aplicar_Modifica_Detalle_Descuento_Departamento() As Boolean
        Try

            ' Branch rows of the discount. Because the WHERE below tests B.Suc_id, a discount with
            ' no row for the current branch is dropped despite the left join.
            Dim J As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            J.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            J.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("B", "Descuento_ID"))

            Dim J0 As New TJoin(TTipoJoin.Left, "Descuento_Venta_Departamento", "C", True)
            J0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            J0.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("C", "Descuento_ID"))

            ' Links the discount's department to every article of that department. E then narrows
            ' these to the rows of this count that hold those articles.
            Dim J1 As New TJoin(TTipoJoin.Left, "Articulo", "D", True)
            J1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            J1.Where(New TField("C", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))

            Dim J2 As New TJoin(TTipoJoin.Left, "INV_Conteo_Detalle", "E", True)
            J2.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J2.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))


            With Me
                Dim Up As New TUpdate(_Transaccion.Conexion)

                Up.Table = "INV_Conteo_Detalle"
                Up.SetValue("Detalle_Desc_Porc_Venta", New TField("A", "Descuento_Monto"))
                Up.From(New TFrom("Descuento_Venta", "A", True))
                Up.From(J)
                Up.From(J0)
                Up.From(J1)
                Up.From(J2)


                ' These five conditions pin the update to the one count described by _Cols, and
                ' they tie A and E to the same company.
                Up.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(._Cols.Emp_id))
                Up.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(._Cols.Suc_id))
                Up.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(._Cols.Emp_id))
                Up.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(._Cols.Suc_id))
                Up.Where(New TField("E", "Bodega_id"), OperadoresFiltros.Igual, New TValue(._Cols.Bodega_id))
                Up.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(._Cols.Tipo))
                Up.Where(New TField("E", "Conteo_id"), OperadoresFiltros.Igual, New TValue(._Cols.Conteo_id))

                ' The flag columns must hold exactly these 1 and 0 values; a discount with any
                ' other combination is ignored.
                Up.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(2))
                Up.Where(New TField("A", "Descuento_Precio"), OperadoresFiltros.Igual, New TValue(1))
                Up.Where(New TField("A", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                Up.Where(New TField("A", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                Up.Where(New TField("A", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(0))
                Up.Where(New TField("A", "Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TValue(0))

                ' Style 112 turns GETDATE into a yyyymmdd string. Style 114 gives an hh:mi:ss:mmm
                ' time, which is converted back to a datetime on the base date. Dates and hours
                ' are therefore checked separately: a discount set for 08:00 to 12:00 across a
                ' week matches at 10:00 on any of those days but not at 13:00.
                Up.Where(New TField("A", "Descuento_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
                Up.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
                Up.Where(New TField("A", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
                Up.Where(New TField("A", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
                ' .NET numbers Sunday as 0, so it is remapped to 7, giving columns Descuento_Dia1
                ' through Descuento_Dia7. On a Wednesday DayOfWeek is 3, and the test reads
                ' Descuento_Dia3 <> 0. The weekday comes from the local clock, while the date and
                ' hour tests use the database server's GETDATE.
                Up.Where(New TField("A", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                ' Only rows whose current percentage is below the discount are touched. An
                ' existing higher value is never lowered, and a repeated run leaves already-raised
                ' rows alone.
                Up.Where(New TField("E", "Detalle_Desc_Porc_Venta"), OperadoresFiltros.Menor, New TField("A", "Descuento_Monto"))

                ' Execute signals failure through its return value and MSG_Error; throwing sends
                ' that text into the Catch.
                If Not (Up.Execute()) Then
                    Throw New Exception(Up.MSG_Error)
                End If

                Up = Nothing

                Return True

            End With

        Catch ex As Exception
            _MsgError = ex.ToString
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Same update as the department version, except that the discount reaches articles through its
    ''' provider rows and Articulo_X_Proveedor, and only discounts with Tipo_Id 3 qualify.
    ''' </summary>
    Private Function Aplicar_Modifica_Detalle_Descuento_Proveedor() As Boolean
        Try

            Dim J As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
            J.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            J.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("B", "Descuento_ID"))

            Dim J0 As New TJoin(TTipoJoin.Left, "Descuento_Venta_Proveedor", "C", True)
            J0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            J0.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("C", "Descuento_ID"))

            ' An article listed under several providers of one discount yields several joined rows
            ' for the same detail row. All of them carry that discount's Descuento_Monto, so the
            ' value written is the same.
            Dim J1 As New TJoin(TTipoJoin.Left, "Articulo_X_Proveedor", "D", True)
            J1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            J1.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("D", "Prov_Id"))

            Dim J2 As New TJoin(TTipoJoin.Left, "INV_Conteo_Detalle", "E", True)
            J2.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J2.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))


            With Me
                Dim Up As New TUpdate(_Transaccion.Conexion)

                Up.Table = "INV_Conteo_Detalle"
                Up.SetValue("Detalle_Desc_Porc_Venta", New TField("A", "Descuento_Monto"))
                Up.From(New TFrom("Descuento_Venta", "A", True))
                Up.From(J)
                Up.From(J0)
                Up.From(J1)
                Up.From(J2)


                Up.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(._Cols.Emp_id))
                Up.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(._Cols.Suc_id))
                Up.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(._Cols.Emp_id))
                Up.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(._Cols.Suc_id))
                Up.Where(New TField("E", "Bodega_id"), OperadoresFiltros.Igual, New TValue(._Cols.Bodega_id))
                Up.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(._Cols.Tipo))
                Up.Where(New TField("E", "Conteo_id"), OperadoresFiltros.Igual, New TValue(._Cols.Conteo_id))

                Up.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                Up.Where(New TField("A", "Descuento_Precio"), OperadoresFiltros.Igual, New TValue(1))
                Up.Where(New TField("A", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                Up.Where(New TField("A", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                Up.Where(New TField("A", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(0))
                Up.Where(New TField("A", "Descuento_Aplica_Cliente"), OperadoresFiltros.Igual, New TValue(0))

                Up.Where(New TField("A", "Descuento_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
                Up.Where(New TField("A", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Varchar,Getdate(),112)"))
                Up.Where(New TField("A", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
                Up.Where(New TField("A", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("Convert(Datetime,Convert(Varchar,Getdate(),114))"))
                Up.Where(New TField("A", "Descuento_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                ' As in the department version, the stored percentage can only rise.
                Up.Where(New TField("E", "Detalle_Desc_Porc_Venta"), OperadoresFiltros.Menor, New TField("A", "Descuento_Monto"))

                If Not (Up.Execute()) Then
                    Throw New Exception(Up.MSG_Error)
                End If

                Up = Nothing

                Return True

            End With

        Catch ex As Exception
            ' ex.ToString keeps the stack trace together with the MSG_Error text.
            _MsgError = ex.ToString
            Return False

        End Try
    End Function

#End Region
End Class
