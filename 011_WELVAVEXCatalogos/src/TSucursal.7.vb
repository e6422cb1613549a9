' Reads branch (Sucursal) records through the TQuery builder on the connection of the shared
' _Transaccion, using three different filters. ListXUsuario returns a list of TRegSucursal for the
' branches assigned to one user. To do this it joins the branch with its chain, zone, company and
' user-assignment rows. ListXEmpresa and ListXZona return no rows: they put the query result into
' the class's own _Data and set _Eof. Both read their filter values from _Cols, so callers must
' fill _Cols.Emp_Id (and Zona_Id if needed) first, and both call _Cols.Initialize() after a
' successful load. On failure every method logs with Save_Msg and stores the text in _MsgError.
Imports System.Linq
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Builds the list from Param: EsCedi, Empresa and Usuario are always applied, and TipoFiltro
    ''' may add a code or name filter. The result is a new list, not stored in _Data.
    ''' </summary>
    Public Function ListXUsuario(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Cadena_Id"))
            Qry.Selected(New TField("A", "Calendario_Id"))
            Qry.Selected(New TField("A", "Zona_Id"))
            Qry.Selected(New TField("A", "Nivel1_id"))
            Qry.Selected(New TField("A", "Nivel2_id"))
            Qry.Selected(New TField("A", "Nivel3_id"))
            Qry.Selected(New TField("A", "Suc_Nombre"))
            Qry.Selected(New TField("A", "Suc_Direccion"))
            Qry.Selected(New TField("A", "Suc_Direccion_FE"))
            Qry.Selected(New TField("A", "Suc_Email"))
            Qry.Selected(New TField("A", "Suc_Fax"))
            Qry.Selected(New TField("A", "Suc_Telefono"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_A"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_B"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_C"))
            Qry.Selected(New TField("A", "Suc_Cedi"))
            Qry.Selected(New TField("A", "Suc_administrador"))
            Qry.Selected(New TField("A", "Suc_Mts2"))
            Qry.Selected(New TField("A", "Suc_Cantidad_Personal"))
            Qry.Selected(New TField("A", "Suc_Tipo"))
            Qry.Selected(New TField("A", "Suc_Proforma"))
            Qry.Selected(New TField("A", "Suc_Fec_Apertura"))
            Qry.Selected(New TField("A", "Suc_Regimen_Nombre"))
            Qry.Selected(New TField("A", "Suc_Regimen_Telefono"))
            Qry.Selected(New TField("A", "Suc_Regimen_Fax"))
            Qry.Selected(New TField("A", "Suc_Regimen_email"))
            Qry.Selected(New TField("A", "Suc_Regimen_Cedula_Juridica"))
            Qry.Selected(New TField("A", "Suc_Regimen_Razon_Social"))
            Qry.Selected(New TField("A", "Suc_Regimen_Direccion"))
            Qry.Selected(New TField("A", "Suc_GLN"))
            Qry.Selected(New TField("A", "Suc_Express_Reparto"))
            Qry.Selected(New TField("A", "TipoSucursal_Id"))

            ' Five tables are listed with no join clauses, so each link is written as a Where
            ' equality below. A table without such a link would multiply the rows.
            Qry.From(New TFrom("Cadena", "CA", True))
            Qry.From(New TFrom("Zona", "Z", True))
            Qry.From(New TFrom("Sucursal", "A", True))
            Qry.From(New TFrom("Empresa", "B", True))
            Qry.From(New TFrom("Seg_Sucursal_x_Usuario", "C", True))

            ' Chain and zone are matched on the company plus their own id, so a branch of company
            ' 1 with Cadena_Id 2 only pairs with chain (1, 2), not chain 2 of another company.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CA", "Emp_Id"))
            Qry.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("CA", "Cadena_Id"))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("Z", "Emp_Id"))
            Qry.Where(New TField("A", "Zona_Id"), OperadoresFiltros.Igual, New TField("Z", "Zona_Id"))
            ' An equality on a single value, so one call returns either the branches whose
            ' Suc_Cedi matches Param.EsCedi or none of the others, never a mix.
            Qry.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
            Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            ' Narrows the assignment rows to the requested company and user before they are linked
            ' to branches.
            Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))

            ' Codigo keeps one Suc_Id and Nombre adds a name match. Any other TipoFiltro adds
            ' nothing, so all of the user's matching branches come back.
            If Param.TipoFiltro = TParam.Codigo Then
                Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' The field is given without the A alias, and the name is wrapped in TConjunto for
                ' the Parecido operator.
                Qry.Where(New TField("Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' Links each branch to an assignment row on both company and branch. For example, a
            ' user with rows (Emp 1, Suc 3) and (Emp 1, Suc 7) gets only branches 3 and 7.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            ' Each row maps to one TRegSucursal, read by the raw column names because no aliases
            ' were set in the select.
            If Qry.Open Then
                Return (From A In Qry.Data.Rows
                        Select New TRegSucursal With {
                .Suc_Id = A("Suc_Id"),
                .Emp_Id = A("Emp_Id"),
                   .Nombre = A("Suc_Nombre"),
                  .Direccion = A("Suc_Direccion"),
                  .Direccion_FE = A("Suc_Direccion_FE"),
                .Email = A("Suc_Email"),
                .Fax = A("Suc_Fax"),
                .Telefono = A("Suc_Telefono"),
                .Porcentaje_A = A("Suc_Porcentaje_A"),
                .Porcentaje_B = A("Suc_Porcentaje_B"),
                .Porcentaje_C = A("Suc_Porcentaje_C"),
                .administrador = A("Suc_administrador"),
                .Mts2 = A("Suc_Mts2"),
                .Cantidad_Personal = A("Suc_Cantidad_Personal"),
                .Tipo = A("Suc_Tipo"),
                .Proforma = A("Suc_Proforma"),
                .Fec_Apertura = A("Suc_Fec_Apertura"),
                .Regimen_Nombre = A("Suc_Regimen_Nombre"),
                .Regimen_Telefono = A("Suc_Regimen_Telefono"),
                .Regimen_Direccion = A("Suc_Regimen_Direccion"),
                .GLN = A("Suc_GLN"),
                .Suc_Express_Reparto = A("Suc_Express_Reparto"),
                .Tipo_Sucursal = A("TipoSucursal_Id"),
                .Cadena_Id = A("Cadena_Id"),
                .Calendario_Id = A("Calendario_Id"),
                .Zona_Id = A("Zona_Id"),
                .Nivel1_Id = A("Nivel1_id"),
                .Nivel2_Id = A("Nivel2_id"),
                .Nivel3_Id = A("Nivel3_id"),
                .Cedi = A("Suc_Cedi")}).ToList
            Else
                ' A failed query is raised as an exception so that the single Catch does the
                ' logging and the return.
                Throw New Exception(Qry.MSG_Error)
            End If
        Catch ex As Exception
            ' On error the caller gets Nothing, not an empty list, and must check for it and read
            ' _MsgError.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Loads every selected branch column for the company in _Cols.Emp_Id, with no joins, sorted by
    ''' name. It returns True or False and leaves the rows in _Data.
    ''' </summary>
    Public Function ListXEmpresa() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Cadena_Id"))
            Qry.Selected(New TField("A", "Calendario_Id"))
            Qry.Selected(New TField("A", "Zona_Id"))
            Qry.Selected(New TField("A", "Nivel1_id"))
            Qry.Selected(New TField("A", "Nivel2_id"))
            Qry.Selected(New TField("A", "Nivel3_id"))
            Qry.Selected(New TField("A", "Suc_Nombre"))
            Qry.Selected(New TField("A", "Suc_Direccion"))
            Qry.Selected(New TField("A", "Suc_Direccion_FE"))
            Qry.Selected(New TField("A", "Suc_Email"))
            Qry.Selected(New TField("A", "Suc_Fax"))
            Qry.Selected(New TField("A", "Suc_Telefono"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_A"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_B"))
            Qry.Selected(New TField("A", "Suc_Porcentaje_C"))
            Qry.Selected(New TField("A", "Suc_Cedi"))
            Qry.Selected(New TField("A", "Suc_administrador"))
            Qry.Selected(New TField("A", "Suc_Mts2"))
            Qry.Selected(New TField("A", "Suc_Cantidad_Personal"))
            Qry.Selected(New TField("A", "Suc_Tipo"))
            Qry.Selected(New TField("A", "Suc_Proforma"))
            Qry.Selected(New TField("A", "Suc_Fec_Apertura"))
            Qry.Selected(New TField("A", "Suc_Regimen_Nombre"))
            Qry.Selected(New TField("A", "Suc_Regimen_Telefono"))
            Qry.Selected(New TField("A", "Suc_Regimen_Fax"))
            Qry.Selected(New TField("A", "Suc_Regimen_email"))
            Qry.Selected(New TField("A", "Suc_Regimen_Cedula_Juridica"))
            Qry.Selected(New TField("A", "Suc_Regimen_Razon_Social"))
            Qry.Selected(New TField("A", "Suc_Regimen_Direccion"))
            Qry.Selected(New TField("A", "Suc_GLN"))
            Qry.Selected(New TField("A", "TipoSucursal_Id"))



            Qry.From(New TFrom("Sucursal", "A", True))
            ' _Cols.Emp_Id is read here, before _Cols.Initialize() runs on success, so a second
            ' call needs it set again.
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If Qry.Open Then
                ' _Eof is taken from the query's own row count, so the Clear() that follows does
                ' not affect it.
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                ' Runs only after the filter values were used. A failed call skips it, so _Cols
                ' keeps what the caller set.
                Me._Cols.Initialize()
                Return True
            Else
                ' A query failure is logged with the method name as source and reported as False,
                ' not thrown.
                Save_Msg(Me, Qry.MSG_Error, "ListxEmpresa")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Gives a short id-and-name list of the company's branches. Zona_Id in _Cols is applied only
    ''' when it is above zero: 0 lists every branch of the company, while 4 lists only zone 4.
    ''' </summary>
    Public Function ListXZona() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            ' Because of the aliases, the loaded table has columns Id and Nombre, not Suc_Id and
            ' Suc_Nombre, and readers of _Data must use those names.
            Qry.Selected(New TField("A", "Suc_Id", "Id"))
            Qry.Selected(New TField("A", "Suc_Nombre", "Nombre"))

            Qry.From(New TFrom("Sucursal", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If _Cols.Zona_Id > 0 Then
                Qry.Where(New TField("Zona_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_Id))
            End If

            Qry.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            ' Same loading steps as ListXEmpresa: set _Eof, replace the data, clear _MsgError,
            ' then reset _Cols.
            If Qry.Open Then
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "ListXZona")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions thrown while building or opening the query end up here and also give
            ' False, with the message kept in _MsgError.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
End Class
