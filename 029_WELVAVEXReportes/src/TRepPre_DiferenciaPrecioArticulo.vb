' Report with no query of its own; LlenarDataSet renames the given result table to
' DiferenciaPrecioArticulo and adds a copy of it to the report dataset, and it adds nothing when
' the table is null.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepPre_DiferenciaPrecioArticulo
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "DiferenciaPrecioArticulo"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim wDt As New Data.DataTable("DiferenciaPrecioArticulo")
        wDt = Dt.Copy
        Return wDt
    End Function
End Class
