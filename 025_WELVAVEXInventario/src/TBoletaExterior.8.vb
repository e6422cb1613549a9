' Loads one archived exterior receipt into this manager's data set, together with the creation
' date of its calculation. The receipt is found by the Emp_Id, Suc_Id, Bodega_Id and Boleta_Id
' already set in _Cols. The matching header row becomes the "Encabezado" table, and then
' Llenar_Boleta_Exterior_Detalle(True) fills the detail.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaExterior
    Inherits TManagerTable

#Region " Metodos del Manager "

    ''' <summary>
    ''' Returns True whenever the query runs, even if no row matches; in that case _Eof and _Data
    ''' are left unchanged, so callers must check _Eof to know whether a receipt was found.
    ''' </summary>
    Private Function Buscar_Boleta_Exterior_Historico() As Boolean
        Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
        Q.Selected(New TField("A", "Emp_Id"))
        Q.Selected(New TField("A", "Suc_Id"))
        Q.Selected(New TField("A", "Bodega_Id"))
        Q.Selected(New TField("A", "Boleta_Id"))
        Q.Selected(New TField("A", "Calculo_Id"))
        Q.Selected(New TField("B", "Calculo_Fecha_Crea"))
        Q.Selected(New TField("A", "Usuario_Id"))
        Q.Selected(New TField("0 Prov_Id"))
        Q.Selected(New TField("0 Prov_Nombre"))
        Q.Selected(New TField("0 Orden_Consignacion"))
        Q.Selected(New TField("A", "Boleta_Fecha"))
        Q.Selected(New TField("A", "Boleta_Subtotal"))
        Q.Selected(New TField("A", "Boleta_Descuento"))
        Q.Selected(New TField("A", "Boleta_Impuesto"))
        Q.Selected(New TField("A", "Boleta_Total"))
        Q.Selected(New TField("A", "Boleta_Estado"))
        Q.Selected(New TField("A", "Boleta_Fecha_Aplica"))
        Q.Selected(New TField("A", "Boleta_Usuario_Aplica"))
        Q.Selected(New TField("A", "Boleta_Fecha_Anula"))
        Q.Selected(New TField("A", "Boleta_Usuario_Anula"))
        Q.Selected(New TField("A", "Boleta_Subtotal_Dolar"))
        Q.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
        Q.From(New TFrom("Calculo_Encabezado", "B", True))
        Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        Q.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
        ' Joins B to A on company, branch and calculation, so a history header without a matching
        ' Calculo_Encabezado row is not returned.
        Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        Q.Where(New TField("B", "Calculo_Id"), OperadoresFiltros.Igual, New TField("A", "Calculo_Id"))
        If (Q.Open = True) Then
            If (Q.RowCount > 0) Then
                _Eof = False
                ' Clears earlier data before adding the "Encabezado" table, so the detail load
                ' that follows sees only this header.
                Me.Clear()
                Q.Data.TableName = "Encabezado"
                _Data.Tables.Add(Q.Data)
                Llenar_Boleta_Exterior_Detalle(True)
            End If
            Return (True)
        Else
            ' On a query failure the error is logged and also kept in _MsgError for the caller.
            Metodos.Save_Msg(Me, Q.MSG_Error, "Buscar_Boleta_Exterior_Historico")
            Me._MsgError = Q.MSG_Error
            Return (False)
        End If
    End Function
#End Region

End Class
