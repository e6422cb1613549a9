''' <summary>
''' Lists cash closings that are not closed for one company and a set of branches, with branch, cash
''' register and user details. Generar_Query fills the inherited _Query builder with the selected
''' columns, four source tables, value filters and field-to-field conditions linking those tables,
''' and orders the rows by branch id. LlenarDataSet then stores the result in the report DataSet as
''' a table named CIERRES.
''' </summary>
Public Class TRepFact_CierresPendientes
    Inherits TReporteBase

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CC", "Cierre_id", "Cierre_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CC", "Usuario_id", "Usuario_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CC", "Operacion_id", "Operacion_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CC", "Cierre_Fecha_Apertura", "Cierre_Fecha_Apertura"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CC", "Cierre_Estado", "Cierre_Estado"))
            .Selected(New WELVAVEX.AccesoDatos.TField("SU", "Usuario_Nombre", "Usuario_Nombre"))

            .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Caja", "C", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre", "CC", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Seg_Usuario", "SU", True))

            ' The value filters narrow the rows to the chosen company and the branches in
            ' Sucursales.
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
            ' Any Cierre_Estado other than the literal CLOSE is kept, so every other state counts
            ' as pending.
            .Where(New WELVAVEX.AccesoDatos.TField("CC", "Cierre_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue("CLOSE"))

            ' These conditions compare two fields with the same default operator as the company
            ' filter and tie the tables together. Branch links to register by company and branch.
            ' Register links to closing by company, branch and register id. Closing links to user
            ' by user id.
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), , New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"), , New WELVAVEX.AccesoDatos.TField("C", "Suc_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), , New WELVAVEX.AccesoDatos.TField("CC", "Emp_id"))
            .Where(New WELVAVEX.AccesoDatos.TField("C", "Suc_Id"), , New WELVAVEX.AccesoDatos.TField("CC", "Suc_id"))
            .Where(New WELVAVEX.AccesoDatos.TField("C", "Caja_Id"), , New WELVAVEX.AccesoDatos.TField("CC", "Caja_id"))
            .Where(New WELVAVEX.AccesoDatos.TField("CC", "Usuario_id"), , New WELVAVEX.AccesoDatos.TField("SU", "Usuario_Id"))

            ' Closings are grouped by branch id, and the builder sets no further ordering within a
            ' branch.
            .OrdenBy("S", "Suc_Id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtTabla As New Data.DataTable

        ' Renames the caller's table too. Copy brings the rows and the name, and it returns a
        ' table that belongs to no DataSet, which Tables.Add requires. Adding a second CIERRES
        ' table to the same DataSet would throw a duplicate-name error.
        Dt.TableName = "CIERRES"

        dtTabla = Dt.Copy

        dtTabla.TableName = "CIERRES"

        Return dtTabla
    End Function
End Class
