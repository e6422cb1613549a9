' Runs the stored procedure Rep_Inv_CostosCadena instead of building a select query. It passes the
' company, the branch set as a string set, and a comparison text chosen from
' _Param.Cantidad_Existencia. The resulting table is copied, and a Titulo column is added before
' the copy is stored in _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_CostoCadenaSucursal
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        ' The parameters are added in sequence without names, so their call order is the order in
        ' which they are passed.
        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_CostosCadena"
        _Store_Procedure.Param(New TValue(_Param.Empresa))
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales))

        ' Maps codes 0 to 6 to comparison texts. For example, 2 gives "< 0". A value outside 0 to
        ' 6 matches no case, so no third parameter is added.
        Select Case _Param.Cantidad_Existencia
            Case 0
                _Store_Procedure.Param(New TValue("> 0"))
            Case 1
                _Store_Procedure.Param(New TValue(">= 0"))
            Case 2
                _Store_Procedure.Param(New TValue("< 0"))
            Case 3
                _Store_Procedure.Param(New TValue("<= 0"))
            Case 4
                _Store_Procedure.Param(New TValue("= 0"))
            Case 5
                _Store_Procedure.Param(New TValue("<>0"))
            Case 6
                _Store_Procedure.Param(New TValue(" "))
        End Select

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "CostoCadenaSucursal"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of Dt, made with DataTable.Copy, with an added string column Titulo. The
    ''' caller's table gains no column. The copy carries Dt's name, which LlenarDataSet sets to
    ''' CostoCadenaSucursal.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtg As DataTable = New DataTable("CostoCadenaSucursal")
        dtg = Dt.Copy
        dtg.Columns.Add("Titulo")
        Return dtg


    End Function

End Class
