' Lists article prices per branch for the chosen company and branches, keeping only rows where
' none of the six price slots has state "A". Branch and article names are added to each row. For
' each slot, a separate query is built that looks up the name of the price policy referenced by
' that slot's policy column. That query is rendered to SQL text and embedded in the main select
' list as a correlated subquery. The result table is renamed and a copy is added to the report
' dataset.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#Region "Reportes de Stock"

''' <summary>
''' Price report that passes the dataset name "DsReportes" to the base constructor.
''' </summary>
Public Class TRepPre_PrecioSinAplicar
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region
#Region "Generar Query"
    Protected Overrides Sub Generar_Query()
        ' The six lookup queries share the transaction's connection. Here they are used only for
        ' the SQL text they generate.
        Dim Sql_Politica1 As New TQuery(_Transaccion.Conexion)
        Dim Sql_Politica2 As New TQuery(_Transaccion.Conexion)
        Dim Sql_Politica3 As New TQuery(_Transaccion.Conexion)
        Dim Sql_Politica4 As New TQuery(_Transaccion.Conexion)
        Dim Sql_Politica5 As New TQuery(_Transaccion.Conexion)
        Dim Sql_Politica6 As New TQuery(_Transaccion.Conexion)

        ' Each lookup compares Politica_Id with a column of alias "A", which belongs to the outer
        ' query. The text therefore only resolves once it is embedded in the main query, where "A"
        ' is Precio_Articulo_X_Sucursal.
        With Sql_Politica1
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio1"))
        End With

        With Sql_Politica2
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio2"))
        End With

        With Sql_Politica3
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio3"))
        End With

        With Sql_Politica4
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio4"))
        End With

        With Sql_Politica5
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio5"))
        End With

        With Sql_Politica6
            .Selected(New TField("Politica_Nombre"))
            .From(New TFrom("Precio_Politica", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TField("A", "PAxS_Politica_Precio6"))
        End With

        ' Genere_Query is called on every lookup before its SQL property is read in the select
        ' list below, so the text reflects the clauses built above.
        Sql_Politica1.Genere_Query()
        Sql_Politica2.Genere_Query()
        Sql_Politica3.Genere_Query()
        Sql_Politica4.Genere_Query()
        Sql_Politica5.Genere_Query()
        Sql_Politica6.Genere_Query()
        With _Query
            ' After branch and article, the columns repeat in groups for slots 1 to 6: price,
            ' current, previous, policy id, policy name and state.
            .Selected(New TField("B", "Suc_id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("A", "PAxS_Precio1"))
            .Selected(New TField("A", "PAxS_Precio1_Actual"))
            .Selected(New TField("A", "PAxS_Precio1_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio1"))
            ' The rendered lookup is selected under the alias "Politica1", giving the policy name
            ' for slot 1 on each row. Slots 2 to 6 follow the same pattern.
            .Selected(New TValue(Sql_Politica1.SQL, "Politica1", True))
            .Selected(New TField("A", "PAxS_Precio1_Estado"))

            .Selected(New TField("A", "PAxS_Precio2"))
            .Selected(New TField("A", "PAxS_Precio2_Actual"))
            .Selected(New TField("A", "PAxS_Precio2_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio2"))
            .Selected(New TValue(Sql_Politica2.SQL, "Politica2", True))
            .Selected(New TField("A", "PAxS_Precio2_Estado"))

            .Selected(New TField("A", "PAxS_Precio3"))
            .Selected(New TField("A", "PAxS_Precio3_Actual"))
            .Selected(New TField("A", "PAxS_Precio3_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio3"))
            .Selected(New TValue(Sql_Politica3.SQL, "Politica3", True))
            .Selected(New TField("A", "PAxS_Precio3_Estado"))

            .Selected(New TField("A", "PAxS_Precio4"))
            .Selected(New TField("A", "PAxS_Precio4_Actual"))
            .Selected(New TField("A", "PAxS_Precio4_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio4"))
            .Selected(New TValue(Sql_Politica4.SQL, "Politica4", True))
            .Selected(New TField("A", "PAxS_Precio4_Estado"))

            .Selected(New TField("A", "PAxS_Precio5"))
            .Selected(New TField("A", "PAxS_Precio5_Actual"))
            .Selected(New TField("A", "PAxS_Precio5_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio5"))
            .Selected(New TValue(Sql_Politica5.SQL, "Politica5", True))
            .Selected(New TField("A", "PAxS_Precio5_Estado"))

            .Selected(New TField("A", "PAxS_Precio6"))
            .Selected(New TField("A", "PAxS_Precio6_Actual"))
            .Selected(New TField("A", "PAxS_Precio6_Anterior"))
            .Selected(New TField("A", "PAxS_Politica_Precio6"))
            .Selected(New TValue(Sql_Politica6.SQL, "Politica6", True))
            .Selected(New TField("A", "PAxS_Precio6_Estado"))

            ' The three tables are joined only through the company, branch and article equalities
            ' in the WHERE clauses that follow.
            .From(New TFrom("Precio_Articulo_X_Sucursal", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Articulo", "C", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))


            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Restricts the rows to the branches listed in _Param.Sucursales, rendered as a set
            ' for the "En" operator.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' These six conditions sit alongside the join equalities, so a row is kept only when
            ' every slot's state differs from "A". For example, states P, P, A, P, P, P exclude
            ' the row, while six "P" states keep it.
            .Where(New TField("A", "PAxS_Precio1_Estado"), OperadoresFiltros.Diferente, New TValue("A"))
            .Where(New TField("A", "PAxS_Precio2_Estado"), OperadoresFiltros.Diferente, New TValue("A"))
            .Where(New TField("A", "PAxS_Precio3_Estado"), OperadoresFiltros.Diferente, New TValue("A"))
            .Where(New TField("A", "PAxS_Precio4_Estado"), OperadoresFiltros.Diferente, New TValue("A"))
            .Where(New TField("A", "PAxS_Precio5_Estado"), OperadoresFiltros.Diferente, New TValue("A"))
            .Where(New TField("A", "PAxS_Precio6_Estado"), OperadoresFiltros.Diferente, New TValue("A"))

        End With
    End Sub
#End Region
    ''' <summary>
    ''' When no table is returned, nothing is added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Tabla As New DataTable("PrecioSinAplicar")
        ' Dt is renamed before it is copied. The copy therefore carries the name
        ' "PrecioSinAplicar" along with Dt's columns and rows. Only the copy goes into _Datos, and
        ' Dt itself stays outside the dataset.
        Dt.TableName = "PrecioSinAplicar"

        _Tabla = Dt.Copy
        Return _Tabla
    End Function

End Class
#End Region
