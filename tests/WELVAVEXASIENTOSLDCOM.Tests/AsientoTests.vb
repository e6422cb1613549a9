' Exercises the accounting-entry classes TAsiento and TAsiento_Definicion against a live database,
' always with company 5000. The helpers write headers and detail lines directly through SqlClient.
' The classes under test get their connection from Conexion, so each result is checked afterwards
' with a raw query. Each test starts with LimpiarAsientos and so relies on no rows left by another
' test. Keys passed to Enviar_Asiento are pipe-separated fields, and several keys are joined with
' a hyphen.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ASIENTOSLDCOM
Imports Xunit

' Company 5000 belongs to these tests; each test clears its own rows first.
Public Class AsientoTests
    ''' <summary>
    ''' The environment variable overrides the built-in string; helpers and classes under test share
    ''' it, so both see the same rows.
    ''' </summary>
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ' The connection as the program makes it: a TTransaction over Acceso_MSSQLServer, whose Conexion goes to the class.
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Opens a new connection per statement and returns the first column of the first row, so
    ''' inserts and deletes return Nothing and each commits on its own, outside any TTransaction.
    ''' </summary>
    Private Shared Function Ejecutar(pSql As String) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Writes a GU header with debit total 100, credit 100 minus pDiferencia and that difference;
    ''' pDiferencia 5 gives credit 95 and difference 5, the unbalanced case Enviar_Asiento marks DE.
    ''' </summary>
    Private Shared Sub Encabezado(pId As Integer, pDiferencia As Double)
        Ejecutar("Insert Into CON_Asiento_Encabezado (Emp_Id, Cadena_id, Suc_Id, Asiento_Tipo, Asiento_Id, Asiento_Estado, Asiento_Usuario_Crea, Asiento_Fecha_Crea, Asiento_Debito_Total, Asiento_Credito_Total, Asiento_Diferencia_Total) " &
                 "Values (5000, 5, 5, 'COM', " & pId & ", 'GU', 1, '20260105', 100, " & (100 - pDiferencia) & ", " & pDiferencia & ")")
    End Sub

    ''' <summary>
    ''' Writes one debit line of 100 for entry pId with document "F-" plus the id; an empty pCuenta
    ''' gives a line with no account code.
    ''' </summary>
    Private Shared Sub Linea(pId As Integer, pCuentaId As String, pCuenta As String, pCentro As String)
        Ejecutar("Insert Into CON_Asiento_Detalle (Emp_Id, Cadena_id, Suc_id, Asiento_Tipo, Asiento_Id, Asiento_Documento, Asiento_Cuenta_ID, Asiento_Cuenta_Conta, Asiento_CC_Conta, Asiento_DEBCRE, Asiento_Fecha, Asiento_Monto, Asiento_Cierre_id) " &
                 "Values (5000, 5, 5, 'COM', " & pId & ", 'F-" & pId & "', '" & pCuentaId & "', '" & pCuenta & "', '" & pCentro & "', 'DEB', '20260105', 100, 0)")
    End Sub

    Private Shared Function Estado(pId As Integer) As String
        Return CStr(Ejecutar("Select Asiento_Estado From CON_Asiento_Encabezado Where Emp_Id = 5000 And Asiento_Tipo = 'COM' And Asiento_Id = " & pId))
    End Function

    ''' <summary>
    ''' Deletes only company 5000's headers, lines and definitions; other companies' rows are
    ''' untouched.
    ''' </summary>
    Private Shared Sub LimpiarAsientos()
        Ejecutar("Delete From CON_Asiento_Encabezado Where Emp_Id = 5000")
        Ejecutar("Delete From CON_Asiento_Detalle Where Emp_Id = 5000")
        Ejecutar("Delete From CON_Asiento_Definicion Where Emp_Id = 5000")
    End Sub

    ''' <summary>
    ''' Builds a one-table DataSet in the shape TAsiento_Definicion.Insert reads: each array gives
    ''' Tipo, Cuenta_id, Cuenta_Conta and Cuenta_Conta_Nombre, while company 5000, branch 5,
    ''' Tipo_Cuenta 1, DEB and user 1 are fixed. Columns added by name alone are String columns.
    ''' </summary>
    Private Shared Function Definiciones(ParamArray pFilas As Object()()) As DataSet
        Dim vTabla As New DataTable()
        For Each vColumna In {"Emp_Id", "Suc_id", "Tipo", "Cuenta_id", "Tipo_Cuenta", "Cuenta_Conta", "Cuenta_Conta_Nombre", "DEBCRE", "Usuario_Id", "Fecha"}
            vTabla.Columns.Add(vColumna)
        Next
        For Each vFila In pFilas
            vTabla.Rows.Add(New Object() {5000, 5, vFila(0), vFila(1), 1, vFila(2), vFila(3), "DEB", 1, New Date(2026, 1, 5)})
        Next
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)
        Return vDatos
    End Function

    <Fact>
    Public Sub Definicion_actualiza_la_cuenta_existente_agrega_la_nueva_y_da_la_cuenta_de_recibos()
        LimpiarAsientos()
        Dim vDefinicion As New TAsiento_Definicion(Conexion())
        ' VEN_EFECTIVO starts at 1101; inserting the same key again with 1102 must update it,
        ' while DESC_PP is new, so the list ends with two rows.
        vDefinicion.Data = Definiciones({"FACT_CON", "VEN_EFECTIVO", "1101", "Caja"})
        Assert.True(vDefinicion.Insert(), vDefinicion.MSG_Error)
        vDefinicion.Data = Definiciones({"FACT_CON", "VEN_EFECTIVO", "1102", "Caja general"}, {"FACT_CRE", "DESC_PP", "4105", "Descuentos"})
        Assert.True(vDefinicion.Insert(), vDefinicion.MSG_Error)

        Assert.True(vDefinicion.List(New ParamFilter With {.Empresa = 5000, .Sucursal = 5}), vDefinicion.MSG_Error)
        Dim vFilas = vDefinicion.Data.Tables(0).Select("Asiento_Cuenta_id = 'VEN_EFECTIVO'")
        Assert.Equal(2, vDefinicion.Data.Tables(0).Rows.Count)
        Assert.Equal("1102", CStr(vFilas.Single()("Asiento_Cuenta_Conta")))

        ' The receipts account is handed back in MSG_Error; a branch without it gets the message.
        Assert.True(vDefinicion.Obtener_Cuenta_Recibos(5000, 5))
        Assert.Equal("1102", vDefinicion.MSG_Error)
        Assert.False(vDefinicion.Obtener_Cuenta_Recibos(5000, 6))
        Assert.Equal("La cuenta no ha sido definida", vDefinicion.MSG_Error)
    End Sub

    <Fact>
    Public Sub Enviar_marca_DE_el_descuadrado_CN_el_de_cuentas_vacias_y_devuelve_el_error_del_envio()
        LimpiarAsientos()
        ' Entry 1 is balanced and complete, entry 2 is off by 5, and entry 3 has an empty account.
        Encabezado(1, 0) : Linea(1, "COM_GRA", "1101", "CC1")
        Encabezado(2, 5) : Linea(2, "COM_GRA", "1101", "CC1")
        Encabezado(3, 0) : Linea(3, "COM_GRA", "", "CC1")
        Dim vAsiento As New TAsiento(Conexion())

        ' A complete entry is sent (CON_Asiento_Enviar): marked EN, with its interface code.
        Assert.True(vAsiento.Enviar_Asiento("5000|5|5|COM|1|7", False), vAsiento.MSG_Error)
        Assert.Equal("EN", Estado(1))
        Assert.Equal("COM-1", CStr(Ejecutar("Select Codigo_Interfaz From CON_Asiento_Encabezado Where Emp_Id = 5000 And Asiento_Id = 1")))

        ' An unbalanced entry is marked DE and the loop goes on; null accounts mark CN and stop it.
        Assert.False(vAsiento.Enviar_Asiento("5000|5|5|COM|2|7-5000|5|5|COM|3|7", False))
        Assert.Equal("No se pudo realizar el envio, ya que existen cuentas nulas", vAsiento.MSG_Error)
        Assert.Equal("DE", Estado(2))
        Assert.Equal("CN", Estado(3))
    End Sub

    <Fact>
    Public Sub Modificar_cuentas_cambia_lineas_y_definicion_y_el_centro_solo_llena_los_vacios()
        LimpiarAsientos()
        ' Entry 4 has two VEN_EFECTIVO lines, one without a center and one with CC9, plus a
        ' VEN_TARJETA line outside the filter that must stay as written.
        Encabezado(4, 0)
        Linea(4, "VEN_EFECTIVO", "", "")
        Linea(4, "VEN_EFECTIVO", "", "CC9")
        Linea(4, "VEN_TARJETA", "", "")
        Dim vDefinicion As New TAsiento_Definicion(Conexion())
        vDefinicion.Data = Definiciones({"COM", "VEN_EFECTIVO", "", ""})
        Assert.True(vDefinicion.Insert(), vDefinicion.MSG_Error)

        Dim vParam As New ParamFilter With {.Empresa = 5000, .Cadena = 5, .Sucursal = 5, .Id = 4, .CuentaID = "VEN_EFECTIVO"}
        Dim vAsiento As New TAsiento(Conexion())
        ' Both calls share the filter; the account change reaches both matching lines and the
        ' definition, while the center change fills only the line whose center is empty.
        Assert.True(vAsiento.Modificar_Cuentas("Caja", "1101", "COM", vParam), vAsiento.MSG_Error)
        Assert.True(vAsiento.Modificar_CentroCosto("Centro", "CC1", "COM", vParam), vAsiento.MSG_Error)

        Assert.Equal(2, CInt(Ejecutar("Select Count(*) From CON_Asiento_Detalle Where Emp_Id = 5000 And Asiento_Id = 4 And Asiento_Cuenta_Conta = '1101'")))
        ' Min and Max over the two lines give "CC1,CC9": the empty center became CC1 and CC9 was
        ' kept.
        Assert.Equal("CC1,CC9", CStr(Ejecutar("Select Min(Asiento_CC_Conta) + ',' + Max(Asiento_CC_Conta) From CON_Asiento_Detalle Where Emp_Id = 5000 And Asiento_Id = 4 And Asiento_Cuenta_ID = 'VEN_EFECTIVO'")))
        ' Joining two empty strings gives "", showing VEN_TARJETA got neither account nor center.
        Assert.Equal("", CStr(Ejecutar("Select Asiento_Cuenta_Conta + Asiento_CC_Conta From CON_Asiento_Detalle Where Emp_Id = 5000 And Asiento_Id = 4 And Asiento_Cuenta_ID = 'VEN_TARJETA'")))
        Assert.Equal("1101 Caja", CStr(Ejecutar("Select Asiento_Cuenta_Conta + ' ' + Asiento_Cuenta_Conta_Nombre From CON_Asiento_Definicion Where Emp_Id = 5000 And Asiento_Cuenta_Id = 'VEN_EFECTIVO'")))
    End Sub

    <Fact>
    Public Sub Generar_junta_las_lineas_sueltas_de_la_sucursal_en_un_asiento_por_tipo()
        LimpiarAsientos()
        ' Three lines with no Asiento_Id: FACT_CON debit and credit of 100 each, and a COM debit
        ' of 40.
        For Each vLinea In {"'FACT_CON', 'DEB', 100", "'FACT_CON', 'CRE', 100", "'COM', 'DEB', 40"}
            Ejecutar("Insert Into CON_Asiento_Detalle (Emp_Id, Cadena_id, Suc_id, Asiento_Tipo, Asiento_DEBCRE, Asiento_Monto, Asiento_Documento, Asiento_Cierre_id) " &
                     "Select 5000, 5, 5, " & vLinea & ", 'F-1', 0")
        Next
        Dim vAsiento As New TAsiento(Conexion())
        vAsiento.Col.Emp_id = 5000
        vAsiento.Col.Usuario_Crea = 7

        ' Lines are grouped into one entry per type, each numbered 1: FACT_CON balances 100
        ' against 100 and stays GU, while COM has only the 40 debit, and Estado(1) reads the COM
        ' header as DE.
        Assert.True(vAsiento.Generar_Asiento("5", ""), vAsiento.MSG_Error)

        Assert.Equal("GU", CStr(Ejecutar("Select Asiento_Estado From CON_Asiento_Encabezado Where Emp_Id = 5000 And Asiento_Tipo = 'FACT_CON' And Asiento_Id = 1")))
        Assert.Equal("DE", Estado(1))
        ' After generation no line may be left without an entry id.
        Assert.Equal(0, CInt(Ejecutar("Select Count(*) From CON_Asiento_Detalle Where Emp_Id = 5000 And Asiento_Id Is Null")))
        ' The balanced one can be sent as it is.
        Assert.True(vAsiento.Enviar_Asiento("5000|5|5|FACT_CON|1|7", False), vAsiento.MSG_Error)
        Assert.Equal("EN", CStr(Ejecutar("Select Asiento_Estado From CON_Asiento_Encabezado Where Emp_Id = 5000 And Asiento_Tipo = 'FACT_CON'")))
    End Sub
End Class
