' Finds the other articles that share an active substitute group with a given article and stores
' their details in the shared _Data set as a table named "Sustitutos". Two queries are built. The
' first finds the substitute groups for the article. The second uses the first as a joined
' subquery to list the group's other articles. The collected ids are then passed as list strings
' to Buscar_Articulo_Info_Especifico.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports Neodynamic.WinControls.BarcodeProfessional
Imports QRCoder
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario

Partial Public Class TFacturaLinea
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Funciones Adicionales"

    ''' <summary>
    ''' Returns True when it finishes, even if _Data is Nothing or no substitutes are found. Returns
    ''' False only when an exception is raised.
    ''' </summary>
    Private Function Consultar_Sustitutos_Articulo_Especifico(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As Boolean

        Try

            If Not IsNothing(_Data) Then
                '**********************************************
                'Datos Obtenidos de los diferentes querys
                Dim Tabla_Sustitutos As DataTable = Nothing
                Dim Fila_Sustituto As DataRow = Nothing
                Dim lstArticulos As String = ""
                Dim lstSustitutos As String = ""

                ' Joins each group header (A) to its detail rows (B) on both company and group id,
                ' so filtering B by article keeps only the groups that contain it.
                Dim Joins_Sustitutos As New TJoin(TTipoJoin.Inner, "Articulo_Sustituto_Detalle", "B", True)

                With Joins_Sustitutos
                    .Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
                    .Where(New TField("A", "Sustituto_Id"), New TField("B", "Sustituto_Id"))
                End With

                Dim Consulta_ID_Sustitutos As New TQuery(_Transaccion.Conexion)

                With Consulta_ID_Sustitutos
                    .Selected(New TField("A", "Emp_Id"))
                    .Selected(New TField("A", "Sustituto_Id"))
                    .From(New TFrom("Articulo_Sustituto", "A", True))
                    .From(Joins_Sustitutos)
                    .Where(New TField("A", "Emp_Id"), New TValue(pEmp_id))
                    .Where(New TField("A", "Sustituto_Estado"), New TValue("SI"))
                    .Where(New TField("B", "Articulo_Id"), New TValue(pArticulo_Id))
                End With

                ' Restricts the detail rows (C) to the groups found by the first query.
                Dim Joins_Articulos As New TJoin(TTipoJoin.Inner, Consulta_ID_Sustitutos, "D")

                With Joins_Articulos
                    .Where(New TField("C", "Emp_Id"), New TField("D", "Emp_Id"))
                    .Where(New TField("C", "Sustituto_Id"), New TField("D", "Sustituto_Id"))
                End With

                Dim Consulta_ID_Articulos As New TQuery(_Transaccion.Conexion)

                With Consulta_ID_Articulos
                    ' DISTINCT collapses an article that appears in several matching groups into
                    ' one row per article and substitute type.
                    .Distinct = True
                    .Selected(New TField("C", "Articulo_Id"))
                    .Selected(New TField("C", "Sustituto_Tipo"))
                    .From(New TFrom("Articulo_Sustituto_Detalle", "C", True))
                    .From(Joins_Articulos)
                    ' Leaves out the requested article, so it is not listed as its own substitute.
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(pArticulo_Id))
                End With

                'Se Ejecuta el Query
                If Consulta_ID_Articulos.Open Then
                    If Consulta_ID_Articulos.RowCount > 0 Then
                        'Se hace un Recorrido antes de empezar a Buscar los Articulos Equivalentes.
                        For Each Fila As DataRow In Consulta_ID_Articulos.Data.Rows

                            ' Builds a quoted list, for example 'A1','A2',
                            lstArticulos = lstArticulos + "'" + Fila("Articulo_Id") + "',"

                        Next

                        ' Drops the trailing comma: 'A1','A2', becomes 'A1','A2'.
                        lstArticulos = Mid(lstArticulos, 1, Len(lstArticulos) - 1)

                        'Ahora Buscamos los ID de los Articulos Sustitutos.
                        If Consulta_ID_Sustitutos.Open Then

                            For Each Fila As DataRow In Consulta_ID_Sustitutos.Data.Rows

                                lstSustitutos = lstSustitutos & Fila.Item("Sustituto_Id").ToString() & ","

                            Next

                            ' Group ids are added without quotes, for example 3,7, becomes 3,7.
                            lstSustitutos = Mid(lstSustitutos, 1, Len(lstSustitutos) - 1)

                        End If

                        Tabla_Sustitutos = Buscar_Articulo_Info_Especifico(pEmp_id, pSuc_id, pBod_id, lstArticulos, pCliente_id, pVer_Incentivos, lstSustitutos)

                        If Not IsNothing(Tabla_Sustitutos) Then
                            Tabla_Sustitutos.TableName = "Sustitutos"

                            ' Every row gets the requested article id by default, linking each
                            ' substitute back to its source line.
                            Dim Columna As New DataColumn("Articulo", GetType(String))
                            Columna.DefaultValue = pArticulo_Id

                            Tabla_Sustitutos.Columns.Add(Columna)

                            ' Renames the "Id" column of the returned table to "Sustituto".
                            Tabla_Sustitutos.Columns("Id").ColumnName = "Sustituto"

                            ' The new table is added to _Data next to the tables already in it.
                            _Data.Tables.Add(Tabla_Sustitutos)

                        End If

                    End If

                    Consulta_ID_Articulos.Clear()

                End If

            End If

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

#End Region

End Class
