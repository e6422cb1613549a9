' Builds an inventory report of stock by warehouse and supplier. Generar_Query fills the inherited
' _Query with five tables: article stock per warehouse, article, warehouse, article-supplier link
' and supplier. It filters them by the company, branches, suppliers and warehouses in _Param and
' keeps only rows whose stock is not zero. LlenarDataSet takes the resulting DataTable, names it
' and adds a copy to the inherited _Datos dataset. Both methods are Protected Overrides of
' TReporteBase, so the base class decides when they run.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_PorBodegaProveedor
    Inherits TReporteBase

#Region " Constructores "

    ''' <summary>
    ''' Forwards the report parameters and the dataset name DsReportes to the base constructor; this
    ''' class keeps no state of its own.
    ''' </summary>
    Public Sub New( _
ByVal pParamRep As TParamRep _
   )
        MyBase.New(pParamRep, "DsReportes") '_Datos, Se ira configurando en las clases derivadas de TReporteBase
    End Sub

#End Region

#Region " Metodos Generar Reporte "

    Protected Overrides Sub Generar_Query()

        ' The five From entries carry no join conditions themselves; the tables are related only
        ' through the field-equality Where clauses further down.
        With _Query

            .Selected( _
                New TField("B", "Articulo_Id", "Articulo_Id") _
                )
            .Selected( _
                New TField("B", "Articulo_Nombre", "Articulo_Nombre") _
                )
            .Selected( _
                New TField("A", "AxB_Existencia", "AxB_Existencia") _
                )
            .Selected( _
                New TField("P", "Prov_Id", "Prov_Id") _
                )
            .Selected( _
                New TField("P", "Prov_Nombre", "Prov_Nombre") _
                )
            .Selected( _
                New TField("C", "Bodega_Nombre", "Bodega_Nombre") _
                )
            .Selected( _
                New TField("C", "Bodega_Id", "Bodega_Id") _
                )
            .From( _
                New TFrom("Articulo_x_Bodega", "A", True) _
                )
            .From( _
                New TFrom("Articulo", "B", True) _
                )
            .From( _
                New TFrom("Bodega", "C", True) _
                )
            .From( _
                New TFrom("Articulo_X_Proveedor", "E", True) _
                )
            .From( _
                New TFrom("Proveedor", "P", True) _
                )
            ' The company must match exactly, while branches, suppliers and warehouses each come
            ' from _Param as a set and are matched with En.
            .Where( _
                New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _
                New TValue(_Param.Empresa) _
                )
            .Where( _
                New TField("A", "Suc_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Sucursales) _
                )
            ' Suppliers are filtered on the article-supplier link E rather than on Proveedor, so
            ' an article linked to several selected suppliers appears once per matching link.
            .Where( _
                New TField("E", "Prov_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Proveedores) _
                )
            .Where( _
                New TField("A", "Bodega_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Bodegas) _
                )
            ' Article and warehouse rows are matched to the stock row on company plus their key
            ' columns, so a stock row never joins data from another company.
            .Where( _
                New TField("A", "Emp_ID"), OperadoresFiltros.Igual, _
                New TField("B", "Emp_ID") _
                )
            .Where( _
                New TField("A", "Articulo_id"), OperadoresFiltros.Igual, _
                New TField("B", "Articulo_Id") _
                )
            .Where( _
                New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _
                New TField("C", "Emp_Id") _
                )
            .Where( _
                New TField("A", "Suc_Id"), OperadoresFiltros.Igual, _
                New TField("C", "Suc_Id") _
                )
            .Where( _
                New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, _
                New TField("C", "Bodega_Id") _
                )
            .Where( _
                New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _
                New TField("E", "Emp_Id") _
                )
            .Where( _
                New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, _
                New TField("E", "Articulo_Id") _
                )
            ' Proveedor is reached only through E, on company and supplier id; it supplies the
            ' supplier name.
            .Where( _
                New TField("E", "Emp_Id"), OperadoresFiltros.Igual, _
                New TField("P", "Emp_Id") _
            )
            .Where( _
                New TField("E", "Prov_Id"), OperadoresFiltros.Igual, _
                New TField("P", "Prov_Id") _
                )
            ' Only rows with zero stock are dropped; negative stock still passes because the test
            ' is Diferente rather than Mayor.
            .Where( _
                   New TField("A", "AxB_Existencia"), OperadoresFiltros.Diferente, _
                   New TValue(0) _
                   )
        End With

    End Sub

#End Region

#Region " Metodos generar DataSet "

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        ' A Nothing table is skipped, and _Datos then gets no table for this report.
        If Not IsNothing(Dt) Then
            ' The name is set on the incoming table before it is copied, so the copy added to
            ' _Datos carries the same name.
            Dt.TableName = "RepInv_PorBodegaProveedor"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    ''' <summary>
    ''' Returns Dt.Copy(), a separate table with the same schema, rows and name, so later changes to
    ''' Dt do not reach the table stored in _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim VTabla As New DataTable("RepInv_ProductoDanado")

        VTabla = Dt.Copy()

        Return VTabla

    End Function

#End Region

End Class
