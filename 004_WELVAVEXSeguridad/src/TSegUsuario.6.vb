' Reads and saves the location permissions of a user across company, chain, three hierarchy levels
' and branch. Obtener_Localizacion_x_Cadena builds one multi-table query limited by a role's
' company and branch grants. It stores the rows as the "Localizaciones" table in the shared _Data
' set, then passes the user id to ObtenerLocalizacionesAsociadas. SalvarLocalizaciones replaces
' the user's branch grants inside one transaction and, when the user is linked to a seller, aligns
' that seller's branch links with the same list. Both methods report failure by returning False
' with the text left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports System.Security.Cryptography
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits AccesoTablas.TManagerTable


    ''' <summary>
    ''' Returns True whenever the query opens, even with zero rows; _Eof then records whether
    ''' anything came back. pUsuario_Id takes no part in the query and is only handed on after the
    ''' table is loaded.
    ''' </summary>
    Public Function Obtener_Localizacion_x_Cadena(ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim TQL As New TQuery(_Transaccion.Conexion)

            TQL.Selected(New TField("A", "Emp_Id"))
            TQL.Selected(New TField("A", "Emp_Nombre"))
            TQL.Selected(New TField("H", "Cadena_Id"))
            TQL.Selected(New TField("H", "Cadena_Nombre"))
            TQL.Selected(New TField("B", "Nivel1_Id"))
            TQL.Selected(New TField("B", "Nivel1_Nombre"))
            TQL.Selected(New TField("C", "Nivel2_Id"))
            TQL.Selected(New TField("C", "Nivel2_Nombre"))
            TQL.Selected(New TField("D", "Nivel3_Id"))
            TQL.Selected(New TField("D", "Nivel3_Nombre"))
            TQL.Selected(New TField("E", "Suc_Id"))
            TQL.Selected(New TField("E", "Suc_Nombre"))
            TQL.Selected(New TField("E", "Suc_CEDI"))
            ' Constant column Asociado, 0 on every row, so the result already carries that column
            ' when ObtenerLocalizacionesAsociadas runs.
            TQL.Selected(New TValue(0, "Asociado"))

            TQL.From(New TFrom("Empresa", "A", True))
            TQL.From(New TFrom("Nivel1", "B", True))
            TQL.From(New TFrom("Nivel2", "C", True))
            TQL.From(New TFrom("Nivel3", "D", True))
            TQL.From(New TFrom("Sucursal", "E", True))
            TQL.From(New TFrom("Seg_Empresa_x_Rol", "F", True))
            TQL.From(New TFrom("Seg_Sucursal_x_Rol", "G", True))
            TQL.From(New TFrom("Cadena", "H", True))

            'Lista las empresas asociadas al Rol
            TQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Each level table is tied to its parent by repeating all of the parent's key columns,
            ' and the "> 0" tests exclude rows whose Id is zero at every level.
            TQL.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

            TQL.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            TQL.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            TQL.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

            TQL.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            TQL.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            TQL.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            TQL.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

            TQL.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            TQL.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            TQL.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            TQL.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            ' A branch must match the whole Emp_Id, Nivel1, Nivel2, Nivel3 path, so it is listed
            ' only under the exact level-3 node it belongs to.
            TQL.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            'Filtros para los permisos de acceso.
            'Filtros por rol
            TQL.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The same role id filters both grant tables: a branch is returned only when its
            ' company is granted in Seg_Empresa_x_Rol and the branch itself in Seg_Sucursal_x_Rol
            ' for that role.
            TQL.Where(New TField("F", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            TQL.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            TQL.Where(New TField("G", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            TQL.Where(New TField("G", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

            TQL.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            ' The chain is matched by company plus the branch's Cadena_Id; because every table is
            ' joined through WHERE conditions, a branch without a matching chain row is left out.
            TQL.Where(New TField("H", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

            ' Sorting by company, then chain, then each level down to branch, keeps rows of the
            ' same company and chain together in hierarchy order.
            TQL.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            TQL.OrdenBy(New TField("H", "Cadena_Nombre"), TipoOrden.Ascendente)
            TQL.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            TQL.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            TQL.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            TQL.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            If TQL.Open Then
                ' _Eof is taken from the query before Clear and before the data is moved into
                ' _Data.
                _Eof = TQL.RowCount <= 0

                Clear()

                TQL.Data.TableName = "Localizaciones"

                ' The table is renamed before being added so it can be found by that name;
                ' DataSet.Tables.Add throws if _Data still holds a table called Localizaciones.
                _Data.Tables.Add(TQL.Data)

                ObtenerLocalizacionesAsociadas(pUsuario_Id)

                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                ' The error is saved under the tag "Obtener_Localizacion" and also kept in
                ' _MsgError for the caller.
                MENSAJES.Save_Msg(Me, TQL.MSG_Error, "Obtener_Localizacion")
                _MsgError = TQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects pDatos to hold a "Sucursales" table with Emp_Id and Suc_Id columns; if that table is
    ''' missing or empty, the user ends up with no branch grants. Every failed statement throws, so
    ''' the catch rolls back all work done since BeginTransaction.
    ''' </summary>
    Public Function SalvarLocalizaciones(ByVal pDatos As DataSet, ByVal pUsuario_Id As Integer) As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' The query, insert, delete and update objects all run on _Transaccion.Conexion, so
            ' they take part in the transaction opened above.
            Dim TQL As New TQuery(_Transaccion.Conexion)

            Dim IQL As New TInsert(_Transaccion.Conexion)
            Dim DQL As New TDelete(_Transaccion.Conexion)

            Dim _Ciudades As String = ""

            ''' Guarda las sucursales
            DQL.Clear()
            DQL.Table = "Seg_Sucursal_x_Usuario"
            ' All of the user's branch grants are deleted first and then re-inserted from pDatos,
            ' so the saved set is exactly the rows passed in.
            DQL.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            If Not DQL.Execute Then
                Throw New Exception(DQL.MSG_Error)
            End If

            If Not IsNothing(pDatos.Tables("Sucursales")) Then
                If pDatos.Tables("Sucursales").Rows.Count > 0 Then
                    For Each lrow As DataRow In pDatos.Tables("Sucursales").Rows
                        IQL.Clear()
                        IQL.Table = "Seg_Sucursal_x_Usuario"
                        IQL.Into("Emp_Id", New TValue(lrow("Emp_Id")))
                        IQL.Into("Suc_Id", New TValue(lrow("Suc_Id")))
                        IQL.Into("Usuario_Id", New TValue(pUsuario_Id))
                        IQL.Into("SxU_Fec_Actualizacion", New TValue(Now))

                        If Not IQL.Execute Then
                            Throw New Exception(IQL.MSG_Error)
                        End If

                        ' Builds the branch list for FN_Tabla_Sucursal as "Emp_Id,Suc_Id|" per
                        ' row; rows (1,5) and (1,7) give "1,5|1,7|".
                        _Ciudades &= lrow("Emp_Id").ToString & "," & lrow("Suc_Id").ToString & "|"
                    Next
                End If
            End If

            Dim Suc_Id As Integer = 0
            Dim Vendedor_Id As Integer = 0

            ''' Guarda los usuarios de Cuidades en las tablas de Vendedores
            TQL.Clear()
            With TQL
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Vendedor_Id"))

                .From(New TFrom("Vendedor_x_Usuario", "A", True))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            End With

            If TQL.Open Then
                If TQL.Data.Rows.Count > 0 Then
                    ' Only the first Vendedor_x_Usuario row is read. Its Emp_Id is stored in
                    ' Suc_Id, which later filters Vendedor by Emp_Id. With no row, Vendedor_Id
                    ' stays 0 and the whole seller step is skipped.
                    Suc_Id = CInt(TQL.Data.Rows(0)("Emp_Id"))
                    Vendedor_Id = CInt(TQL.Data.Rows(0)("Vendedor_Id"))
                End If
            Else
                Throw New Exception(TQL.MSG_Error)
            End If

            If Vendedor_Id > 0 Then
                Dim UQL As New TUpdate(_Transaccion.Conexion)

                UQL.Table = "Vendedor"
                ' Stamps the seller's update date with the current time before its branch links
                ' change.
                UQL.SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
                UQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Suc_Id))
                UQL.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Vendedor_Id))

                If Not UQL.Execute Then
                    Throw New Exception(UQL.MSG_Error)
                End If

                ' The left join feeds the accumulated branch list to FN_Tabla_Sucursal, with
                ' single quotes doubled so the list stays one SQL literal. JA is reused by both
                ' the select and the delete below.
                Dim JA As New TJoin(TTipoJoin.Left, "FN_Tabla_Sucursal('" & _Ciudades.Replace("'", "''") & "')", "B", False)

                JA.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                JA.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

                TQL.Clear()
                TQL.Selected(New TField("A", "Consecutivo"))

                TQL.From(New TFrom("Vendedor_x_Sucursal", "A", True))
                TQL.From(JA)

                TQL.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Vendedor_Id))
                ' A null Suc_Id on the joined side means the seller's existing link matched no
                ' pair in the new list, so these are the links being removed.
                TQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If TQL.Open Then
                    For Each lrow As DataRow In TQL.Data.Rows
                        IQL.Clear()
                        ' Each link about to be removed is written to Bit_Tabla_Borrar with its
                        ' table name, Consecutivo and time. This has to run before the delete,
                        ' because afterwards those Consecutivo values can no longer be read.
                        IQL.Table = "Bit_Tabla_Borrar"

                        IQL.Into("Tabla_Nombre", New TValue("Vendedor_x_Sucursal"))
                        IQL.Into("Consecutivo", New TValue(lrow("Consecutivo")))
                        IQL.Into("Tabla_Fec_Borra", New TValue(Now))

                        If Not IQL.Execute Then
                            Throw New Exception(IQL.MSG_Error)
                        End If
                    Next
                Else
                    Throw New Exception(TQL.MSG_Error)
                End If

                DQL.Clear()
                DQL.Table = "Vendedor_x_Sucursal"

                DQL.From(New TFrom("Vendedor_x_Sucursal", "A", True))
                ' The delete uses the same join and filters as the select above, so it removes
                ' exactly the rows just logged.
                DQL.From(JA)

                DQL.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Vendedor_Id))
                DQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If Not DQL.Execute Then
                    Throw New Exception(DQL.MSG_Error)
                End If

                If Not IsNothing(pDatos.Tables("Sucursales")) Then
                    If pDatos.Tables("Sucursales").Rows.Count > 0 Then
                        For Each lrow As DataRow In pDatos.Tables("Sucursales").Rows
                            _Cols.Mensaje = ""
                            TQL.Clear()
                            TQL.Selected(New TField("Consecutivo"))
                            TQL.From(New TFrom("Vendedor_x_Sucursal", True))
                            TQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(lrow("Emp_Id")))
                            TQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(lrow("Suc_Id")))
                            ' Looks up the link for this company, branch and seller, scoped to
                            ' this seller.
                            TQL.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Vendedor_Id))

                            If TQL.Open Then
                                ' A link is inserted only when none exists, so links kept from
                                ' before are not duplicated. For example, if (1,5) was already
                                ' linked and (1,7) is new, only (1,7) is inserted.
                                If TQL.Data.Rows.Count = 0 Then
                                    IQL.Clear()
                                    IQL.Table = "Vendedor_x_Sucursal"
                                    IQL.Into("Emp_Id", New TValue(lrow("Emp_Id")))
                                    IQL.Into("Suc_Id", New TValue(lrow("Suc_Id")))
                                    IQL.Into("Vendedor_Id", New TValue(Vendedor_Id))
                                    IQL.Into("Vendedor_Fec_Actualizacion", New TValue(Now))

                                    If Not IQL.Execute Then
                                        Throw New Exception(IQL.MSG_Error)
                                    End If
                                End If
                            Else
                                Throw New Exception(TQL.MSG_Error)
                            End If
                        Next
                    End If
                End If
            End If

            ' The commit is reached only after every delete, update and insert has succeeded.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            ' Rollback also undoes the earlier delete of Seg_Sucursal_x_Usuario, so on any failure
            ' the user's previous grants remain.
            _Transaccion.RollBack()

            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

End Class
End Namespace
