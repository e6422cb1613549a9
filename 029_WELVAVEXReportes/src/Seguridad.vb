Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#Region "Seguridad"
''' <summary>
''' Security log of option validations for one company and module over a date range, oldest
''' first, with the user's id and name.
''' </summary>
Public Class TRepSeg_BitacoraGeneral
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub
#End Region
    Protected Overrides Sub Generar_Query()
        ' The document key is built by nesting concatenations joined with "-". Numeric ids are
        ' cast to Varchar first, and only the outermost piece is named Documento. For example,
        ' type FAC, company 1, branch 2, box 3 and document 45 give FAC-1-2-3-45.
        Dim Documento1 = New TConcat(New TField("A", "Bitacora_Tipo_Documento"), New TCast(New TField("A", "Emp_Id"), TypeField.Varchar), "", "-")
        Dim Documento2 = New TConcat(Documento1, New TCast(New TField("A", "Suc_Id"), TypeField.Varchar), "", "-")
        Dim Documento3 = New TConcat(Documento2, New TCast(New TField("A", "Caja_Id"), TypeField.Varchar), "", "-")
        Dim Documento = New TConcat(Documento3, New TCast(New TField("A", "Bitacora_Documento"), TypeField.Varchar), "Documento", "-")

        With _Query
            .Selected(Documento)
            .Selected(New TField("A", "Bitacora_Fecha_Validacion", "Fecha"))
            .Selected(New TField("A", "Bitacora_Descripcion", "Descripcion"))
            .Selected(New TField("A", "Bitacora_Comentario", "Comentario"))
            ' For example, user 7 named Ana appears as 7-Ana.
            .Selected(New TConcat(New TCast(New TField("A", "Usuario_Id"), TypeField.Varchar), New TField("B", "Usuario_Nombre"), "Usuario", "-"))

            .From(New TFrom("Seg_Bitacora_Validacion_Opcion", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Param.Modulo_id))

            ' Both days are inclusive: the date is compared as a date, from midnight of
            ' Fecha_Inicio to before midnight of the day after Fecha_Fin, whatever time they carry.
            .Where(New TField("A", "Bitacora_fecha_validacion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
            .Where(New TField("A", "Bitacora_fecha_validacion"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
            ' This is an inner join, so log entries whose user has no Seg_Usuario row are
            ' dropped.
            .Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            .OrdenBy("A", "Bitacora_fecha_validacion", TipoOrden.Ascendente)
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' Both log reports name their table Seg_Bitacora.
            Dt.TableName = "Seg_Bitacora"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
''' <summary>
''' Same report as TRepSeg_BitacoraGeneral, narrowed to one menu option. Keep the shared columns
''' and filters in step with it.
''' </summary>
Public Class TRepSeg_BitacoraXOpcion
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub
#End Region
    Protected Overrides Sub Generar_Query()
        With _Query
            Dim Documento1 = New TConcat(New TField("A", "Bitacora_Tipo_Documento"), New TCast(New TField("A", "Emp_Id"), TypeField.Varchar), "", "-")
            Dim Documento2 = New TConcat(Documento1, New TCast(New TField("A", "Suc_Id"), TypeField.Varchar), "", "-")
            Dim Documento3 = New TConcat(Documento2, New TCast(New TField("A", "Caja_Id"), TypeField.Varchar), "", "-")
            Dim Documento = New TConcat(Documento3, New TCast(New TField("A", "Bitacora_Documento"), TypeField.Varchar), "Documento", "-")

            With _Query
                .Selected(Documento)
                .Selected(New TField("A", "Bitacora_Fecha_Validacion", "Fecha"))
                .Selected(New TField("A", "Bitacora_Descripcion", "Descripcion"))
                .Selected(New TField("A", "Bitacora_Comentario", "Comentario"))
                .Selected(New TConcat(New TCast(New TField("A", "Usuario_Id"), TypeField.Varchar), New TField("B", "Usuario_Nombre"), "Usuario", "-"))

                .From(New TFrom("Seg_Bitacora_Validacion_Opcion", "A", True))
                .From(New TFrom("Seg_Usuario", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Param.Modulo_id))

                ' Menu and option filters are the only difference from the general log.
                .Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Param.Menu_Id))
                .Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Param.Opcion_id))

                .Where(New TField("A", "Bitacora_fecha_validacion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                .Where(New TField("A", "Bitacora_fecha_validacion"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                .Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

                .OrdenBy("A", "Bitacora_fecha_validacion", TipoOrden.Ascendente)
            End With
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Seg_Bitacora"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class

#End Region
