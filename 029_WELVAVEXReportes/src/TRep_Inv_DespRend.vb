' Builds a dispatch-performance report from two stored procedures. Generar_Query runs
' Rep_Inv_Desp_Rendimiento at once on its own TStoreProcedure, using the transaction's connection,
' and places that result in the data set as Rendimiento. It then sets up the base report's
' procedure, Rep_Inv_DespEstados_Fecha, and LlenarDataSet adds that procedure's result as Estados.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Inv_DespRend
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Despacho")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True

        ' A separate procedure object is used so that this call runs here and leaves
        ' _Store_Procedure free for the second procedure.
        Dim SpRendimiento As New TStoreProcedure(_Transaccion.Conexion)
        With SpRendimiento
            .ResultData = True
            .SpName = "Rep_Inv_Desp_Rendimiento"

            '@Empresa bigint, @CEDI TCEDIPK, @Fecha_Inicio DateTime, @Fecha_Fin DateTime, @Horas int, @MINXLINEA Float
            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
            .Param(New TValue(_Param.CEDI), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
            .Param(New TValue(4), TTipoParamSP.Input)
            .Param(New TValue(21), TTipoParamSP.Input)
            .Param(New TValue(_Param.MinutosXLinea), TTipoParamSP.Input)

            ' If the call fails, the error is saved together with this object and the method name.
            ' The method still goes on to set up the second procedure.
            If .Execute Then
                If Not IsNothing(.Data) Then
                    .Data.TableName = "Rendimiento"
                    ' The data set is emptied before Rendimiento is added, which drops tables left
                    ' from earlier. Estados is added later in LlenarDataSet, so this Clear does
                    ' not remove it. If no data comes back, nothing is cleared.
                    _Datos.Tables.Clear()
                    _Datos.Tables.Add(SpRendimiento.Data)
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SpRendimiento.MSG_Error, "Generar_Query")
            End If
        End With


        ' The parameters are positional, and the order must follow the procedure's signature.
        _Store_Procedure.SpName = "Rep_Inv_DespEstados_Fecha"

        '@Empresa bigint, @CEDI TCEDIPK,@Fecha_Inicio DateTime, @Fecha_Fin DateTime
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.CEDI), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Estados"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
