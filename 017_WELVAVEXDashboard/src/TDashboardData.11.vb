' Turns rows fetched per company into typed dashboard records for three sources: daily sales,
' e-commerce sales and loyalty. Each source gets the same set of functions. A full loader maps
' every row to a record, and two overloads reload that list and filter it by branch ids, with or
' without a period. An index function returns the sorted distinct branch ids, and a date pair
' collects generation dates and returns the latest one. The loaders pass only the company id to
' the row source, while the index and date functions also pass False. Nothing is cached, so every
' call fetches rows again.
Imports System.Collections.Generic
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Partial Public Class TDashboardData
    Inherits TManagerTable

#Region "Ventas"

#Region "Venta Diaria"

    ''' <summary>
    ''' Full daily sales loader; both filtering overloads start from its result, so a column mapped
    ''' here reaches them too.
    ''' </summary>
    Public Function getListVentaDiaria(ByVal Emp_Id As Integer) As List(Of TRegVentaDiariaDashboard)


        Dim rows As IEnumerable = getRowsVentaDiaria(Emp_Id)

        ' Each property is read by column name from an untyped row through late binding, so a
        ' column name the row lacks fails only when ToList runs the query; period, date, amount,
        ' quantity and generation date come from the VentaDiaria_ columns.
        Dim oList As IEnumerable(Of TRegVentaDiariaDashboard) = From row In rows Select New TRegVentaDiariaDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .Periodo = row("VentaDiaria_Periodo"), .Fecha = row("VentaDiaria_Fecha"), .Suc_Nombre = row("Suc_Nombre"), .Suc_Direccion = row("Suc_Direccion"), .Tipo_Sucursal_Id = row("Tipo_Sucursal_Id"), .Tipo_Sucursal_Nombre = row("Tipo_Sucursal_Nombre"), .Zona_Id = row("Zona_Id"), .Zona_Nombre = row("Zona_Nombre"), _
                                                                                         .Nivel1_Nombre = row("Nivel1_Nombre"), .Nivel2_Nombre = row("Nivel2_Nombre"), .Nivel3_Nombre = row("Nivel3_Nombre"), .Monto = row("VentaDiaria_Monto"), .Cantidad = row("VentaDiaria_Cantidad"), .FechaGeneracion = row("VentaDiaria_Fecha_Generacion")}

        ' ToList runs the query once, so the filtering overloads work on finished records instead
        ' of re-reading rows.
        Return oList.ToList

    End Function

    ''' <summary>
    ''' Returns the branch ids present in the daily sales rows, in ascending order and without
    ''' repeats.
    ''' </summary>
    Public Function getIndicesSucursalesVentaDiaria(ByVal Emp_Id As Integer) As Generic.List(Of Integer)

        Dim rows As IEnumerable = getRowsVentaDiaria(Emp_Id, False)


        ' A null suc_id becomes 0 both in the sort key and in the selected value; for example,
        ' rows with suc_id 5, null, 3, 5 sort to 0, 3, 5, 5.
        Dim oList As IEnumerable(Of Integer) = From a In rows Order By CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer) Select CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer)

        ' Distinct keeps the first occurrence of each value in sequence order, so the sort
        ' survives and 0, 3, 5, 5 becomes 0, 3, 5; a 0 here marks rows without a branch.
        Return oList.Distinct.ToList


    End Function

    ''' <summary>
    ''' Reloads the full daily list and keeps the records for the given company, period and listed
    ''' branches.
    ''' </summary>
    Public Function getListVentaDiaria(ByVal Emp_Id As Integer, ByVal Periodo As String, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegVentaDiariaDashboard)

        Dim lista As Generic.List(Of TRegVentaDiariaDashboard) = getListVentaDiaria(Emp_Id)

        ' And evaluates every condition for each record, so Lista_Suc_Id must not be Nothing,
        ' while an empty list simply yields no records; Suc_Id > 0 drops branch 0 even when it is
        ' listed, so passing the index result 0, 3, 5 returns only branches 3 and 5.
        Dim oList As IEnumerable(Of TRegVentaDiariaDashboard) = From L In lista Where L.Emp_Id = Emp_Id And L.Periodo = Periodo And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Same filter as the period overload without the period test, so every period of the listed
    ''' branches is returned.
    ''' </summary>
    Public Function getListVentaDiaria(ByVal Emp_Id As Integer, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegVentaDiariaDashboard)

        Dim lista As Generic.List(Of TRegVentaDiariaDashboard) = getListVentaDiaria(Emp_Id)

        Dim oList As IEnumerable(Of TRegVentaDiariaDashboard) = From L In lista Where L.Emp_Id = Emp_Id And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Builds light records holding only company, branch and generation date; the other properties
    ''' keep their defaults.
    ''' </summary>
    Public Function getListFechasGeneracionVentaDiaria(ByVal Emp_Id As Integer) As Generic.List(Of TRegVentaDiariaDashboard)

        Dim rows As IEnumerable = getRowsVentaDiaria(Emp_Id, False)

        Dim oList As IEnumerable(Of TRegVentaDiariaDashboard) = From row In rows Select New TRegVentaDiariaDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .FechaGeneracion = row("VentaDiaria_Fecha_Generacion")}

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Returns the latest generation date among the daily sales rows.
    ''' </summary>
    Public Function getFechaGeneracionVentaDiaria(ByVal Emp_Id As Integer) As Date

        Dim lista As Generic.List(Of TRegVentaDiariaDashboard) = getListFechasGeneracionVentaDiaria(Emp_Id)

        ' The count check is needed because Max throws on an empty sequence.
        If lista.Count > 0 Then

            Dim oList As IEnumerable(Of Date) = From L In lista Select L.FechaGeneracion

            Return oList.Max()

        End If

        ' Nothing converts to Date.MinValue here, so callers get that value instead of an
        ' exception when there are no rows.
        Return Nothing

    End Function


#End Region

#Region "Venta Ecommerce"

    ''' <summary>
    ''' E-commerce loader, built like the daily one but reading the Ecommerce_ columns for period,
    ''' date, amount, quantity and generation date.
    ''' </summary>
    Public Function getListVentaEcommerce(ByVal Emp_Id As Integer) As List(Of TRegEcommerceDashboard)


        Dim rows As IEnumerable = getRowsEcommerce(Emp_Id)

        Dim oList As IEnumerable(Of TRegEcommerceDashboard) = From row In rows Select New TRegEcommerceDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .Periodo = row("Ecommerce_Periodo"), .Fecha = row("Ecommerce_Fecha"), .Suc_Nombre = row("Suc_Nombre"), .Suc_Direccion = row("Suc_Direccion"), .Tipo_Sucursal_Id = row("Tipo_Sucursal_Id"), .Tipo_Sucursal_Nombre = row("Tipo_Sucursal_Nombre"), .Zona_Id = row("Zona_Id"), .Zona_Nombre = row("Zona_Nombre"), _
                                                                                         .Nivel1_Nombre = row("Nivel1_Nombre"), .Nivel2_Nombre = row("Nivel2_Nombre"), .Nivel3_Nombre = row("Nivel3_Nombre"), .Monto = row("Ecommerce_Monto"), .Cantidad = row("Ecommerce_Cantidad"), .FechaGeneracion = row("Ecommerce_Fecha_Generacion")}

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Same null-to-0, sort and distinct steps as the daily index, applied to the e-commerce rows.
    ''' </summary>
    Public Function getIndicesSucursalesVentaEcommerce(ByVal Emp_Id As Integer) As Generic.List(Of Integer)

        Dim rows As IEnumerable = getRowsEcommerce(Emp_Id, False)


        Dim oList As IEnumerable(Of Integer) = From a In rows Order By CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer) Select CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer)

        Return oList.Distinct.ToList


    End Function

    ''' <summary>
    ''' Period and branch filter over a fresh e-commerce load; branch 0 is excluded as in the daily
    ''' version.
    ''' </summary>
    Public Function getListVentaEcommerce(ByVal Emp_Id As Integer, ByVal Periodo As String, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegEcommerceDashboard)

        Dim lista As Generic.List(Of TRegEcommerceDashboard) = getListVentaEcommerce(Emp_Id)

        Dim oList As IEnumerable(Of TRegEcommerceDashboard) = From L In lista Where L.Emp_Id = Emp_Id And L.Periodo = Periodo And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Branch-only e-commerce filter that returns records of all periods.
    ''' </summary>
    Public Function getListVentaEcommerce(ByVal Emp_Id As Integer, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegEcommerceDashboard)

        Dim lista As Generic.List(Of TRegEcommerceDashboard) = getListVentaEcommerce(Emp_Id)

        Dim oList As IEnumerable(Of TRegEcommerceDashboard) = From L In lista Where L.Emp_Id = Emp_Id And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Only company, branch and generation date are mapped, which is all the latest-date function
    ''' reads.
    ''' </summary>
    Public Function getListFechasGeneracionVentaEcommerce(ByVal Emp_Id As Integer) As Generic.List(Of TRegEcommerceDashboard)

        Dim rows As IEnumerable = getRowsEcommerce(Emp_Id, False)

        Dim oList As IEnumerable(Of TRegEcommerceDashboard) = From row In rows Select New TRegEcommerceDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .FechaGeneracion = row("Ecommerce_Fecha_Generacion")}

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Latest e-commerce generation date; with no rows the guard skips Max and Date.MinValue is
    ''' returned.
    ''' </summary>
    Public Function getFechaGeneracionVentaEcommerce(ByVal Emp_Id As Integer) As Date

        Dim lista As Generic.List(Of TRegEcommerceDashboard) = getListFechasGeneracionVentaEcommerce(Emp_Id)

        If lista.Count > 0 Then

            Dim oList As IEnumerable(Of Date) = From L In lista Select L.FechaGeneracion

            Return oList.Max()

        End If

        Return Nothing

    End Function

#End Region

#Region "Lealtad"

    ''' <summary>
    ''' Loyalty loader; unlike the two sales loaders it also fills Venta and Venta_Cantidad from the
    ''' Lealtad_Venta columns, beside the usual amount and quantity.
    ''' </summary>
    Public Function getListLealtad(ByVal Emp_Id As Integer) As List(Of TRegLealtadDashboard)


        Dim rows As IEnumerable = getRowsLealtad(Emp_Id)

        Dim oList As IEnumerable(Of TRegLealtadDashboard) = From row In rows Select New TRegLealtadDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .Periodo = row("Lealtad_Periodo"), .Fecha = row("Lealtad_Fecha"), .Suc_Nombre = row("Suc_Nombre"), .Suc_Direccion = row("Suc_Direccion"), .Tipo_Sucursal_Id = row("Tipo_Sucursal_Id"), .Tipo_Sucursal_Nombre = row("Tipo_Sucursal_Nombre"), .Zona_Id = row("Zona_Id"), .Zona_Nombre = row("Zona_Nombre"), _
                                                                                         .Nivel1_Nombre = row("Nivel1_Nombre"), .Nivel2_Nombre = row("Nivel2_Nombre"), .Nivel3_Nombre = row("Nivel3_Nombre"), .Monto = row("Lealtad_Monto"), .Cantidad = row("Lealtad_Cantidad"), .Venta = row("Lealtad_Venta"), .Venta_Cantidad = row("Lealtad_Venta_Cantidad"), .FechaGeneracion = row("Lealtad_Fecha_Generacion")}

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Branch ids for loyalty rows, ordered and deduplicated the same way, with missing ids
    ''' reported as 0.
    ''' </summary>
    Public Function getIndicesSucursalesLealtad(ByVal Emp_Id As Integer) As Generic.List(Of Integer)

        Dim rows As IEnumerable = getRowsLealtad(Emp_Id, False)


        Dim oList As IEnumerable(Of Integer) = From a In rows Order By CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer) Select CType(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")), Integer)

        Return oList.Distinct.ToList


    End Function

    ''' <summary>
    ''' Period and branch loyalty filter; each call loads every loyalty row for the company before
    ''' filtering.
    ''' </summary>
    Public Function getListLealtad(ByVal Emp_Id As Integer, ByVal Periodo As String, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegLealtadDashboard)

        Dim lista As Generic.List(Of TRegLealtadDashboard) = getListLealtad(Emp_Id)

        Dim oList As IEnumerable(Of TRegLealtadDashboard) = From L In lista Where L.Emp_Id = Emp_Id And L.Periodo = Periodo And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Branch-only loyalty filter; an empty Lista_Suc_Id returns an empty list.
    ''' </summary>
    Public Function getListLealtad(ByVal Emp_Id As Integer, ByVal Lista_Suc_Id As Generic.List(Of Integer)) As List(Of TRegLealtadDashboard)

        Dim lista As Generic.List(Of TRegLealtadDashboard) = getListLealtad(Emp_Id)

        Dim oList As IEnumerable(Of TRegLealtadDashboard) = From L In lista Where L.Emp_Id = Emp_Id And Lista_Suc_Id.Contains(L.Suc_Id) And L.Suc_Id > 0 Select L

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Venta and the other loyalty fields stay at their defaults in these records, since only
    ''' company, branch and generation date are read.
    ''' </summary>
    Public Function getListFechasGeneracionLealtad(ByVal Emp_Id As Integer) As Generic.List(Of TRegLealtadDashboard)

        Dim rows As IEnumerable = getRowsLealtad(Emp_Id, False)

        Dim oList As IEnumerable(Of TRegLealtadDashboard) = From row In rows Select New TRegLealtadDashboard() With {.Emp_Id = row("Emp_id"), .Suc_Id = row("Suc_Id"), .FechaGeneracion = row("Lealtad_Fecha_Generacion")}

        Return oList.ToList

    End Function

    ''' <summary>
    ''' Latest loyalty generation date, or Date.MinValue when the loyalty rows are empty.
    ''' </summary>
    Public Function getFechaGeneracionLealtad(ByVal Emp_Id As Integer) As Date

        Dim lista As Generic.List(Of TRegLealtadDashboard) = getListFechasGeneracionLealtad(Emp_Id)

        If lista.Count > 0 Then

            Dim oList As IEnumerable(Of Date) = From L In lista Select L.FechaGeneracion

            Return oList.Max()

        End If

        Return Nothing

    End Function


#End Region

#End Region

End Class
