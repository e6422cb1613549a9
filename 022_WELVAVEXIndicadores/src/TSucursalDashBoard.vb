' Reads the dashboard lines of one company from Sucursal_DashBoard and turns each row into a typed
' record with a single query built in Lista. The query can be narrowed to one branch. Columns that
' can be null get fixed defaults. On failure the error is logged through Save_Msg and left in
' _MsgError, and the caller gets Nothing instead of a list.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' The branch dashboard lines in Sucursal_DashBoard (one process each, with its state, count and
''' message, tied to a module and menu); their detail lines are TSucursalDashBoardDetalle.
''' </summary>
Public Class TSucursalDashBoard
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The lines of Param.Empresa, of one branch when Param.TipoFiltro is TParam.Sucursal, by
    ''' branch and line. An empty list when none, Nothing on error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSucursalDashBoard)
        Try
            Dim cmdGeneric As New TQuery(_Transaccion.Conexion)

            cmdGeneric.Selected(New TField("A", "DashBoard_Id", "Id"))
            cmdGeneric.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            cmdGeneric.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Proceso", "Proceso"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Estado", "Estado"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Cantidad", "Cantidad"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Mensaje", "Mensaje"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Fec_Actualizacion", "Fecha"))
            cmdGeneric.Selected(New TField("A", "Modulo_Id", "Modulo_Id"))
            cmdGeneric.Selected(New TField("A", "Menu_Id", "Menu_Id"))
            cmdGeneric.From(New TFrom("Sucursal_DashBoard", "A", True))
            cmdGeneric.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Any other TipoFiltro keeps the query at company level, so the lines of every branch
            ' of Param.Empresa come back.
            If Param.TipoFiltro = TParam.Sucursal Then
                cmdGeneric.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            ' Sorting by branch and then by line Id keeps each branch's lines together and in Id
            ' order.
            cmdGeneric.OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
            cmdGeneric.OrdenBy("A", "DashBoard_Id", TipoOrden.Ascendente)
            ' A failed Open is raised as an exception so that the Catch below does the logging.
            ' That keeps Nothing (failure) apart from an empty list (no rows found).
            If Not cmdGeneric.Open Then Throw New Exception(cmdGeneric.MSG_Error)
            ' Id, Emp_Id and Suc_Id are cast with no DBNull check, so a null in any of them throws
            ' into the Catch. The other columns fall back to "", 0 or 1900/01/01.
            Return (From Fila As DataRow In cmdGeneric.Data.Rows
                    Select New TRegSucursalDashBoard With {
                        .Id = CType(Fila("Id"), Integer),
                        .Emp_Id = CType(Fila("Emp_Id"), Integer),
                        .Suc_Id = CType(Fila("Suc_Id"), Integer),
                        .Proceso = IIf(IsDBNull(Fila("Proceso")), "", Fila("Proceso")),
                        .Estado = IIf(IsDBNull(Fila("Estado")), "", Fila("Estado")),
                        .Cantidad = IIf(IsDBNull(Fila("Cantidad")), 0, Fila("Cantidad")),
                        .Mensaje = IIf(IsDBNull(Fila("Mensaje")), "", Fila("Mensaje")),
                        .Fec_Actualizacion = IIf(IsDBNull(Fila("Fecha")), CDate("1900/01/01"), Fila("Fecha")),
                        .Modulo_Id = IIf(IsDBNull(Fila("Modulo_Id")), 0, Fila("Modulo_Id")),
                        .Menu_Id = IIf(IsDBNull(Fila("Menu_Id")), 0, Fila("Menu_Id"))}).ToList
        Catch ex As Exception
            ' The exception's Source is logged as the origin, not the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
