Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Article lookups the façade (015 TCatalogos: Articulo_Combo, ExisteNombreArticulo) calls.
''' </summary>
Partial Public Class TArticulo

    ''' <summary>
    ''' Id and name of the company's articles, ordered by name, for a combo box. Nothing on a
    ''' query failure or exception, with the reason left in _MsgError.
    ''' </summary>
    Public Function Lista_Combo(ByVal Param As ParamFilter) As List(Of TRegArticulo)
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))
            sql.From(New TFrom("Articulo", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            If sql.Open Then
                Return (From DR As DataRow In sql.Data.Rows
                        Select New TRegArticulo With {.Emp_Id = Param.Empresa,
                                                      .Articulo_Id = DR("Articulo_Id"),
                                                      .Nombre = DR("Articulo_Nombre")}).ToList
            End If
            _MsgError = sql.MSG_Error
            Return Nothing
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when the company already has an article with that exact name.
    ''' </summary>
    Public Function ExisteNombreArticulo(ByVal pNombre As String, ByVal pEmpresa As Integer) As Boolean
        Try
            Dim Sel As New TQuery(_Transaccion.Conexion)
            Sel.Selected(New TField("A", "Articulo_Id"))
            Sel.From(New TFrom("Articulo", "A", True))
            Sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sel.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Igual, New TValue(pNombre))
            If Sel.Open Then
                _Eof = Sel.RowCount <= 0
                Return Not _Eof
            End If
            _MsgError = Sel.MSG_Error
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
