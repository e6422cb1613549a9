' Holds private helpers for the branch record that read and write related tables over the shared
' _Transaccion.Conexion. Each helper is keyed by the current record's _Cols.Emp_Id and
' _Cols.Suc_Id and reports only a Boolean. On failure the helper leaves the reason in _MsgError,
' and some also log it through Save_Msg. Several of the cleanup deletes record their executed SQL
' through _Bitacora.Add. ObtenerNiveles replaces _Data with a company-to-branch hierarchy, and
' Agregar_Nueva_Relacion writes one provider link per row it finds in _Data.Tables(0).
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Torverix
Imports System.ComponentModel
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Partial Public Class TSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region " Bitacora "


#End Region

    ''' <summary>
    ''' Deletes the branch's rows from Seg_Sucursal_x_Rol first and then from
    ''' Seg_Sucursal_x_Usuario. If the first delete fails, the second is never attempted and False
    ''' is returned. The first step removes the same rows that BorrarRolesAsociados removes, but
    ''' this method also writes bitacora entries.
    ''' </summary>
    Private Function BorrarUsuariosAsociados() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Seg_Sucursal_x_Rol"
            ' The company and branch filters together limit the delete to the current record's
            ' rows; neither key is checked for zero or empty first.
            Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Tabla.Execute Then
                ' Each bitacora entry stores the table name, the SQL text just run and both keys,
                ' with zeros and an empty string in the remaining slots.
                _Bitacora.Add("Seg_Sucursal_x_Rol", Tabla.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")
                'Grabar Bitacora

                Tabla.Clear()
                Tabla.Table = "Seg_Sucursal_x_Usuario"
                Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                If Tabla.Execute Then
                    _Bitacora.Add("Seg_Sucursal_x_Usuario", Tabla.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")
                    Return True
                Else
                    ' A failure on the second table still returns False, even though the
                    ' Seg_Sucursal_x_Rol rows were already deleted by the first statement.
                    _MsgError = Tabla.MSG_Error
                    Return False
                End If
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are turned into False plus the message, so callers never see the
            ' exception itself, only the Boolean result and _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same delete as the first step of BorrarUsuariosAsociados, but no bitacora entry is written
    ''' on success.
    ''' </summary>
    Private Function BorrarRolesAsociados() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Seg_Sucursal_x_Rol"
            Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))



            If Tabla.Execute Then
                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the branch's Parametro_Sucursal rows and logs the SQL to the bitacora only when the
    ''' delete succeeds.
    ''' </summary>
    Private Function BorrarParametrosAsociados() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)


            Tabla.Table = "Parametro_Sucursal"
            Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Tabla.Execute Then
                _Bitacora.Add("Parametro_Sucursal", Tabla.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")

                'Grabar Bitacora
                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the branch's Sucursal_Min_Max rows with the same key filter and logging pattern as
    ''' the parameter cleanup.
    ''' </summary>
    Private Function BorrarMaxMinAsociados() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Sucursal_Min_Max"
            Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Tabla.Execute Then
                'Grabar Bitacora
                _Bitacora.Add("Sucursal_Min_Max", Tabla.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")


                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the branch's Exp_Control_Monitoreo rows and logs the SQL on success.
    ''' </summary>
    Private Function BorrarControlMonitoreo() As Boolean
        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Exp_Control_Monitoreo"
            Tabla.Where(New AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If Tabla.Execute Then
                _Bitacora.Add("Exp_Control_Monitoreo", Tabla.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")

                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Fills the three level titles from the general parameters. If Load fails, the literal names
    ''' Nivel1 to Nivel3 are used instead, and _MsgError is not set, so the fallback happens
    ''' silently.
    ''' </summary>
    Private Sub CargarTitulos()
        Dim Param As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        If Param.Load Then
            _Cols.Titulo_Nivel1 = Param.Param.Nivel1_Name
            _Cols.Titulo_Nivel2 = Param.Param.Nivel2_Name
            _Cols.Titulo_Nivel3 = Param.Param.Nivel3_Name
        Else
            _Cols.Titulo_Nivel1 = "Nivel1"
            _Cols.Titulo_Nivel2 = "Nivel2"
            _Cols.Titulo_Nivel3 = "Nivel3"
        End If
    End Sub
    ''' <summary>
    ''' Builds one query joining Empresa, Nivel1, Nivel2, Nivel3 and Sucursal through Where
    ''' conditions, so each result row is a branch together with its full level path and names. On
    ''' success the result replaces the contents of _Data.
    ''' </summary>
    Protected Function ObtenerNiveles(Param As ParamFilter) As Boolean
        Dim Tabla As New TQuery(_Transaccion.Conexion)

        Tabla.Selected(New TField("A", "Emp_Id"))
        Tabla.Selected(New TField("A", "Emp_Nombre"))
        Tabla.Selected(New TField("B", "Nivel1_Id"))
        Tabla.Selected(New TField("B", "Nivel1_Nombre"))
        Tabla.Selected(New TField("C", "Nivel2_Id"))
        Tabla.Selected(New TField("C", "Nivel2_Nombre"))
        Tabla.Selected(New TField("D", "Nivel3_Id"))
        Tabla.Selected(New TField("D", "Nivel3_Nombre"))
        Tabla.Selected(New TField("E", "Suc_Id"))
        Tabla.Selected(New TField("E", "Suc_Nombre"))
        ' Every row gets a constant False column named Asociado, which is unlocked below so
        ' callers can mark rows.
        Tabla.Selected(New TValue(False, "Asociado"))

        Tabla.From(New AccesoDatos.TFrom("Empresa", "A", True))
        Tabla.From(New AccesoDatos.TFrom("Nivel1", "B", True))
        Tabla.From(New AccesoDatos.TFrom("Nivel2", "C", True))
        Tabla.From(New AccesoDatos.TFrom("Nivel3", "D", True))
        Tabla.From(New AccesoDatos.TFrom("Sucursal", "E", True))

        ' Param.Empresa is the only caller-supplied company filter; every other table is tied to
        ' it through the Emp_Id equalities.
        Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

        Tabla.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        ' The greater-than-zero tests at each level drop rows whose id is zero.
        Tabla.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Tabla.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Tabla.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Tabla.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Tabla.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Tabla.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Tabla.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Tabla.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Tabla.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Tabla.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        ' Only branches whose Suc_CEDI equals Param.EsCedi are returned, so one call lists either
        ' CEDI branches or the others, never both.
        Tabla.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        ' A branch is matched to its Nivel3 row through all three level ids. For example, a branch
        ' with levels 2, 5 and 7 joins only the Nivel3 row keyed 2, 5, 7, and through it only the
        ' matching Nivel2 and Nivel1 rows.
        Tabla.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Tabla.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Tabla.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        ' Rows are sorted by company name, then by each level name, then by branch name, all
        ' ascending.
        Tabla.OrdenBy(New AccesoDatos.TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Tabla.OrdenBy(New AccesoDatos.TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Tabla.OrdenBy(New AccesoDatos.TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Tabla.OrdenBy(New AccesoDatos.TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Tabla.OrdenBy(New AccesoDatos.TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        If Tabla.Open Then
            ' _Eof records whether the query returned no rows; it is computed from the query
            ' before Me.Clear runs.
            _Eof = Tabla.RowCount <= 0
            Me.Clear()

            _Data.Tables.Add(Tabla.Data)

            ' Tables(0) is expected to be the table just added, and its Asociado column is made
            ' writable so each row's flag can be changed.
            _Data.Tables(0).Columns("Asociado").ReadOnly = False

            _MsgError = ""

            _Cols.Initialize()

            Return True
        Else
            ' On failure the error is saved through Save_Msg with the method name and also copied
            ' to _MsgError, and _Data is left untouched.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "ObtenerNiveles")
            _MsgError = Tabla.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes every Proveedor_Cedi_x_Cadena row for the company where Cedi_id equals the branch
    ''' id, whatever the chain or provider. These are the same key values that
    ''' Agregar_Nueva_Relacion writes.
    ''' </summary>
    Private Function Borrar_Relacion_Actual() As Boolean
        Try
            Dim DeleteParams As New TDelete(_Transaccion.Conexion)

            DeleteParams.Table = "Proveedor_Cedi_x_Cadena"
            DeleteParams.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DeleteParams.Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If DeleteParams.Execute Then
                Return True
            Else
                'Graba el sql que se ejecuto que dio el error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DeleteParams.MSG_Error, "Borrar_Relacion_Actual")
                _MsgError = DeleteParams.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Borrar_Relacion_Actual")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one Proveedor_Cedi_x_Cadena row for each row of _Data.Tables(0). Each insert takes
    ''' Cadena_Id and Prov_Id from the data row and the company and Cedi id from _Cols.
    ''' </summary>
    Private Function Agregar_Nueva_Relacion() As Boolean
        'Agrega la nueva relacion que viene en el dataset
        Try
            Dim TablaInsert As New TInsert(_Transaccion.Conexion)

            ' When _Data is Nothing or its first table has no rows, the method returns True
            ' without inserting anything.
            If Not IsNothing(Me._Data) Then
                If Not IsNothing(Me._Data.Tables(0)) AndAlso Me._Data.Tables(0).Rows.Count > 0 Then


                    Dim lfila As System.Data.DataRow
                    For Each lfila In Me._Data.Tables(0).Rows
                        ' The table and every field are set on each pass, and Clear follows each
                        ' successful insert, so each data row becomes its own insert. For example,
                        ' rows (Cadena 3, Prov 10) and (Cadena 3, Prov 11) produce two inserts
                        ' that share the same Emp_id and Cedi_id.
                        TablaInsert.Table = "Proveedor_Cedi_x_Cadena"
                        TablaInsert.Into("Emp_id", New TValue(_Cols.Emp_Id))
                        TablaInsert.Into("Cedi_id", New TValue(_Cols.Suc_Id))
                        TablaInsert.Into("Cadena_id", New TValue(lfila("Cadena_Id")))
                        TablaInsert.Into("Prov_id", New TValue(lfila("Prov_Id")))
                        ' Now is read separately for each row, so rows inserted in one call can
                        ' carry slightly different timestamps.
                        TablaInsert.Into("Fec_Actualizacion", New TValue(Now))
                        If TablaInsert.Execute Then
                            TablaInsert.Clear()
                        Else
                            'Graba el sql que se ejecuto que dio el error
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, TablaInsert.MSG_Error, "Agregar_Nueva_Relacion")
                            _MsgError = TablaInsert.MSG_Error
                            ' The loop stops at the first failed insert; rows inserted earlier in
                            ' this call are not removed here.
                            Return False
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Agregar_Nueva_Relacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes every Sucursal_x_Cedi row for the company where Cedi_id equals the current branch
    ''' id.
    ''' </summary>
    Private Function Borrar_Relacion_SC_Actual() As Boolean
        Try
            Dim DeleteParams As New TDelete(_Transaccion.Conexion)

            DeleteParams.Table = "Sucursal_x_Cedi"
            DeleteParams.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DeleteParams.Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If DeleteParams.Execute Then
                Return True
            Else
                'Graba el sql que se ejecuto que dio el error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DeleteParams.MSG_Error, "Borrar_Relacion_SC_Actual")
                _MsgError = DeleteParams.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Borrar_Relacion_SC_Actual")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses _Cols.Cadena_Id as the Cedi_id and _Cols.Suc_Id as the Suc_Id, so it removes one
    ''' branch-to-CEDI link instead of all of a CEDI's links. Its errors are logged under the label
    ''' Borrar_Relacion_SC_Actual.
    ''' </summary>
    Private Function Borrar_Relacion_SC_Actual_Cadena() As Boolean
        Try
            Dim DeleteParams As New TDelete(_Transaccion.Conexion)

            DeleteParams.Table = "Sucursal_x_Cedi"
            DeleteParams.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DeleteParams.Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            DeleteParams.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If DeleteParams.Execute Then
                Return True
            Else
                'Graba el sql que se ejecuto que dio el error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DeleteParams.MSG_Error, "Borrar_Relacion_SC_Actual")
                _MsgError = DeleteParams.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Borrar_Relacion_SC_Actual")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the single provider link matching the company, the branch as Cedi_id,
    ''' _Cols.Cadena_Id and pProvId. Its errors are logged under the label Borrar_Relacion_Actual.
    ''' </summary>
    Private Function Borrar_Relacion_Actual_ProveedorCadena(pProvId As Integer) As Boolean
        Try
            Dim DeleteParams As New TDelete(_Transaccion.Conexion)

            DeleteParams.Table = "Proveedor_Cedi_x_Cadena"
            DeleteParams.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DeleteParams.Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            DeleteParams.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            DeleteParams.Where(New TField("Prov_id"), OperadoresFiltros.Igual, New TValue(pProvId))

            If DeleteParams.Execute Then
                Return True
            Else
                'Graba el sql que se ejecuto que dio el error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DeleteParams.MSG_Error, "Borrar_Relacion_Actual")
                _MsgError = DeleteParams.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Borrar_Relacion_Actual")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
