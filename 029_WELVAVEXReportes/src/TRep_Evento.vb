' Gets one event's report data from the stored procedure Rep_Evento, keyed by company and
' Evento_Id, and adds a copy of the result named "Evento" to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Evento
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()

        _Query = Nothing
        _Union = Nothing

        'configurar llamada al procedimiento almacenado
        _Store_Procedure.ResultData = True

        _Store_Procedure.SpName = "Rep_Evento"
        ' Parameters are positional: company first, then the event id.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Evento_Id), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then

            ' Copy carries this name into the table that is added to _Datos.
            Dt.TableName = "Evento"

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim Dt_Encabezado As New DataTable("Evento")

        Dt_Encabezado = Dt.Copy()

        Return Dt_Encabezado
    End Function

End Class
