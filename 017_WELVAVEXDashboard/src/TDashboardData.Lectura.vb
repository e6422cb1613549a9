Imports System.Runtime.CompilerServices
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The system whose connection the dashboard reads users and their branches through; the same
''' one WELVAVEX.Dashboard.vb names as GalvoVel.Galvovel.
''' </summary>
Public Module Constantes
    Public Const GalvoVel As WELVAVEX.AccesoDatos.GalvoVel = WELVAVEX.AccesoDatos.GalvoVel.Galvovel
End Module

Public Module TTransactionDashboard
    ''' <summary>True when the transaction's database holds a table (or view) of that name.</summary>
    <Extension()>
    Public Function ExisteTabla(ByVal pTransaccion As TTransaction, ByVal pNombre_Tabla As String) As Boolean
        Dim vColumnas As List(Of String) = Obtener_Columnas_Tabla(pTransaccion, pNombre_Tabla)
        Return vColumnas IsNot Nothing AndAlso vColumnas.Count > 0
    End Function
End Module

Partial Public Class TDashboardData
    Inherits TManagerTable

    ''' <summary>
    ''' Runs the stored procedure pSpName and gives one record per row, built by pCrear. The
    ''' records come ordered by branch (pSucursal) and, within a branch, by pOrden where its values
    ''' compare (the generation date of the date loaders); otherwise in the procedure's order.
    ''' A procedure that fails gives an empty list, with the error logged and kept in _MsgError.
    ''' </summary>
    Protected Function LoadDataTable(Of T)(ByVal pSpName As String, ByVal pCrear As Func(Of Object, T), ByVal pOrden As Func(Of T, Object), ByVal pSucursal As Func(Of Object, Integer)) As List(Of Object)
        Dim vSp As New TStoreProcedure(_Transaccion.Conexion)
        vSp.SpName = pSpName
        vSp.ResultData = True
        If Not vSp.Execute Then
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSp.MSG_Error, pSpName)
            _MsgError = vSp.MSG_Error
            Return New List(Of Object)
        End If

        Dim vComparador As Comparer(Of Object) = Comparer(Of Object).Create(
            Function(a As Object, b As Object) If(TypeOf a Is IComparable AndAlso a IsNot Nothing AndAlso b IsNot Nothing AndAlso a.GetType() Is b.GetType(), DirectCast(a, IComparable).CompareTo(b), 0))

        Return vSp.Data.Rows.Cast(Of DataRow)() _
            .Select(Function(vFila) New With {.Sucursal = pSucursal(vFila), .Registro = pCrear(vFila)}) _
            .OrderBy(Function(vItem) vItem.Sucursal) _
            .ThenBy(Function(vItem) pOrden(vItem.Registro), vComparador) _
            .Select(Function(vItem) CObj(vItem.Registro)).ToList()
    End Function

    ''' <summary>Rows of DSB_VentaDiaria for the company; pCompleto False reads only Emp_Id, Suc_Id and the generation date.</summary>
    Private Function getRowsVentaDiaria(ByVal Emp_Id As Integer, Optional ByVal pCompleto As Boolean = True) As IEnumerable
        Return getRowsDashboard("DSB_VentaDiaria", "VentaDiaria_", Emp_Id, pCompleto)
    End Function

    ''' <summary>Rows of DSB_Ecommerce for the company; pCompleto False reads only Emp_Id, Suc_Id and the generation date.</summary>
    Private Function getRowsEcommerce(ByVal Emp_Id As Integer, Optional ByVal pCompleto As Boolean = True) As IEnumerable
        Return getRowsDashboard("DSB_Ecommerce", "Ecommerce_", Emp_Id, pCompleto)
    End Function

    ''' <summary>Rows of DSB_Lealtad for the company, with its Venta columns; pCompleto False reads only Emp_Id, Suc_Id and the generation date.</summary>
    Private Function getRowsLealtad(ByVal Emp_Id As Integer, Optional ByVal pCompleto As Boolean = True) As IEnumerable
        Return getRowsDashboard("DSB_Lealtad", "Lealtad_", Emp_Id, pCompleto, "Venta", "Venta_Cantidad")
    End Function

    ''' <summary>
    ''' Reads pTabla for the company. The columns are those of the daily tables: branch data and
    ''' pPrefijo Periodo, Fecha, Monto, Cantidad, any pExtras, and Fecha_Generacion. A failed read
    ''' gives no rows, with the error logged and kept in _MsgError.
    ''' </summary>
    Private Function getRowsDashboard(ByVal pTabla As String, ByVal pPrefijo As String, ByVal Emp_Id As Integer, ByVal pCompleto As Boolean, ByVal ParamArray pExtras() As String) As IEnumerable
        Dim TSql As New TQuery(_Transaccion.Conexion)
        TSql.Selected(New TField("A", "Emp_Id"))
        TSql.Selected(New TField("A", "Suc_Id"))
        If pCompleto Then
            TSql.Selected(New TField("A", pPrefijo & "Periodo"))
            TSql.Selected(New TField("A", pPrefijo & "Fecha"))
            For Each vCampo As String In {"Suc_Nombre", "Suc_Direccion", "Tipo_Sucursal_Id", "Tipo_Sucursal_Nombre", "Zona_Id", "Zona_Nombre", "Nivel1_Nombre", "Nivel2_Nombre", "Nivel3_Nombre"}
                TSql.Selected(New TField("A", vCampo))
            Next
            TSql.Selected(New TField("A", pPrefijo & "Monto"))
            TSql.Selected(New TField("A", pPrefijo & "Cantidad"))
            For Each vCampo As String In pExtras
                TSql.Selected(New TField("A", pPrefijo & vCampo))
            Next
        End If
        TSql.Selected(New TField("A", pPrefijo & "Fecha_Generacion"))
        TSql.From(New TFrom(pTabla, "A", True))
        TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))
        If TSql.Open Then
            Return TSql.Data.Rows
        End If
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, TSql.MSG_Error, pTabla)
        _MsgError = TSql.MSG_Error
        Return New DataRow() {}
    End Function

End Class
