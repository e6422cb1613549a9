' Builds a two-stage report from stored procedures. Generar_Query clears the dataset and
' configures the summary procedure. When a table reaches LlenarDataSet it is stored as
' VentasXVendedorDepto, and ConsultaDetalle then runs the detail procedure with the same
' parameters, storing its table as VentasXVendedorDeptoDetalle.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Fact_Ventas_Vendedor_Departamento : Inherits TReporteBase
    
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()


        ' The end bound is Fecha_Fin plus one day, the same value ConsultaDetalle sends.
        Dim Fecha_Aux As Date = _Param.Fecha_Fin.AddDays(1)

        _Query = Nothing
        _Union = Nothing
        _Datos.Tables.Clear()

        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Rep_VentasXVendedorDepa"
        _Store_Procedure.ResultData = True

        'agregar parametros
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)

        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(Fecha_Aux), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Vendedores), TTipoParamSP.Input)

    End Sub

    ''' <summary>
    ''' Reuses _Store_Procedure with the same five parameters, in the same order as Generar_Query,
    ''' for the detail procedure and runs it here; tables already in _Datos are kept.
    ''' </summary>
    Protected Sub ConsultaDetalle()

        Dim Fecha_Aux As Date = _Param.Fecha_Fin.AddDays(1)

        _Query = Nothing
        _Union = Nothing


        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Rep_VentasXVendedorDepa_Detalle"
        _Store_Procedure.ResultData = True

        'agregar parametros
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)

        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(Fecha_Aux), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Vendedores), TTipoParamSP.Input)

        If _Store_Procedure.Execute Then
            If Not IsNothing(_Store_Procedure.Data) Then
                _Store_Procedure.Data.TableName = "VentasXVendedorDeptoDetalle"
                _Datos.Tables.Add(_Store_Procedure.Data)
            End If

            ' _Store_Procedure1 is optional; when set and it runs, its table is named SP1 and
            ' passed to LlenarDataSet, which renames it VentasXVendedorDepto and calls
            ' ConsultaDetalle again.
            If Not IsNothing(_Store_Procedure1) Then
                If _Store_Procedure1.Execute Then
                    _Store_Procedure1.Data.TableName = "SP1"
                    LlenarDataSet(_Store_Procedure1.Data)
                Else
                    _SQL = _Store_Procedure1.SQL
                    _Msg_error = _Store_Procedure1.MSG_Error
                End If
            End If
        Else
            ' A failure is not raised: the SQL and error text are left in _SQL and _Msg_error for
            ' the caller to read.
            _SQL = _Store_Procedure.SQL
            _Msg_error = _Store_Procedure.MSG_Error
        End If

    End Sub

    ''' <summary>
    ''' The summary table is added before ConsultaDetalle runs, so the detail table, when present,
    ''' follows it in _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "VentasXVendedorDepto"
            _Datos.Tables.Add(Dt)
            ConsultaDetalle()
        End If
    End Sub
End Class
