' Adds article lookups to the invoice line class: a substitute-group search, a suggested-article
' search and a check that an article is stocked where gift items go. The two search methods share
' the instance DataSet _Data, either adding a table to it or returning it. All three run their
' queries on the connection of _Transaccion. Each method catches its own errors and stores the
' text in _MsgError, then reports failure through a False, Nothing or message return instead of
' rethrowing.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar


Partial Public Class TFacturaLinea
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Metodos Get"

    ''' <summary>
    ''' Loads the articles in substitute group pSustituto_Id for the company and fetches their
    ''' details with Buscar_Articulo_Info_Especifico, then adds the result to _Data as a table named
    ''' Sustitutos. It returns True even when _Data is Nothing or the group has no rows.
    ''' </summary>
    Public Function Buscar_GrupoSustitutoEquiv_Articulo(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pSustituto_Id As Long, ByVal pCliente_Id As Integer, ByVal pVer_Incentivos As Boolean) As Boolean
        Try

            If IsNothing(_Data) = False Then
                Dim table_sed As System.Data.DataTable = Nothing
                Dim table_sed_row As System.Data.DataRow = Nothing
                Dim articulos As String = ""
                Dim Qsed As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                With Qsed
                    .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                    .Selected(New WELVAVEX.AccesoDatos.TField("A", "Sustituto_Tipo"))
                    .From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Sustituto_Detalle", "A", True))
                    .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_id))
                    .Where(New WELVAVEX.AccesoDatos.TField("A", "Sustituto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSustituto_Id))
                End With

                If Qsed.Open Then
                    If Qsed.RowCount > 0 Then
                        For Each table_sed_row In Qsed.Data.Rows
                            ' Builds a quoted, comma-separated list. For example, rows A1 and B2
                            ' give 'A1','B2', and the next step cuts the trailing comma.
                            articulos = articulos + "'" + table_sed_row("Articulo_Id") + "',"
                        Next
                        articulos = Mid(articulos, 1, Len(articulos) - 1)
                        table_sed = Buscar_Articulo_Info_Especifico(pEmp_id, pSuc_id, pBod_id, articulos, pCliente_Id, pVer_Incentivos, pSustituto_Id.ToString)
                        If IsNothing(table_sed) = False Then
                            table_sed.TableName = "Sustitutos"
                            ' Copies each Id into a new Articulo column, then renames Id to
                            ' Sustituto, so every row carries the same code under both names.
                            Dim columnsus As New System.Data.DataColumn("Articulo", GetType(System.String))
                            table_sed.Columns.Add(columnsus)
                            For Each sus_row As System.Data.DataRow In table_sed.Rows
                                sus_row("Articulo") = sus_row("Id")
                            Next
                            table_sed.Columns("Id").ColumnName = "Sustituto"
                            ' Adding a second table named Sustitutos to the same DataSet raises an
                            ' exception, which ends in the catch and a False result.
                            _Data.Tables.Add(table_sed)
                        End If

                    End If
                End If

                Qsed.Clear()
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs Consultar_Sugeridos_Articulo_Especifico and returns the shared _Data it fills. A False
    ''' from that call becomes an exception carrying its _MsgError, so the caller gets Nothing.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sugerido(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArticulo_Id As String,
                                                  ByVal pCliente_Id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet
        Try

            If Consultar_Sugeridos_Articulo_Especifico(pEmp_id, pSuc_id, pBod_id, pArticulo_Id, pCliente_Id, pVer_Incentivos) = False Then Throw New System.Exception(_MsgError)

            Return _Data
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Confirms the article is registered in both the branch and the warehouse named by the branch
    ''' parameters Regalia_Sucursal_Destino and Regalia_Bodega_Destino. It returns an empty string
    ''' when both checks pass and the error text otherwise, which is also kept in _MsgError.
    ''' </summary>
    Public Function Buscar_Articulo_Regalia(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArticulo_Id As String) As String
        Try
            Dim Articulo_suc As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)
            Dim Articulo_bod As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
            Dim p_suc As Integer = 0
            Dim p_bod As Integer = 0

            Dim p As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            ' The parameter value comes back in MSG_Error. When a lookup returns False, the id
            ' stays 0, and the checks below use branch or warehouse 0.
            If p.ObtieneParametroSucursal(pEmp_id, pSuc_id, "Regalia_Sucursal_Destino") Then
                p_suc = CInt(p.MSG_Error)
            End If
            If p.ObtieneParametroSucursal(pEmp_id, pSuc_id, "Regalia_Bodega_Destino") Then
                p_bod = CInt(p.MSG_Error)
            End If


            Articulo_suc.Col.Emp_Id = pEmp_id
            Articulo_suc.Col.Suc_Id = p_suc
            Articulo_suc.Col.Articulo_Id = pArticulo_Id
            ' A False from ListKey is reported as the article missing from the gift branch. The
            ' same pattern follows for the warehouse.
            If Articulo_suc.ListKey() = False Then
                Throw New System.Exception("El artículo " + pArticulo_Id + " no está en la sucursal de regalías.")
            End If

            Articulo_bod.Col.Emp_Id = pEmp_id
            Articulo_bod.Col.Suc_Id = p_suc
            Articulo_bod.Col.Bodega_Id = p_bod
            Articulo_bod.Col.Articulo_Id = pArticulo_Id
            If Articulo_bod.ListKey() = False Then
                Throw New System.Exception("El artículo " + pArticulo_Id + " no está en la bodega de regalías.")
            End If


            Return ""
        Catch ex As Exception
            _MsgError = ex.Message
            Return _MsgError

        End Try
    End Function

#End Region


    ''' <summary>
    ''' The function has no body, so it returns 0, the default for Long.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    ''' <summary>
    ''' The body is empty, so loading a record does nothing in this class.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub
End Class
