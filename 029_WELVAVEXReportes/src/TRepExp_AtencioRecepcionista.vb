' Defines no query of its own. Given a result table, it renames it and adds a copy of it to the
' report's dataset.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_AtencioRecepcionista
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If IsNothing(Dt) Then
            Exit Sub
        End If

        Dt.TableName = "AtencioRecepcionista"
        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt_Cliente As New DataTable("AtencioRecepcionista")
        ' The copy takes the name the caller set on Dt. Unlike Dt, it belongs to no dataset, so
        ' Tables.Add accepts it.
        _Dt_Cliente = Dt.Copy

        Return _Dt_Cliente

    End Function

End Class
