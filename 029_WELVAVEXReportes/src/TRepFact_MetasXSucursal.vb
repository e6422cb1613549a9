' Runs the stored procedure Rep_Fact_Metas_X_Sucursal and loads its result as the MetasXSucursal
' table. Generar_Query clears _Query and _Union so that only _Store_Procedure describes the data
' source, and LlenarDataSet adds a copy of the returned table to _Datos.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TRepFact_MetasXSucursal
    Inherits TReporteBase

#Region "Llenar tablas"
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing
        'Se inicializan los parametros del Store Procedure

        With _Store_Procedure
            .ResultData = True
            .SpName = "Rep_Fact_Metas_X_Sucursal"


            ' Parameters are added in the order of the procedure parameters noted beside each
            ' call. The branches are passed as one string filter.
            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)                      '@Emp_Id int
            .Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)          '@Suc_Filtro VARCHAR(MAX)
            .Param(New TValue(_Param.Periodo), TTipoParamSP.Input)                      '@Periodo int
            ' Detallado selects "D" for the detailed result and "R" otherwise.
            If _Param.Detallado Then
                .Param(New TValue("D"), TTipoParamSP.Input)                             '@TipoR VARCHAR(1)
            Else
                .Param(New TValue("R"), TTipoParamSP.Input)                             '@TipoR VARCHAR(1)
            End If

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            ' The name is set before copying so that the copy added to _Datos carries it. The
            ' original Dt is not attached to _Datos.
            Dt.TableName = "MetasXSucursal"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim tabla As New DataTable("MetasXSucursal")
        ' The copy replaces the new table, so the returned table takes its name from Dt.
        tabla = Dt.Copy
        Return tabla
    End Function
#End Region

End Class
