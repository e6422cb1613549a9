' Requests stock balances from the stored procedure Rep_Inv_ExistenciasXDep, filtered by company,
' branch, warehouse, department and article sets plus a quantity comparison. Generar_Query clears
' the query and union fields and adds the procedure parameters from _Param. LlenarDataSet adds the
' table it receives to _Datos under the name SaldosXBodega.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_SaldosXDepartamento
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing
        _Store_Procedure.ResultData = True


        _Store_Procedure.SpName = "Rep_Inv_ExistenciasXDep"

        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Bodegas), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Departamentos), TTipoParamSP.Input)
        ' When all articles are selected, a single blank is sent in place of an article set.
        If _Param.TodosArticulos Then
            _Store_Procedure.Param(New TValue(" "), TTipoParamSP.Input)
        Else
            ' Single quotes in the article list are doubled before it is wrapped as a set.
            _Store_Procedure.Param(New TConjuntoString(_Param.Articulos.Replace("'", "''")), TTipoParamSP.Input)
        End If

        ' Options 0 to 6 map to comparison texts such as "> 0", and option 6 sends a blank; any
        ' other value adds no parameter at all.
        Select Case _Param.Cantidad_Existencia
            Case 0
                _Store_Procedure.Param(New TValue("> 0"), TTipoParamSP.Input)
            Case 1
                _Store_Procedure.Param(New TValue(">= 0"), TTipoParamSP.Input)
            Case 2
                _Store_Procedure.Param(New TValue("< 0"), TTipoParamSP.Input)
            Case 3
                _Store_Procedure.Param(New TValue("<= 0"), TTipoParamSP.Input)
            Case 4
                _Store_Procedure.Param(New TValue("= 0"), TTipoParamSP.Input)
            Case 5
                _Store_Procedure.Param(New TValue("<>0"), TTipoParamSP.Input)
            Case 6
                _Store_Procedure.Param(New TValue(" "), TTipoParamSP.Input)
        End Select

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table is skipped, so _Datos is left unchanged.
        If Not IsNothing(Dt) Then
            Dt.TableName = "SaldosXBodega"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
