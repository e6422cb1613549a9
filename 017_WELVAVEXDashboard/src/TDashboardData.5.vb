Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Collections.Generic

Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Metas
Imports WELVAVEX.Manager
Imports WELVAVEX.RRHH

Partial Public Class TDashboardData
    Inherits TManagerTable
#Region "Consultas"

''' <summary>
''' Returns the latest shrinkage generation date for the company, counting only branches linked
''' to the given role and user. Returns 1900-01-01 when the date cannot be found.
''' </summary>
Public Function Consulta_Fecha_Mermas(ByVal pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date

    Dim Fecha As Date = System.DateTime.Now.Date
    Dim Emp_Id As Integer = pEmp_Id
    Dim lstSucIds As New List(Of Integer)
    Dim oDrs As DataRowCollection
    Dim nuevaLista As List(Of TRegMermasDashboard)

    ' This is the "no date" value. It is returned unchanged if the query fails to open, finds
    ' no rows or throws.
    Fecha = "1900-01-01"
    Dim tran As TTransaction = Nothing

    Try
        tran = New TTransaction(GalvoVel.Dashboard.ToString, "")

        '-INICIO-23.03.2012-------------------------------------------------------
        Dim Usuario As New TSegUsuario(tran.Conexion)

        '---1. Obtener los Ids de las sucursales asociadas al usuario
        '-------------------------------------------------------------------------
        If Usuario.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then

            '---No validamos si posee registros porque al obtener_localizacion()
            '---ello ya está siendo controlado
            oDrs = Usuario.Data.Tables("Asociadas").Rows
            ' A branch row with a null suc_id is stored as 0, so branch 0 then counts as
            ' assigned. If Obtener_Localizacion returns False, the list stays empty and every
            ' row below is filtered out.
            lstSucIds = oDrs.Cast(Of Object) _
                                  .Select(Function(a) CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()

        End If

        '-FIN-23.03.2012----------------------------------------------------------

        Dim Qry As New TQuery(_Transaccion.Conexion)

        ' Rows are loaded for every branch of the company. The user's branches are filtered in
        ' memory afterwards.
        Qry.Selected(New TField("A", "Merma_Fecha_Generacion"))
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Suc_Id"))
        Qry.From(New TFrom("DSB_Merma", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))

        If Qry.Open Then
            oDrs = Qry.Data.Rows

            '-INICIO-23.03.2012-------------------------------------------------------
            '---3. Validar que la fecha sea del usuario 
            nuevaLista = oDrs.Cast(Of Object) _
                                  .Select(Function(A) New TRegMermasDashboard With {.Emp_Id = A("Emp_id"), .Suc_Id = A("Suc_Id"), .FechaGeneracion = A("Merma_Fecha_Generacion")}).ToList()
            ' If none of the rows belong to the user's branches, 1900-01-01 is kept.
            If nuevaLista.Count >= 1 Then
                Fecha = nuevaLista.Where(Function(L) lstSucIds.Contains(L.Suc_Id)).Select(Function(L) L.FechaGeneracion).DefaultIfEmpty(Fecha).Max()
            End If
            '-FIN-23.03.2012----------------------------------------------------------

        End If

    Catch ex As Exception
        ' Errors are logged and kept in _MsgError rather than rethrown, so callers only see
        ' the default date.
        WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
        _MsgError = ex.Message
    Finally
        If tran IsNot Nothing Then tran.Conexion.Close()
    End Try

    Return Fecha

End Function

''' <summary>
''' Fills listaRetorno with the period's rows for the company, limited to the branches linked to
''' the role and user. listaRetorno is only assigned when True is returned. On False it keeps
''' whatever the caller passed in.
''' </summary>
Public Function Lista_Mermas_XML(ByRef listaRetorno As List(Of TRegMermasDashboard), ByVal pPeriodo As String, ByVal pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean

    Dim Emp_Id As Integer = pEmp_Id
    Dim Periodo As String = pPeriodo 'Campaña
    Dim lstSucIds As New List(Of Integer)
    Dim oDrs As DataRowCollection
    Dim nuevaLista As List(Of TRegMermasDashboard)
    Dim tran As TTransaction = Nothing

    Try
        tran = New TTransaction(GalvoVel.Dashboard.ToString, "")

        '-INICIO-23.03.2012-------------------------------------------------------
        Dim Usuario As New TSegUsuario(tran.Conexion)

        '---1. Obtener los Ids de las sucursales asociadas al usuario
        '-------------------------------------------------------------------------
        If Usuario.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then

            '---No validamos si posee registros porque al obtener_localizacion()
            '---ello ya está siendo controlado
            oDrs = Usuario.Data.Tables("Asociadas").Rows
            ' As in Consulta_Fecha_Mermas, a null suc_id becomes 0. If no location is found,
            ' the list stays empty and the result will be empty.
            lstSucIds = oDrs.Cast(Of Object) _
                                  .Select(Function(a) CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()

        End If

        '-FIN-23.03.2012----------------------------------------------------------

        Dim QR As New TQuery(_Transaccion.Conexion)

        ' The numbered comments record each column's position in the select. The mapping below
        ' reads columns by name, not by position.
        QR.Selected(New TField("A", "Emp_Id")) '------------0
        QR.Selected(New TField("A", "Suc_Id")) '-------------1
        QR.Selected(New TField("A", "Venta_Periodo")) '------2
        QR.Selected(New TField("A", "Suc_Nombre")) '---------3
        QR.Selected(New TField("A", "Suc_Direccion")) '------4
        QR.Selected(New TField("A", "Tipo_Sucursal_Id")) '---5
        QR.Selected(New TField("A", "Tipo_Sucursal_Nombre")) '6
        QR.Selected(New TField("A", "Zona_Id")) '------------7
        QR.Selected(New TField("A", "Zona_Nombre")) '--------8
        QR.Selected(New TField("A", "Nivel1_Nombre")) '------9
        QR.Selected(New TField("A", "Nivel2_Nombre")) '------10
        QR.Selected(New TField("A", "Nivel3_Nombre")) '------11
        QR.Selected(New TField("A", "Venta_Exento")) '-------12
        QR.Selected(New TField("A", "Venta_Descuento")) '----13
        QR.Selected(New TField("A", "Venta_Gravado")) '------14
        QR.Selected(New TField("A", "Venta_Impuesto")) '-----15
        QR.Selected(New TField("A", "Meta_Dias_Habiles")) '--16
        QR.Selected(New TField("A", "Meta_Dias_Transacurridos")) '17
        QR.Selected(New TField("A", "Meta_Monto")) '---------18
        QR.Selected(New TField("A", "Meta_Porc")) '----------19
        QR.Selected(New TField("A", "Ajuste_Inv")) '----------20
        QR.Selected(New TField("A", "Merma_Fecha_Generacion")) '21

        QR.From(New TFrom("DSB_Merma", "A", True))
        QR.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))
        ' Periodo is compared as a string, so it must match the stored Venta_Periodo text
        ' exactly.
        QR.Where(New TField("A", "Venta_Periodo"), OperadoresFiltros.Igual, New TValue(Periodo))

        If QR.Open Then
            oDrs = QR.Data.Rows

            Dim lstRegMermasDashboard As List(Of TRegMermasDashboard) = oDrs.Cast(Of Object) _
                                                                            .Select(Function(A) New TRegMermasDashboard With {.Emp_Id = A("Emp_Id"),
                                                                            .Suc_Id = A("Suc_Id"),
                                                                            .Periodo = A("Venta_Periodo"),
                                                                            .Suc_Nombre = A("Suc_Nombre"),
                                                                            .Suc_Direccion = A("Suc_Direccion"),
                                                                            .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                                                                            .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                                                                            .Zona_Id = A("Zona_Id"),
                                                                            .Zona_Nombre = A("Zona_Nombre"),
                                                                            .Nivel1_Nombre = A("Nivel1_Nombre"),
                                                                            .Nivel2_Nombre = A("Nivel2_Nombre"),
                                                                            .Nivel3_Nombre = A("Nivel3_Nombre"),
                                                                            .Exento = A("Venta_Exento"),
                                                                            .Descuento = A("Venta_Descuento"),
                                                                            .Gravado = A("Venta_Gravado"),
                                                                            .Impuesto = A("Venta_Impuesto"),
                                                                            .Meta_Dias_Habiles = A("Meta_Dias_Habiles"),
                                                                            .Meta_Dias_Transacurridos = A("Meta_Dias_Transacurridos"),
                                                                            .Meta_Monto = A("Meta_Monto"),
                                                                            .Meta_Porc = A("Meta_Porc"),
                                                                            .Ajuste_Inv = A("Ajuste_Inv"),
                                                                            .FechaGeneracion = A("Merma_Fecha_Generacion")}).ToList()

            '-INICIO-23.03.2012-------------------------------------------------------
            '---3. Validar la colecion nueva de list con los id de sucursales asociada al usuario
            nuevaLista = lstRegMermasDashboard.Where(Function(L) lstSucIds.Contains(L.Suc_Id)).Select(Function(L) L).ToList()

            '-FIN-23.03.2012----------------------------------------------------------


            listaRetorno = nuevaLista

            ' True means the query opened. The filtered list can still be empty.
            Return True

        End If

        ' Reached only when QR.Open fails.
        Return False

    Catch ex As Exception
        WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
        _MsgError = ex.Message
        ' Any exception, including a failed conversion while mapping, ends up here with
        ' listaRetorno left unchanged.
        Return False
    Finally
        If tran IsNot Nothing Then tran.Conexion.Close()
    End Try

End Function

#End Region

End Class
