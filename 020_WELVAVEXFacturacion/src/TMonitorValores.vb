' Builds reports that compare accumulated amounts (Valores) against deposits by branch and
' register, read from PV_Analiza_AcumuladoVsDeposito_Sucursal_Caja under the alias A. It also
' looks up the company's local currency symbol. Consulta_Resumida and Consulta_Detallada each
' assemble a TQuery with joins and filters, and on success they append their result to the
' inherited _Data as a table named Resumida or Detallada. Both reports limit rows to branches
' linked to the given user and to openings between the start date and the current time. All three
' methods catch failures and record the message in _MsgError instead of letting them escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TMonitorValores
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns True after appending the "Resumida" table. On any failure the message goes to
    ''' _MsgError, False is returned and no table is added.
    ''' </summary>
    Public Function Consulta_Resumida(pEmp_Id As Integer, pFecha_Inicial As DateTime, pUsuario_Id As Integer) As Boolean
        Try
            ' Output names for the two derived sums, used as the aliases of the TSum items below.
            Const RPT_Deposito As String = "Deposito"
            Const RPT_Deposito_Pendiente As String = "Deposito_Pendiente"

            Dim Qry As New TQuery(_Transaccion.Conexion)
            Dim JoinSuc As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            Dim JoinCad As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            Dim JoinZona As New TJoin(TTipoJoin.Left, "Zona", "Z", True)
            Dim JoinTipo As New TJoin(TTipoJoin.Left, "Tipo_Sucursal", "T", True)
            Dim JoinNivel1 As New TJoin(TTipoJoin.Left, "Nivel1", "N", True)
            Dim JoinUser As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)
            ' The P and X joins are inner joins, so they drop rows: a branch with no
            ' Monto_Maximo_Acumulado parameter, or one not assigned to pUsuario_Id, does not
            ' appear at all. The Left joins only leave descriptive columns empty when no match
            ' exists.
            Dim JoinParm As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "P", True)
            Dim JoinSegSucxUser As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "X", True)

            JoinSuc.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            JoinSuc.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            ' X is matched against S rather than A, so branch access is checked through the
            ' Sucursal row. This is why JoinSuc is added to From before JoinSegSucxUser.
            JoinSegSucxUser.Where(New TField("X", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinSegSucxUser.Where(New TField("X", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            JoinSegSucxUser.Where(New TField("X", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            JoinCad.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinCad.Where(New TField("C", "Cadena_id"), OperadoresFiltros.Igual, New TField("S", "Cadena_id"))
            JoinZona.Where(New TField("Z", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinZona.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TField("S", "Zona_id"))
            JoinTipo.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinTipo.Where(New TField("T", "TipoSucursal_id"), OperadoresFiltros.Igual, New TField("S", "TipoSucursal_id"))
            JoinNivel1.Where(New TField("N", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinNivel1.Where(New TField("N", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            JoinUser.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            JoinParm.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            JoinParm.Where(New TField("P", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            JoinParm.Where(New TField("P", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Monto_Maximo_Acumulado"))

            Dim ExpDeposito As TExpOperation
            ' Total deposited is Deposito_Efectivo + Deposito_Cheque + Deposito_MonedaExt. The
            ' same expression object feeds both the Deposito sum and the pending calculation.
            ExpDeposito = New TExpOperation(New TExpOperation(New TField("A", "Deposito_Efectivo"), OperacionExp.Suma, New TField("A", "Deposito_Cheque")), OperacionExp.Suma, New TField("A", "Deposito_MonedaExt"))

            With Qry
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("C", "Cadena_Id"))
                .Selected(New TField("C", "Cadena_Nombre"))
                .Selected(New TField("Z", "zona_id"))
                .Selected(New TField("Z", "Zona_Nombre"))
                .Selected(New TField("T", "TipoSucursal_Id"))
                .Selected(New TField("T", "TipoSucursal_Nombre"))
                .Selected(New TField("N", "Nivel1_id"))
                .Selected(New TField("N", "Nivel1_Nombre"))
                .Selected(New TField("A", "Suc_id, S.Suc_Nombre"))
                .Selected(New TSum(New TField("A", "Valores"), "Valores"))
                .Selected(New TSum(ExpDeposito, RPT_Deposito))
                ' Pending deposit is Valores minus the deposit total, and it is then summed by
                ' TSum. For example, Valores 1000 with deposits of 400, 100 and 50 gives Deposito
                ' 550 and Deposito_Pendiente 450.
                .Selected(New TSum(New TExpOperation(New TField("A", "Valores"), OperacionExp.Resta, ExpDeposito), RPT_Deposito_Pendiente))
                ' A null Parametro_Valor counts as 0 before the cast to Float, and the result is
                ' averaged with TAVG under the alias Monto_Maximo_Acumulado.
                .Selected(New TAVG(New TCast(New TIsNull(New TField("P", "Parametro_Valor"), New TValue(0)), TypeField.Float), "Monto_Maximo_Acumulado"))

                .Selected(New TField("A", "Fecha_Consulta"))

                .From(New TFrom("PV_Analiza_AcumuladoVsDeposito_Sucursal_Caja", "A", True))
                .From(JoinSuc)
                .From(JoinSegSucxUser)
                .From(JoinCad)
                .From(JoinZona)
                .From(JoinTipo)
                .From(JoinNivel1)
                .From(JoinUser)
                .From(JoinParm)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' Both date bounds are exclusive, so an opening exactly at pFecha_Inicial is left
                ' out. The upper bound is the time the query is built, so openings after that wait
                ' for the next call.
                .Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.Mayor, New TValue(pFecha_Inicial))
                .Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.Menor, New TValue(Now))

                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If
                ' The table name lets callers find this result in _Data next to the Detallada
                ' table added by Consulta_Detallada.
                .Data.TableName = "Resumida"
                _Data.Tables.Add(.Data)
            End With
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Row-level form of the report for one branch (pSuc_Id): one line per register closure, with
    ''' user login and name, opening and closing dates, state, Valores and the unsummed deposit
    ''' total. It keeps the same user-access and parameter inner joins, so a branch without
    ''' Monto_Maximo_Acumulado returns no rows even though no P column is selected.
    ''' </summary>
    Public Function Consulta_Detallada(pEmp_Id As Integer, pSuc_Id As Integer, pFecha_Inicial As DateTime, pUsuario_Id As Integer) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Dim JoinSuc As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            Dim JoinUser As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)
            Dim JoinParm As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "P", True)
            Dim JoinSegSucxUser As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "X", True)

            JoinSuc.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            JoinSuc.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            JoinSegSucxUser.Where(New TField("X", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            JoinSegSucxUser.Where(New TField("X", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            JoinSegSucxUser.Where(New TField("X", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            JoinUser.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            JoinParm.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            JoinParm.Where(New TField("P", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            JoinParm.Where(New TField("P", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Monto_Maximo_Acumulado"))

            ' Here the expression carries its own alias, Deposito, because it is selected directly
            ' rather than wrapped in TSum.
            Dim ExpDeposito As New TExpOperation(New TExpOperation(New TField("A", "Deposito_Efectivo"), OperacionExp.Suma, New TField("A", "Deposito_Cheque")), OperacionExp.Suma, New TField("A", "Deposito_MonedaExt"), "Deposito")

            With Qry
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("A", "Caja_id"))
                .Selected(New TField("A", "Cierre_Id"))
                .Selected(New TField("A", "Operacion_id"))
                .Selected(New TField("A", "Usuario_id"))
                .Selected(New TField("U", "Usuario_Login"))
                .Selected(New TField("U", "Usuario_Nombre"))
                .Selected(New TField("A", "Cierre_Fecha_Apertura"))
                .Selected(New TField("A", "Cierre_Fecha_Cierre"))
                .Selected(New TField("A", "Cierre_Estado"))
                .Selected(New TField("A", "Valores"))
                .Selected(ExpDeposito)
                .Selected(New TField("A", "Fecha_Consulta"))

                .From(New TFrom("PV_Analiza_AcumuladoVsDeposito_Sucursal_Caja", "A", True))
                .From(JoinSuc)
                .From(JoinUser)
                .From(JoinSegSucxUser)
                .From(JoinParm)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.Mayor, New TValue(pFecha_Inicial))
                .Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.Menor, New TValue(Now))

                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If
                .Data.TableName = "Detallada"
                _Data.Tables.Add(.Data)
            End With
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the local currency symbol in two queries. The Moneda_Local entry of Parametro gives
    ''' a Moneda_Id, which is then looked up in Moneda for the same company. Failure is not
    ''' signalled by a flag: the result is "ERROR:" followed by the message, for example "ERROR:No
    ''' se ha definido la moneda local". Callers must therefore test for that prefix before using
    ''' the value as a symbol.
    ''' </summary>
    Public Function Moneda_Local_Simbolo(pEmp_Id As Integer) As String
        Try
            Dim Moneda_Id As Integer = 0
            Dim Moneda_Simbolo As String
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("Parametro_Valor"))
                .From(New TFrom("Parametro", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Moneda_Local"))
                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If
                If .RowCount = 0 Then Throw New Exception("No se ha definido la moneda local")
                ' Parametro_Valor is converted implicitly to Integer. A non-numeric value throws
                ' and ends in the ERROR: result.
                Moneda_Id = .Data.Rows(0).Item("Parametro_Valor")
            End With
            'Obteneiendo el simbolo
            With Qry
                ' Clear is called before Qry is reused, so the Parametro selection and filters do
                ' not carry over into the Moneda query.
                .Clear()
                .Selected(New TField("Moneda_Simbolo"))
                .From(New TFrom("Moneda", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(Moneda_Id))
                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If
                If .RowCount = 0 Then Throw New Exception("No se ha encontrado el registro de la moneda")
                Moneda_Simbolo = .Data.Rows(0).Item("Moneda_Simbolo")
            End With
            Return Moneda_Simbolo
        Catch ex As Exception
            _MsgError = ex.Message
            Return "ERROR:" & ex.Message
        End Try
    End Function

End Class
