Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The rest of TPrecioArticuloXProveedor (Tablas_Precio.Designer.vb): one supplier row removed by
''' its whole key, and the suppliers of an item as records.
''' </summary>
Partial Public Class TPrecioArticuloXProveedor

    ''' <summary>
    ''' Deletes the single row of Col's company, item and supplier; Remove deletes every supplier
    ''' of the item.
    ''' </summary>
    Public Function Remove_Unitario() As Boolean
        Try
            Dim MySql As New TDelete(_Transaccion.Conexion)
            MySql.Table = "Precio_Articulo_X_Proveedor"

            MySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MySql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            MySql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            If MySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, MySql.MSG_Error, "Remove_Unitario")
                _MsgError = MySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The suppliers of Param.Articulo in Param.Empresa in PAxP_Orden order, as List reads them.
    ''' An empty list when none; Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPrecioArticuloXProveedor)
        Try
            If Not List(Param) Then Return Nothing
            Return (From A In _Data.Tables(0).Rows
                    Select New TRegPrecioArticuloXProveedor With {.Emp_Id = Param.Empresa,
                                                                  .Articulo_Id = Param.Articulo,
                                                                  .Prov_Id = A("Id"),
                                                                  .Prov_Nombre = IIf(IsDBNull(A("Nombre")), "", A("Nombre")),
                                                                  .PAxP_Orden = A("Orden")}).ToList
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
