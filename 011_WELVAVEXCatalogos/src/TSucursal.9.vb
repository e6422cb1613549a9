' Reads and updates branch records through the TQuery, TDelete and TInsert builders on the shared
' transaction connection. Lista and Sucursal_Valida hand their result straight back. The other
' readers load the query table into the inherited _Data set, set _Eof and reset _Cols, so callers
' read rows from the object afterwards. Most methods log failures with Save_Msg, store the message
' in _MsgError and return False or Nothing instead of throwing. The two save methods replace a
' group of link rows: they delete by key, then insert each row of the supplied table.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TSucursal
    Inherits TManagerTable


    'Retorna la lista de sucursales
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        ' Any failure, including a failed Open, lands in the Catch, which returns Nothing rather
        ' than an empty list, so callers must test for Nothing before iterating.
        Try
            Dim LstDatos As New List(Of TRegSucursal)

            Dim odtQuery As New TQuery(_Transaccion.Conexion)

            With odtQuery

                ' The aliases given here ("Id", "Nombre" and the rest) are the names the loop
                ' below reads back, so renaming an alias means changing the matching x(...)
                ' lookup.
                .Selected(New TField("A", "Suc_Id", "Id"))
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
                .Selected(New TField("A", "Nivel1_id", "Nivel1_id"))
                .Selected(New TField("A", "Nivel2_id", "Nivel2_id"))
                .Selected(New TField("A", "Nivel3_id", "Nivel3_id"))
                .Selected(New TField("A", "Suc_Nombre", "Nombre"))
                .Selected(New TField("A", "Suc_Cedi", "Suc_Cedi"))
                .Selected(New TField("A", "Suc_Activo", "Suc_Activo"))

                .From(New TFrom("Sucursal", "A", True))
                ' Results are always limited to one company, and the Suc_Id > 0 condition below
                ' keeps branch 0 out of every list.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                '' Se quita la sucursal 0
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))

                ' At most one optional filter applies, and any other TipoFiltro lists every branch
                ' of the company. For CodigoNombre the pattern is matched against code and name
                ' joined, so branch 12 named "Centro" is searched as "12Centro".
                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.CodigoNombre Then
                    .Where(New TField("convert(varchar,A.Suc_Id) + A.Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "Suc_Nombre"))

                If .Open Then

                    ' x is late-bound, so column names are resolved only at run time, and a
                    ' mismatched alias raises an exception that sends the method to the Catch,
                    ' discarding the partly built list.
                    For Each x In .Data.Rows
                        Dim item As New TRegSucursal
                        item.Suc_Id = x("Id")
                        item.Emp_Id = x("Emp_Id")
                        item.Cadena_Id = x("Cadena_Id")
                        item.Nombre = x("Nombre")
                        item.Nivel1_Id = x("Nivel1_id")
                        item.Nivel2_Id = x("Nivel2_id")
                        item.Nivel3_Id = x("Nivel3_id")
                        item.Cedi = x("Suc_Cedi")
                        item.Activo = x("Suc_Activo")
                        LstDatos.Add(item)
                    Next
                Else
                    ' A failed query is turned into an exception so the single Catch handles
                    ' logging and the Nothing result.
                    Throw New Exception(.MSG_Error)
                End If

            End With

            Return LstDatos

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves Param.CodigoInterno to a user id, then returns True only when the branch-user table
    ''' has at least one row for that company, branch and user.
    ''' </summary>
    Public Function Sucursal_Valida(ByVal Param As ParamFilter) As Boolean
        Dim Ok As Boolean = False
        Try
            Dim oUsuario As New TSegUsuario(_Transaccion.Conexion)
            Dim usuario As Integer = oUsuario.BuscarUsuarioEspecificoTomaFisica(Param.CodigoInterno)
            Dim Lista As New List(Of TRegSucursal)
            Dim odtQuery As New TQuery(_Transaccion.Conexion)
            With odtQuery
                .Selected(New TField("A", "Usuario_Id", "Id"))
                .From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(usuario))
                ' When Open fails, or an exception occurs, the result is simply False; this method
                ' neither logs nor sets _MsgError.
                If .Open Then
                    If .RowCount >= 1 Then
                        Ok = True
                    End If
                End If
            End With
            Return Ok
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns only success. The branches of one chain are left in _Data for the caller to read.
    ''' </summary>
    Public Function Lista_General_x_Cadena(ByVal Param As ParamFilter) As Boolean
        Try

            Dim odtQuery As New TQuery(_Transaccion.Conexion)

            With odtQuery

                .Selected(New TField("A", "Suc_Id", "Id"))
                .Selected(New TField("A", "Suc_Nombre", "Nombre"))

                .From(New TFrom("Sucursal", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                '' Se quita la sucursal 0
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))

                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                ' The active filter is added only when Param.Activo is True; with False, active
                ' and inactive branches are both returned, not only inactive ones.
                If Param.Activo Then
                    .Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
                End If

                .OrdenBy(New TField("A", "Suc_Nombre"))

                If .Open Then

                    ' The new table is added to _Data after Clear(), and other methods of the
                    ' class read the result as _Data.Tables(0).
                    _Eof = .RowCount <= 0

                    Call Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Lista_Cadena")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds on ObtenerNiveles. Its table in _Data.Tables(0) must carry Suc_id and Asociado
    ''' columns, and each row is marked Asociado = True when that branch is linked to the
    ''' distribution center given in Param.Sucursal. Unlinked rows keep whatever Asociado value they
    ''' already had.
    ''' </summary>
    Public Function ObtenerLocalizacion(ByVal Param As ParamFilter) As Boolean
        Try
            If ObtenerNiveles(Param) Then
                ' With no rows, no lookups run and the method still returns True.
                If Not _Eof Then
                    '' Verificar relacion de Cedi y Sucursal
                    Dim odtQuery As New TQuery(_Transaccion.Conexion)
                    ' A single query object serves every row and is cleared at the top of each
                    ' pass, so the filters of the previous row don't pile up.
                    For Each row As DataRow In _Data.Tables(0).Rows
                        ' The per-row Try logs a failing lookup and moves on, so the method can
                        ' return True while _MsgError holds an error from one row.
                        Try
                            With odtQuery
                                .Clear()
                                .Selected(New TField("A", "Suc_Id"))
                                .From(New TFrom("Sucursal_x_Cedi", "A", True))
                                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                                ' Param.Sucursal is the center id here, compared against Cedi_Id.
                                .Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(row("Suc_id")))
                                If .Open Then
                                    If .RowCount > 0 Then
                                        row("Asociado") = True
                                    End If
                                Else
                                    Save_Msg(Me, .MSG_Error, "ObtenerLocalizacion")
                                End If
                            End With

                        Catch ex As Exception
                            _MsgError = ex.Message
                            Save_Msg(Me, ex.Message, ex.Source)
                        End Try
                    Next
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces all links for one center. Rows already stored for the Emp_Id and Cedi_Id of the
    ''' first row are deleted, then every row of pDt is inserted. Rows with another company or
    ''' center are still inserted, but their old links are not deleted. An empty table deletes
    ''' nothing and returns False.
    ''' </summary>
    Public Function SalvarSucursalesXCEDI(ByVal pDt As DataTable) As Boolean
        Try
            If pDt.Rows.Count > 0 Then
                Dim row As DataRow = pDt.Rows(0)
                _Cols.Emp_Id = row("Emp_Id")
                ' The center id is kept in _Cols.Suc_Id and used as the delete key below.
                _Cols.Suc_Id = row("Cedi_Id")
                With New TDelete(_Transaccion.Conexion)
                    Dim oInsert As New TInsert(_Transaccion.Conexion)
                    .Table = "Sucursal_x_Cedi"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    ' Inserts run only after the delete succeeds, so a failed delete leaves the
                    ' old links untouched.
                    If .Execute Then
                        With oInsert
                            For Each row In pDt.Rows
                                .Clear()
                                .Table = "Sucursal_x_Cedi"
                                .Into("Emp_Id", New TValue(row("Emp_Id")))
                                .Into("Suc_Id", New TValue(row("Suc_Id")))
                                .Into("Cedi_Id", New TValue(row("Cedi_Id")))
                                .Into("SxC_Fec_Actualizacion", New TValue(Now))
                                ' A failed insert is logged, but the loop continues and the method
                                ' still returns True without setting _MsgError.
                                If Not .Execute Then
                                    Save_Msg(Me, .MSG_Error, "SalvarSucursalesXCEDI")
                                End If
                            Next

                        End With
                        Return True
                    Else
                        Save_Msg(Me, .MSG_Error, "SalvarSucursalesXCEDI")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                End With
            End If
            ' Reached only when pDt has no rows.
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Retorna los vendedores activos de una sucursal
    Public Function ObtenerVendedoresActivos(ByVal Param As ParamFilter) As Boolean
        ' Joins Vendedor_x_Sucursal to Vendedor on company and vendor id and leaves the vendors of
        ' one branch in _Data, with columns Id and Nombre.
        Try
            Dim odtQuery As New TQuery(_Transaccion.Conexion)
            With odtQuery

                .Selected(New TField("A", "Vendedor_Id", "Id"))
                .Selected(New TField("B", "Vendedor_Nombre_Completo", "Nombre"))
                .From(New TFrom("Vendedor_x_Sucursal", "A", True))
                .From(New TFrom("Vendedor", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))
                ' Sorted on Vendedor_Nombre, although the column returned as Nombre is
                ' Vendedor_Nombre_Completo.
                .OrdenBy(New TField("B", "Vendedor_Nombre"))

                If .Open Then

                    _Eof = .RowCount <= 0

                    Call Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "ObtenerVendedoresActivos")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    'Actualiza los vendedores activos de una sucursal
    Public Function SalvarVendedoresActivos(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, pDt As DataTable) As Boolean
        ' Company and branch go into _Cols before the helper calls, which receive no company or
        ' branch argument of their own.
        Try
            _Cols.Emp_Id = pEmp_Id
            _Cols.Suc_Id = pSuc_Id
            ' Cleared first so text left by an earlier call can't make the checks below fail.
            _MsgError = ""

            ' Both steps report a failure only through _MsgError.
            BorrarSucursalVendedor()
            If _MsgError <> "" Then Return False

            ' pDt must have an Id column, the same alias ObtenerVendedoresActivos returns. The
            ' loop stops at the first failed insert, and the delete and any earlier inserts are
            ' not undone here.
            For Each row As DataRow In pDt.Rows
                InsertarVendedorActivo(row("Id"))
                If _MsgError <> "" Then Return False
            Next

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
