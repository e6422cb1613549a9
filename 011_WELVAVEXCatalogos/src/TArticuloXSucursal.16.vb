' Lists, for one company, the price rows per branch of every article marked for ecommerce sale, as
' TRegArticuloXSucursal records. The query is built through TQuery on the class's shared
' transaction connection, and any error is logged and kept in _MsgError.
Imports WELVAVEX.AccesoDatos.TSql

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Data.SqlClient

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

    Public Function ArticuloXSucursal_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloXSucursal)
        Try
            Dim SqlPrincipal As New TQuery(_Transaccion.Conexion)

            Dim _lista As New List(Of TRegArticuloXSucursal)

            SqlPrincipal.Selected(New TField("A", "Emp_Id", "EmpId"))
            SqlPrincipal.Selected(New TField("A", "Suc_Id", "SucId"))
            SqlPrincipal.Selected(New TField("A", "Articulo_Id", "ArticuloId"))
            SqlPrincipal.Selected(New TField("A", "AxS_Precio1", "Precio1"))

            SqlPrincipal.From(New TFrom("Articulo_x_Sucursal", "A", True))
            SqlPrincipal.From(New TFrom("Articulo", "B", True))

            SqlPrincipal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            SqlPrincipal.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' This joins the article table to the branch rows, with both sides filtered to the
            ' same company.
            SqlPrincipal.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Only articles whose ecommerce flag equals 1 are kept.
            SqlPrincipal.Where(New TField("B", "Articulo_Venta_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))

            If SqlPrincipal.Open Then
                ' A query that opens but returns no rows yields an empty list, not Nothing.
                If SqlPrincipal.RowCount > 0 Then
                    _lista = (From A In SqlPrincipal.Data.Rows.Cast(Of Object)
                        Select New TRegArticuloXSucursal With {
                            .Emp_Id = A("EmpId"),
                            .Suc_Id = A("SucId"),
                            .Articulo_Id = A("ArticuloId"),
                            .Precio1 = A("Precio1")
                            }).ToList
                End If
            Else
                ' Nothing here means the query failed to open, which callers must tell apart from
                ' an empty result.
                _lista = Nothing
            End If
            Return _lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' An exception also returns Nothing, after the message is saved.
            Return Nothing
        End Try
    End Function

End Class
