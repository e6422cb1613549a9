Imports WELVAVEX.AccesoDatos

''' <summary>
''' Bulk load of rotation limits from a sheet: one row per company, branch, warehouse and article
''' with AxC_Rotacion_Minimo and AxC_Rotacion_Maximo (015 TCompras.AXC_*MasivaMinMax).
''' </summary>
Partial Public Class TArticuloXCompra

    ''' <summary>
    ''' Copies the first table of pDsArticulos into Data with an Error column: the row's purchasing
    ''' record must exist and its minimum may not exceed its maximum. True when every row passes.
    ''' </summary>
    Public Function Validacion_Carga_Masiva(ByVal pDsArticulos As DataSet) As Boolean
        Try
            Dim vTabla As DataTable = pDsArticulos.Tables(0).Copy
            If Not vTabla.Columns.Contains("Error") Then vTabla.Columns.Add("Error", GetType(String))
            Dim vValido As Boolean = True
            For Each DR As DataRow In vTabla.Rows
                Dim vError As String = ""
                Dim vSel As New TQuery(Me._Transaccion.Conexion)
                vSel.Selected(New TField("A", "Articulo_Id"))
                vSel.From(New TFrom("Articulo_x_Compra", "A", True))
                vSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(DR("Emp_Id")))
                vSel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(DR("Suc_Id")))
                vSel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(DR("Bodega_Id")))
                vSel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(DR("Articulo_Id")))
                If Not vSel.Open Then
                    vError = vSel.MSG_Error
                ElseIf vSel.RowCount <= 0 Then
                    vError = "El artículo no existe en la sucursal y bodega"
                ElseIf CDbl(DR("AxC_Rotacion_Minimo")) > CDbl(DR("AxC_Rotacion_Maximo")) Then
                    vError = "El mínimo es mayor que el máximo"
                End If
                DR("Error") = vError
                If vError <> "" Then vValido = False
            Next
            Me.Clear()
            Me._Data.Tables.Add(vTabla)
            Me._MsgError = ""
            Return vValido
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the minimum and maximum of every row of the first table of pDsArticulos.
    ''' </summary>
    Public Function ActualizarMasivaMinMax(ByVal pDsArticulos As DataSet, ByVal pUsuarioModifica As Integer) As Boolean
        Try
            Dim vUpd As New TUpdate(Me._Transaccion.Conexion)
            For Each DR As DataRow In pDsArticulos.Tables(0).Rows
                vUpd.Clear()
                vUpd.Table = "Articulo_x_Compra"
                vUpd.SetValue("AxC_Rotacion_Minimo", New TValue(DR("AxC_Rotacion_Minimo")))
                vUpd.SetValue("AxC_Rotacion_Maximo", New TValue(DR("AxC_Rotacion_Maximo")))
                vUpd.SetValue("AxC_Fec_Actualizacion", New TValue(Now))
                vUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(DR("Emp_Id")))
                vUpd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(DR("Suc_Id")))
                vUpd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(DR("Bodega_Id")))
                vUpd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(DR("Articulo_Id")))
                If Not vUpd.Execute() Then
                    Me._MsgError = vUpd.MSG_Error
                    Return False
                End If
            Next
            Me._MsgError = ""
            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
