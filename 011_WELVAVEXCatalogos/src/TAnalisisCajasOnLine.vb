' Reads register-status rows from PV_Analisis_Cajas_OnLine for one company and sorts them into
' four analysis kinds: open registers silent beyond a disconnection threshold, open registers at
' or beyond it, active registers whose closing state is CLOSE, and inactive registers.
' ObtenerConteoAnalisisCajasOnLine returns only the number of matching rows.
' ObtenerAnalisisCajasOnLine joins branch, chain, user and branch-type tables and maps each row
' into a TRegAnalisisCajasOnLine. Both take the threshold in minutes from
' ObtenerTiempoDesconexionCajas, which reads a general parameter and falls back to 3. All queries
' run on the connection of the inherited _Transaccion, and the two public methods log failures
' through MENSAJES and keep the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TAnalisisCajasOnLine
    Inherits TManagerTable
    Private _Cols As New TRegAnalisisCajasOnLine
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegAnalisisCajasOnLine
        Get
            Return _Cols
        End Get
        Set(value As TRegAnalisisCajasOnLine)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Returns how many rows of the company match pTipoAnalisis, or -1 when the query fails, so -1
    ''' can be told apart from a real count of 0. A value of pTipoAnalisis with no Case keeps only
    ''' the company filter. Unlike the list method, this query has no branch-per-user or user joins,
    ''' so it counts every matching register of the company and can differ from the number of items
    ''' the list returns for the same kind.
    ''' </summary>
    Public Function ObtenerConteoAnalisisCajasOnLine(pEmpresaId As Integer, pTipoAnalisis As TTipoAnalisisCajas) As Integer
        Dim liConteo As Integer = 0
        Try
            Dim lo_Query As New TQuery(_Transaccion.Conexion)
            lo_Query.Selected(New TField("A", "Caja_id"))
            lo_Query.From(New TFrom("PV_Analisis_Cajas_OnLine", "A", True))
            lo_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            ' The two offline kinds differ only in > versus >=. With a threshold of 3, a register
            ' whose DateDiff is 4 matches both kinds, and one at exactly 3 matches only
            ' CajasOfflineZCortePendiente.
            Select Case pTipoAnalisis
                Case TTipoAnalisisCajas.CajasOfflinePOSAbierto
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))
                    ' This count uses the value from ObtenerTiempoDesconexionCajas, the same
                    ' threshold that the list uses. DateDiff(mi, ...) counts
                    ' minute boundaries crossed between the last heartbeat and the analysis run.
                    lo_Query.Where(New TField(" ", "DateDiff(mi, A.Bit_Fecha, A.Analisis_Fecha_Ejecucion)"), OperadoresFiltros.Mayor, New TValue(ObtenerTiempoDesconexionCajas()))
                ' The threshold is read again from Parametro_Generales here, so each count call
                ' runs one extra query for the offline kinds.
                Case TTipoAnalisisCajas.CajasOfflineZCortePendiente
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))
                    lo_Query.Where(New TField(" ", "DateDiff(mi, A.Bit_Fecha, A.Analisis_Fecha_Ejecucion)"), OperadoresFiltros.MayorOIgual, New TValue(ObtenerTiempoDesconexionCajas()))
                Case TTipoAnalisisCajas.CajasOfflineZCorteListo
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))
                Case TTipoAnalisisCajas.CajasInactivas
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(0))
            End Select
            ' Open returns False on a failed query, and rethrowing MSG_Error sends that text
            ' through the same logging path as any other exception.
            If lo_Query.Open Then
                liConteo = CInt(lo_Query.RowCount)
            Else
                Throw New Exception(lo_Query.MSG_Error)
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
        Return liConteo
    End Function
    ''' <summary>
    ''' Returns the rows as records for the given analysis kind, an empty list when nothing matches,
    ''' or Nothing when the query fails. Callers must therefore check for Nothing before counting or
    ''' iterating the result.
    ''' </summary>
    Public Function ObtenerAnalisisCajasOnLine(pEmpresaId As Integer, pTipoAnalisis As TTipoAnalisisCajas, pUsuario_Id As Integer) As List(Of TRegAnalisisCajasOnLine)
        Dim respuestas As New List(Of TRegAnalisisCajasOnLine)
        Try
            ' The ON clause of X compares against B's columns, not A's. If a register's branch has
            ' no row in Sucursal, the left join leaves B's columns NULL and this inner join then
            ' drops the register.
            Dim lo_JoinSuc As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "X", True)
            Dim lo_JoinB As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            lo_JoinB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            lo_JoinB.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            lo_JoinSuc.Where(New TField("X", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            lo_JoinSuc.Where(New TField("X", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            ' The user filter sits in the ON clause of an inner join, so only registers of
            ' branches the user may access are returned.
            lo_JoinSuc.Where(New TField("X", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            Dim lo_JoinC As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            lo_JoinC.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            lo_JoinC.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

            ' Inner join: a register whose Usuario_id has no row in Seg_Usuario is left out of the
            ' list.
            Dim lo_JoinD As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "D", True)
            lo_JoinD.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_id"))

            Dim lo_JoinTS As New TJoin(TTipoJoin.Left, "Tipo_Sucursal", "E", True)
            lo_JoinTS.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            lo_JoinTS.Where(New TField("E", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("B", "TipoSucursal_id"))
            Dim lo_Query As New TQuery(_Transaccion.Conexion)
            lo_Query.Selected(New TField("A", "Emp_id"))
            lo_Query.Selected(New TField("A", "Suc_id"))
            lo_Query.Selected(New TField("B", "Suc_Nombre"))
            lo_Query.Selected(New TField("E", "TipoSucursal_Nombre"))
            lo_Query.Selected(New TField("B", "Cadena_id"))
            lo_Query.Selected(New TField("C", "Cadena_Nombre"))
            lo_Query.Selected(New TField("A", "Caja_id"))
            lo_Query.Selected(New TField("A", "Caja_Activa"))
            lo_Query.Selected(New TField("A", "Cierre_id"))
            lo_Query.Selected(New TField("A", "Cierre_Estado"))
            lo_Query.Selected(New TField("A", "Usuario_id"))
            ' IsNull turns a NULL user name into '', so Usuario_Nombre never comes back as NULL
            ' from this column.
            lo_Query.Selected(New TField("", "IsNull(D.Usuario_Nombre, '')", "Usuario_Nombre"))
            lo_Query.Selected(New TField("A", "Cierre_Fecha_Apertura"))
            lo_Query.Selected(New TField("A", "Cierre_Fecha_Cierre"))
            ' Same expression as the offline filters below, so for those two kinds Minutos_Offline
            ' is above, or at least equal to, the Tiempo_Desconexion stored on each record.
            lo_Query.Selected(New TField(" ", "DateDiff(mi, A.Bit_Fecha, A.Analisis_Fecha_Ejecucion)", "Minutos_Offline"))
            lo_Query.Selected(New TField("A", "Fecha_Ultima_Sincronizacion"))
            lo_Query.Selected(New TField("A", "Bit_MacAddress"))
            lo_Query.Selected(New TField("A", "Bit_IpAddress"))
            lo_Query.Selected(New TField("A", "Bit_ComputerName"))
            lo_Query.Selected(New TField("A", "Bit_Fecha"))
            lo_Query.Selected(New TField("A", "Bit_Cierre_id"))
            lo_Query.Selected(New TField("A", "Bit_Usuario_id"))
            lo_Query.Selected(New TField("A", "Estatus_Ultima_Sincronizacion"))
            lo_Query.Selected(New TField("A", "Analisis_Fecha_Ejecucion"))
            lo_Query.From(New TFrom("PV_Analisis_Cajas_OnLine", "A", True))
            ' The joins are added in this order because X's ON clause refers to B, so B has to
            ' appear in the FROM before X.
            lo_Query.From(lo_JoinB)
            lo_Query.From(lo_JoinSuc)
            lo_Query.From(lo_JoinC)
            lo_Query.From(lo_JoinD)
            lo_Query.From(lo_JoinTS)
            lo_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            'consultar tiempo de desconexion
            Dim liTiempoDesconexion As Long = ObtenerTiempoDesconexionCajas()
            Select Case pTipoAnalisis
                Case TTipoAnalisisCajas.CajasOfflinePOSAbierto
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))
                    lo_Query.Where(New TField(" ", "DateDiff(mi, A.Bit_Fecha, A.Analisis_Fecha_Ejecucion)"), OperadoresFiltros.Mayor, New TValue(liTiempoDesconexion))
                Case TTipoAnalisisCajas.CajasOfflineZCortePendiente
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))
                    lo_Query.Where(New TField(" ", "DateDiff(mi, A.Bit_Fecha, A.Analisis_Fecha_Ejecucion)"), OperadoresFiltros.MayorOIgual, New TValue(liTiempoDesconexion))
                Case TTipoAnalisisCajas.CajasOfflineZCorteListo
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(1))
                    lo_Query.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))
                Case TTipoAnalisisCajas.CajasInactivas
                    lo_Query.Where(New TField("A", "Caja_Activa"), OperadoresFiltros.Igual, New TValue(0))
            End Select
            If lo_Query.Open Then
                ' Each property is filled from a column alias selected above. Suc_Tipo comes from
                ' TipoSucursal_Nombre, and Tiempo_Desconexion comes from the local threshold
                ' rather than from the row.
                respuestas = (From drCaja In lo_Query.Data.Rows).Select(Function(drCaja) New TRegAnalisisCajasOnLine() With {
                    .Analisis_Fecha_Ejecucion = drCaja("Analisis_Fecha_Ejecucion"),
                    .Bit_Cierre_Id = drCaja("Bit_Cierre_id"),
                    .Bit_ComputerName = drCaja("Bit_ComputerName"),
                    .Bit_Fecha = drCaja("Bit_Fecha"),
                    .Bit_IpAddress = drCaja("Bit_IpAddress"),
                    .Bit_MacAddress = drCaja("Bit_MacAddress"),
                    .Bit_Usuario_Id = drCaja("Bit_Usuario_id"),
                    .Cadena_Id = drCaja("Cadena_id"),
                    .Cadena_Nombre = drCaja("Cadena_Nombre"),
                    .Caja_Activa = drCaja("Caja_Activa"),
                    .Caja_Id = drCaja("Caja_id"),
                    .Cierre_Estado = drCaja("Cierre_Estado"),
                    .Cierre_Fecha_Apertura = drCaja("Cierre_Fecha_Apertura"),
                    .Cierre_Fecha_Cierre = drCaja("Cierre_Fecha_Cierre"),
                    .Cierre_Id = drCaja("Cierre_id"),
                    .Emp_Id = drCaja("Emp_id"),
                    .Estatus_Ultima_Sincronizacion = drCaja("Estatus_Ultima_Sincronizacion"),
                    .Fecha_Ultima_Sincronizacion = drCaja("Fecha_Ultima_Sincronizacion"),
                    .Minutos_Offline = drCaja("Minutos_Offline"),
                    .Suc_Id = drCaja("Suc_id"),
                    .Suc_Nombre = drCaja("Suc_Nombre"),
                    .Suc_Tipo = drCaja("TipoSucursal_Nombre"),
                    .Tiempo_Desconexion = liTiempoDesconexion,
                    .Usuario_Id = drCaja("Usuario_id"),
                    .Usuario_Nombre = drCaja("Usuario_Nombre")
                }).ToList()
            Else
                Throw New Exception(lo_Query.MSG_Error)
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Nothing, not an empty list, marks a failure. The message is available in _MsgError.
            Return Nothing
        End Try
        Return respuestas
    End Function
    ''' <summary>
    ''' Returns the disconnection threshold in whole minutes, taken from the Ws_Timeout_Desconexion
    ''' row of Parametro_Generales. Only the first returned row is read.
    ''' </summary>
    Private Function ObtenerTiempoDesconexionCajas() As Long
        ' Default used when the value does not parse. The Catch below returns the same 3.
        Dim liTiempoDesconexion As Long = 3
        Try
            Dim lo_Query As New TQuery(_Transaccion.Conexion)
            lo_Query.Selected(New TField("A", "Parametro_Valor"))
            lo_Query.From(New TFrom("Parametro_Generales", "A", True))
            lo_Query.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Ws_Timeout_Desconexion"))
            If lo_Query.Open Then
                ' When no parameter row exists, the thrown "No hay datos" is caught below, so the
                ' caller gets 3 rather than an error.
                If lo_Query.RowCount > 0 Then
                    Dim liValor As Long
                    If Long.TryParse(lo_Query.Data.Rows(0)("Parametro_Valor").ToString(), liValor) Then
                        ' Parametro_Valor is in milliseconds and is cut down to whole minutes,
                        ' e.g. 180000 gives 3 and 150000 (2.5 minutes) gives 2. If the value does
                        ' not parse, the default of 3 minutes
                        ' is kept.
                        liTiempoDesconexion = CLng(Math.Truncate(TimeSpan.FromMilliseconds(liValor).TotalMinutes))
                    End If
                Else
                    Throw New Exception("No hay datos")
                End If
            Else
                Throw New Exception(lo_Query.MSG_Error)
            End If
            lo_Query = Nothing
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' Returns the default after logging and leaves _MsgError untouched, so the calling
            ' query goes on with a threshold of 3 instead of failing.
            Return 3
        End Try
        Return liTiempoDesconexion
    End Function
End Class
