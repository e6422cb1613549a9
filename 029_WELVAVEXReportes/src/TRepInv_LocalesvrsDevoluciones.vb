' Runs the stored procedure with company, branch, providers and date bounds as inputs. It names
' the returned table, adds an empty Titulo column through a copy, and places that copy in the
' DsReportes2 dataset.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_LocalesvrsDevoluciones
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Clearing the query and union leaves the stored procedure as the only source.
        Me._Query = Nothing
        Me._Union = Nothing

        WITH Me._Store_Procedure
            .ResultData = True
            .SpName =  "Rep_Entradas_vrs_Devoluciones"
            .Param(New TValue(Me._Param.Empresa), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Sucursal), TTipoParamSP.Input)
            ' The provider list is passed as a string set, not a plain value.
            .Param(new TConjuntoString(Me._Param.Proveedores), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Fecha_Inicio), TTipoParamSP.Input)
            .Param(New TValue(Me._Param.Fecha_Fin), TTipoParamSP.Input)
        END With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "Entradas_vrs_Devoluciones"
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))

        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Encabezado As DataTable = New DataTable("Entradas_vrs_Devoluciones")
        ' The copy takes Dt's rows, columns and the name set in LlenarDataSet.
        Encabezado = Dt.Copy()
        ' Titulo is added as a string column, and every row holds DBNull in it.
        Encabezado.Columns.Add("Titulo")

        Return Encabezado

    End Function
End Class
