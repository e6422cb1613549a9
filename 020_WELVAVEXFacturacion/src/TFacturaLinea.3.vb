' Looks up articles that are active for sale in a given company, branch and warehouse, with names
' that match a text, ordered by name. For each article found, it replaces the branch tax column
' with the sum of the tax amounts that Determina_Impuestos works out for that article and a given
' client. The result is kept in the manager's _Data and returned. Every failure, and a query with
' no rows, returns Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar.Tablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Inventario.Procesos
Imports WELVAVEX.MENSAJES
Imports NReco.PdfGenerator
Imports System.Drawing.Imaging
Imports Welvavex.Parametros


Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' Returns _Data with the columns ID, Nombre, Decimales, Precio and Impuesto. Impuesto holds a
    ''' summed tax amount, not the branch percentage it was first read from.
    ''' </summary>
    Public Function ListBuscarArtNombre_ImpCliente_Activo_Venta(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, pArt_Nombre As String,
                                                                ByVal pCliente_id As Integer) As DataSet
        Try
            Dim vSql As New TQuery(_Transaccion.Conexion)
            Dim vImpuesto As Decimal = 0
            Dim vaData As DataTable
            Dim Cliente As New TCliente(_Transaccion.Conexion)

            vSql.Selected(New TField("A", "Articulo_Id", "ID"))
            vSql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            vSql.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
            vSql.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
            vSql.Selected(New TField("AxS", "AxS_Porc_Impuesto", "Impuesto"))
            vSql.From(New TFrom("Articulo_Info", "A", True))
            vSql.From(New TFrom("Articulo_X_Bodega", "AXB", True))
            vSql.From(New TFrom("Articulo_X_Sucursal", "AXS", True))
            vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_ID"))
            vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
            vSql.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("AXS", "Emp_ID"))
            vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))

            ' These joins make the warehouse row and the branch row refer to the same company,
            ' branch and article, so a warehouse only yields articles priced in that branch.
            vSql.Where(New TField("AxS", "Emp_ID"), OperadoresFiltros.Igual, New TField("AxB", "Emp_ID"))
            vSql.Where(New TField("AxS", "Suc_ID"), OperadoresFiltros.Igual, New TField("AxB", "Suc_ID"))
            vSql.Where(New TField("AxS", "Articulo_ID"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_ID"))
            vSql.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))
            vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vSql.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            vSql.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
            ' The name is matched with the Parecido operator rather than by equality, so the call
            ' works as a search by part of a name.
            vSql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pArt_Nombre))
            vSql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(vSql.Data)
                    ' The client is loaded once by its key before the loop, and the same Col is
                    ' passed to every tax calculation.
                    Cliente.Col.Emp_Id = pEmp_id
                    Cliente.Col.Cliente_Id = pCliente_id
                    Cliente.ListKey()

                    For Each Fila As DataRow In vSql.Data.Rows
                        vaData = Determina_Impuestos(pEmp_id, pSuc_id, CStr(Fila("ID")), Cliente.Col)
                        ' The percentage is reset first, so an article with no tax rows ends with
                        ' Impuesto 0.
                        Fila("Impuesto") = 0
                        vImpuesto = 0
                        If vaData.Rows.Count > 0 Then
                            ' The amounts are summed. For example, tax rows of 1.30 and 0.65 give
                            ' Impuesto 1.95.
                            For Each id As DataRow In vaData.Rows
                                vImpuesto += id("Impuesto_Monto")
                            Next
                            Fila("Impuesto") = vImpuesto
                        End If
                        vaData.Clear()
                    Next

                    Call Record_Load()

                    Return _Data
                Else
                    ' With no rows, the record is marked at end of file and the columns are
                    ' cleared, so no stale values from an earlier search remain.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                Save_Msg(Me, vSql.MSG_Error, "GetListArtNombre_ImpCliente")
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
