' Runs one stored procedure for a company, a set of branches, a date range and a set of banks, and
' puts its result into the report dataset. `_Store_Procedure`, `_Datos` and `_Param` come from
' `TReporteBase`. `Generar` calls `Generar_Query` first, then judges success only by whether the
' procedure left an error message. When no rows come back, a table named "Vacio" is added, so the
' caller gets an empty dataset instead of a missing table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Public Class TRepDep_AjustesManuales
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Public Overrides Function Generar() As Boolean

        Try
            Generar_Query()

            ' An empty error message counts as success, whether the procedure returned rows or
            ' not.
            If _Store_Procedure.MSG_Error.Equals("") Then
                If _Datos.Tables.Contains("Vacio") Then
                    ' "Vacio" exists only when no rows came back. `Generar_Query` cleared every
                    ' table before adding it, so it is table 0.
                    _Datos.Tables(0).Clear()
                    Return True
                Else
                    Return True

                End If

            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _Msg_error = ex.Message
            Return False
        End Try

    End Function
    Protected Overrides Sub Generar_Query()


        Dim Parametros_Sucursal As Welvavex.Parametros.TParametrosSucursal

        Parametros_Sucursal = New TParametrosSucursal(_Transaccion.Conexion)

        ' Dropping old tables first keeps a repeated call from stacking results, and leaves
        ' "Vacio" alone in the empty case.
        _Datos.Tables.Clear()

        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Rep_Depositos_AjusteManuales"
        _Store_Procedure.ResultData = True

        ' Parameters go by position, so this order must match the procedure: company, branch set,
        ' start date, end date, bank set.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Bancos), TTipoParamSP.Input)

        If _Store_Procedure.Execute Then

            If _Store_Procedure.RowAfected > 0 Then

                ' A copy of `Data`, not `Data` itself, is added, under the name "Rep_Depositos".
                _Store_Procedure.Data.TableName = "Rep_Depositos"
                _Datos.Tables.Add(_Store_Procedure.Data.Copy())

            Else
                _Datos.Tables.Add("Vacio")

            End If

        Else
            ' Only the message is logged here. `Generar` then reads the same `MSG_Error` and
            ' returns False.
            Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar_Query")

        End If


    End Sub
End Class
