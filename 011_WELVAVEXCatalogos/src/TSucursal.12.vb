' Runs the read queries behind a treasury view and a few branch lists, all on the connection of
' the shared _Transaccion. Most methods build a TQuery or TStoreProcedure, open it, and on success
' clear _Data, add the result table, set _Eof from the row count, blank _MsgError and reset _Cols,
' returning True. On failure they store the error text in _MsgError and return False.
' Tesoreria_Proyeccion_List keeps the other tables in _Data and adds its own named table beside
' them. Lista_Sucursal_TomaFisica returns a typed list instead, and Nothing on failure.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Partial Public Class TSucursal
    Inherits TManagerTable
#Region "Campos"
#End Region

    ''''' <summary>
    ''''' Lista de Proyecciones para tesoreria
    ''''' </summary>
    Public Function Tesoreria_Proyeccion_Meta_List(pUsuario_Id As Integer) As Boolean
        Try

            ' Builds the period key as the four-digit year followed by a two-digit month. Month 3
            ' is one character long, so a "0" is inserted and the key ends in "03". Month 11 is
            ' appended as is.
            Dim pPeriodo As String
            If CStr(Now.Month).Length = 1 Then
                pPeriodo = CStr(Now.Year) & "0" & CStr(Now.Month)
            Else
                pPeriodo = CStr(Now.Year) & CStr(Now.Month)
            End If

            ' The WHERE equalities join Sucursal_Meta with Seg_Sucursal_x_Usuario, so only goals
            ' for branches linked to the user in the current period are returned.
            Dim Q As New TQuery(Me._Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Periodo"))
            Q.Selected(New TField("A", "Meta_Monto"))
            Q.Selected(New TField("A", "Meta_Dias_Habiles"))

            Q.From(New TFrom("Sucursal_Meta", "A", True))
            Q.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Q.Where(New TField("A", "Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))
            Q.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            ' Clear runs before the add, so _Data ends up holding only this result. _Eof is True
            ' when no rows came back. Initialize resets _Cols, so any values a caller set there
            ' are gone after the call.
            If Q.Open Then
                Me._Eof = (Q.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                ' On failure _Data is left as it was, and the query's error is both logged under
                ' the method name and kept in _MsgError for the caller.
                Save_Msg(Me, Q.MSG_Error(), "Tesoreria_Proyeccion_Meta_List")
                Me._MsgError = Q.MSG_Error()
                Return False
            End If

        Catch ex As Exception
            ' An exception is logged with its source and reported as False instead of propagating.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''''' <summary>
    ''''' Lista de Proyecciones para tesoreria
    ''''' </summary>
    Public Function Tesoreria_Proyeccion_List(pUsuario_Id As Integer) As Boolean
        Try

            ' The date range runs from the first day of the current month up to today. On day 17
            ' it covers days 1 through 17.
            Dim pfechaIni = New Date(Date.Today.Year, Date.Today.Month, 1)
            Dim pfechaFin = New Date(Date.Today.Year, Date.Today.Month, Date.Today.Day)

            Dim Q As New TStoreProcedure(Me._Transaccion.Conexion)
            Q.ResultData = True
            Q.SpName = "Rep_Ventas_x_Sucursal_Detallado_Tesoreria"

            'paso de parametros - opcional, si el SP no lleva parametros no es necesario
            Q.Param(New TValue(pUsuario_Id), TTipoParamSP.Input)
            ' The parameters are positional, so the order user, start date, end date has to match
            ' the stored procedure's parameter list.
            Q.Param(New TValue(pfechaIni), TTipoParamSP.Input)
            Q.Param(New TValue(pfechaFin), TTipoParamSP.Input)

            'Ejecucion del SP
            If Q.Execute Then
                'Actualiza la propiedad Data para que pueda ser vista por el Cliente
                Q.Data.TableName = "Proyeccion"
                ' Unlike the other lists, _Data is not cleared here. The table named Proyeccion is
                ' added next to any tables already held, and a second call replaces the earlier
                ' table with the same name.
                If Me._Data.Tables.Contains("Proyeccion") Then
                    Me._Data.Tables.Remove("Proyeccion")
                End If
                Me._Data.Tables.Add(Q.Data)
                Return True
            Else
                ' This path only sets _MsgError. It does not log through Save_Msg and leaves _Eof
                ' and _Data untouched.
                Me._MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''''' <summary>
    ''''' Lista de retiros pendientes para tesoreria
    ''''' </summary>
    Public Function Tesoreria_Retiros_List(pUsuario_Id As Integer) As Boolean
        Try
            'Sucursal
            Dim j As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_X_Usuario", "B", True)
            With j
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            End With

            'Cajas Cierre
            Dim j1 As New TJoin(TTipoJoin.Inner, "Caja_Cierre", "C", True)
            With j1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            End With

            'Retiros
            Dim j2 As New TJoin(TTipoJoin.Left, "Caja_Cierre_Retiro", "R", True)
            With j2
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("R", "Suc_Id"))
                .Where(New TField("C", "Caja_id"), OperadoresFiltros.Igual, New TField("R", "Caja_id"))
                .Where(New TField("C", "Cierre_id"), OperadoresFiltros.Igual, New TField("R", "Cierre_id"))
            End With

            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                ' Sums cash, cheque and foreign-currency withdrawals per group and returns 0
                ' instead of null. For example, rows of 100+0+20 and 50+10+0 give 180. A row where
                ' any of the three is null adds to null and is skipped by SUM. A group with no
                ' withdrawals at all gives 0.
                Dim IsNull As New TIsNull(New TSum(New TExpOperation(New TExpOperation(New TField("Retiro_Efectivo"), OperacionExp.Suma, New TField("Retiro_Cheque")), OperacionExp.Suma, New TField("Retiro_MonedaExt"))), New TValue(0), "Retiros")

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(IsNull)

                .From(New TFrom("Sucursal", "A", True))
                .From(j)
                .From(j1)
                .From(j2)

                ' Together with the next filter, keeps this user's closures opened on or after
                ' today. The date is written as yyyyMMdd text, with day 5 of month 7 formatted as
                ' the year followed by "0705".
                .Where(New TField("B", "Usuario_ID"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                'Muestra el total de retiros hechos en el dia
                Q.Where(New TField("C", "Cierre_Fecha_Apertura"), OperadoresFiltros.MayorOIgual, New TValue(Format(Today.Year, "0000") & Format(Today.Month, "00") & Format(Today.Day, "00")))
                ' These two conditions on Retiro_Estado compare against the values "DE" and
                ' "NULL". How they combine with the AND filters above is decided by TQuery.
                .WhereOR(New TField("R", "Retiro_Estado"), OperadoresFiltros.Igual, New TValue("DE"))
                .WhereOR(New TField("R", "Retiro_Estado"), OperadoresFiltros.Igual, New TValue("NULL"))
                ' Grouping by company and branch gives one row per branch. The selected
                ' non-aggregated columns must match these group fields.
                Q.GroupBy("A", "Emp_Id")
                Q.GroupBy("A", "Suc_Id")
            End With


            If Q.Open Then
                Me._Eof = (Q.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error(), "Lista_Suc_Excluyendo_Actual")
                Me._MsgError = Q.MSG_Error()
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''''' <summary>
    ''''' Las sucursales del usuario con su respectivo MontoMaximo Acumulado
    ''''' </summary>
    Public Function Tesoreria_MontoMaximo_List(pUsuario_Id As Integer) As Boolean
        Try
            ' Sucursal, the user link and Parametro_Sucursal are joined through WHERE equalities
            ' on Emp_Id and Suc_Id. A branch with no Monto_Maximo_Acumulado parameter row produces
            ' no row at all.
            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                'Cabecera
                .Selected(New TField("A", "Emp_ID"))
                .Selected(New TField("A", "Suc_ID"))
                .Selected(New TField("C", "Parametro_Valor", "MontoMaximo"))

                .From(New TFrom("Sucursal", "A", True))
                .From(New TFrom("Seg_Sucursal_X_Usuario", "B", True))
                .From(New TFrom("Parametro_Sucursal", "C", True))


                'Relacion de todas las tablas
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

                .Where(New TField("C", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Monto_Maximo_Acumulado"))
                'Filtro principal general
                .Where(New TField("B", "Usuario_ID"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            End With

            If Q.Open Then
                Me._Eof = (Q.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error(), "Lista_Suc_Excluyendo_Actual")
                Me._MsgError = Q.MSG_Error()
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''''' <summary>
    ''''' Punto de entrada predeterminado al abrir tesoreria
    ''''' </summary>
    Public Function Tesoreria_UbicacionDefecto() As Boolean
        Try
            ' Parametro_Generales is read twice under two aliases, each filtered to a single
            ' parameter name. Their cross product gives one row with Latitud and Longitud when
            ' each name exists once. If either is missing, the query returns zero rows and _Eof
            ' becomes True.
            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                'Cabecera
                .Selected(New TField("A", "Parametro_Valor", "Latitud"))
                .Selected(New TField("B", "Parametro_Valor", "Longitud"))

                .From(New TFrom("Parametro_Generales", "A", True))
                .From(New TFrom("Parametro_Generales", "B", True))

                .Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Latitud_Defecto"))
                .Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Longitud_Defecto"))
            End With

            If Q.Open Then
                Me._Eof = (Q.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error(), "Lista_Suc_Excluyendo_Actual")
                Me._MsgError = Q.MSG_Error()
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''''' <summary>
    ''''' Lista de Sucursales que serán Usadas para Traslados entre CEDIS
    ''''' </summary>
    Public Function [List_General_CEDI]() As Boolean
        Try
            ' The company comes from _Cols.Emp_Id, which must be set before calling, since
            ' Initialize later resets _Cols.
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            Q.Selected(New TField("A", "Suc_Id", "Id"))
            Q.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            Q.From(New TFrom("Sucursal", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

            'Las Sucursales Generales no se utilizan
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            'Lista Unicamente Sucursales Marcadas como Cedis
            Q.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))


            ' The active filter is added only when _Cols.Activo is True. When it is False, active
            ' and inactive CEDIS are both listed.
            If Me._Cols.Activo Then
                Q.Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Activo))
            End If


            If Q.Open Then
                Me._Eof = (Q.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error(), "List")
                Me._MsgError = Q.MSG_Error()
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the branches linked to the user resolved from Param.CodigoInterno, optionally narrowed
    ''' by id or name and ordered by name. Unlike the other methods, it returns the rows as
    ''' TRegSucursal objects instead of loading _Data.
    ''' </summary>
    Public Function Lista_Sucursal_TomaFisica(ByVal Param As ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegSucursal)
        Try
            Dim oUsuario As New TSegUsuario(_Transaccion.Conexion)

            ' The branch list is restricted to the user id found here through the user link table,
            ' so the query matches whatever this lookup returns.
            Dim UsuarioID As Integer = oUsuario.BuscarUsuarioEspecificoTomaFisica(Param.CodigoInterno)

            Dim Lista As New List(Of TRegSucursal)

            Dim Q As New TQuery(Me._Transaccion.Conexion)

            Q.Selected(New TField("A", "Suc_Id", "Id"))
            Q.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Q.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Q.Selected(New TField("A", "Suc_Nombre", "Nombre"))

            Q.From(New TFrom("Sucursal", "A", True))
            Q.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Q.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(UsuarioID))
            ' Any TipoFiltro other than these three adds no extra filter. PorNombreEnMayuscula
            ' matches against the id text joined to the name, so branch 12 named "Centro" is
            ' searched as "12Centro".
            If Param.TipoFiltro = TParam.PorID Then
                Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.PorNombre Then
                Q.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.PorNombreEnMayuscula Then
                Q.Where(New TField("convert(varchar,A.Suc_Id) + A.Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Q.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If Q.Open Then

                ' Each row is mapped through the column aliases set in Selected, so renaming an
                ' alias there breaks this mapping. An empty result gives an empty list, not
                ' Nothing.
                Lista = (From A In Q.Data.Rows Select New TRegSucursal() With {
                         .Suc_Id = A("Id"),
                         .Emp_Id = A("Emp_Id"),
                         .Cadena_Id = A("Cadena_Id"),
                         .Nombre = A("Nombre")
                     }).ToList

                Return Lista

            Else
                ' Throwing sends the failure into the Catch, which logs it, sets _MsgError and
                ' returns Nothing. Callers must therefore check for Nothing separately from an
                ' empty list.
                Throw New Exception(Q.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
