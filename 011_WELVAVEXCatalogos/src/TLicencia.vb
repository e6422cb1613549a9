' Reads and updates rows of LDLIC_Licencia, each of which ties a license value to a company and a
' branch, through query objects built on the shared transaction connection. Read methods either
' return a typed List(Of TRegLicencia) or replace the base class's _Data table and set _Eof for
' cursor-style use. _Cols holds the current record: ListKey fills it through Record_Load, Modify
' writes it back keyed by Licencia, and the listing methods reset it. Failures are caught, stored
' in _MsgError and reported as False or Nothing instead of being thrown. Verificar_Licencia
' combines a table lookup with a stored procedure to decide whether a branch's license is
' accepted.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.BITACORASQL


''' <summary>
''' Clase Base para Administrar las Transacciones en la Tabla LDLIC_Licencia.
''' </summary>
Public Class TLicencia : Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by ListKey, Record_Load and Modify; Modify reads its Licencia, Empresa
    ''' and Sucursal, so it must be filled (by ListKey or through Col) before Modify is called.
    ''' </summary>
    Private _Cols As New TRegLicencia
    ''' <summary>
    ''' Only its Concepto is set in this class, to the runtime type name, at the start of Modify.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Propiedades"

    ''' <summary>
    ''' Setting this replaces the record instance that Modify and ListKey read from, so assign the
    ''' record before calling them.
    ''' </summary>
    Public Property [Col]() As TRegLicencia
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegLicencia)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Métodos Auxiliares en Acceso a Datos"

    ''' <summary>
    ''' Returns Nothing on any query failure and an empty list when the query succeeds with no rows,
    ''' so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegLicencia)

        Dim lsLista As New List(Of TRegLicencia)
        Dim Registro As TRegLicencia

        Try

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Licencia", "Licencia"))
            _Sql.Selected(New TField("A", "Empresa", "Empresa"))
            _Sql.Selected(New TField("A", "Sucursal", "Sucursal"))
            _Sql.From(New TFrom("LDLIC_Licencia", "A", True))

            ' With ParamTipo the Licencia column is matched against the set built from
            ' Param.Empresa; with Sucursal only one branch is kept; any other TipoFiltro applies
            ' no filter and returns every row.
            If Param.TipoFiltro = TParam.ParamTipo Then
                _Sql.Where(New TField("A", "Licencia"), OperadoresFiltros.En, New TConjunto(Param.Empresa))
            ElseIf Param.TipoFiltro = TParam.Sucursal Then
                _Sql.Where(New TField("A", "Sucursal"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            _Sql.OrdenBy(New TField("A", "Empresa"), TipoOrden.Ascendente)
            _Sql.OrdenBy(New TField("A", "Sucursal"), TipoOrden.Ascendente)

            If _Sql.Open() Then
                For Each row As DataRow In _Sql.Data.Rows
                    Registro = New TRegLicencia With { _
                                    .Empresa = row("Empresa"), _
                                    .Licencia = row("Licencia"), _
                                    .Sucursal = row("Sucursal")}
                    lsLista.Add(Registro)
                Next
                _MsgError = ""
                ' The record is reset after every successful listing, so a previously loaded key
                ' is not kept across this call.
                _Cols.Initialize()
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return lsLista

    End Function

    ''' <summary>
    ''' Lists every branch the user is permitted on, together with its license if one exists, as a
    ''' typed list; returns Nothing on failure.
    ''' </summary>
    Public Function Lista_Por_Usuario(ByVal pUsuarioId As Integer) As List(Of TRegLicencia)

        Dim lsLista As New List(Of TRegLicencia)
        Dim Lista As TRegLicencia

        Try

            ' Left join so that branches without a license row are still returned; its conditions
            ' use alias B, so it is added to the FROM after the Sucursal join.
            Dim _Join As New TJoin(TTipoJoin.Left, "LDLIC_Licencia", "C", True)
            _Join.Where(New TField("C", "Empresa"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Join.Where(New TField("C", "Sucursal"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim ljoin As New TJoin(TTipoJoin.Inner, "Sucursal", "B", True)
            ljoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            ' The inner join with the permission table drops any branch not assigned to some user;
            ' the Usuario_Id filter below then narrows it to pUsuarioId.
            Dim ljpermiso As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "D", True)
            ljpermiso.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ljpermiso.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            ' A branch with no matching license row comes back with Licencia as an empty string
            ' instead of DBNull, so assigning row("Licencia") below does not hit a null.
            _Sql.Selected(New TIsNull(New TField("C", "Licencia"), New TValue(""), "Licencia"))
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Emp_Nombre"))
            _Sql.Selected(New TField("B", "Suc_Id"))
            _Sql.Selected(New TField("B", "Suc_Nombre"))

            _Sql.From(New TFrom("Empresa", "A", True))
            _Sql.From(ljoin)
            _Sql.From(ljpermiso)
            _Sql.From(_Join)

            _Sql.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioId))

            _Sql.OrdenBy(New TField("B", "Emp_Id"), TipoOrden.Ascendente)
            _Sql.OrdenBy(New TField("B", "Suc_Nombre"), TipoOrden.Ascendente)

            If _Sql.Open() Then
                For Each row As DataRow In _Sql.Data.Rows
                    Lista = New TRegLicencia With { _
                                    .Empresa = row("Emp_Id"), _
                                    .Empresa_Nombre = row("Emp_Nombre"), _
                                    .Licencia = row("Licencia"), _
                                    .Sucursal = row("Suc_Id"), _
                                    .Sucursal_Nombre = row("Suc_Nombre")}
                    lsLista.Add(Lista)
                Next
                _MsgError = ""
                _Cols.Initialize()
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Por_Usuario")
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return lsLista

    End Function


#End Region

#Region "Métodos Generados"

    ''' <summary>
    ''' No row is inserted; the call always reports failure without touching the database.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Licencia is the key here and is not changed: e.g. with _Cols holding Licencia L, Empresa 3,
    ''' Sucursal 7, the row whose Licencia is L gets Empresa 3 and Sucursal 7.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            _Bitacora.Concepto = Me.GetType().Name

            Dim _Sql As New TUpdate(_Transaccion.Conexion)

            _Sql.Table = "LDLIC_Licencia"

            _Sql.SetValue("Empresa", New TValue(_Cols.Empresa))
            _Sql.SetValue("Sucursal", New TValue(_Cols.Sucursal))

            _Sql.Where(New TField("Licencia"), OperadoresFiltros.Igual, New TValue(_Cols.Licencia))

            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' No row is deleted; the call always reports failure.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Loads the single row whose Licencia equals _Cols.Licencia into _Data and _Cols; returns
    ''' False both when no row matches (with _Eof True) and on a query error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Licencia"))
            _Sql.Selected(New TField("A", "Empresa"))
            _Sql.Selected(New TField("A", "Sucursal"))
            _Sql.From(New TFrom("LDLIC_Licencia", "A", True))
            _Sql.Where(New TField("Licencia"), OperadoresFiltros.Igual, New TValue(_Cols.Licencia))

            If _Sql.Open() Then

                If _Sql.RowCount > 0 Then
                    _Eof = False
                    ' The previous result is cleared before the new table is added, so
                    ' Record_Load, which reads Tables(0), sees this query's data.
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same filters and ordering as Lista, but the result table is kept in _Data for the base class
    ''' instead of being converted to records; _Eof is True when no rows came back.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Licencia", "Licencia"))
            _Sql.Selected(New TField("A", "Empresa", "Empresa"))
            _Sql.Selected(New TField("A", "Sucursal", "Sucursal"))
            _Sql.From(New TFrom("LDLIC_Licencia", "A", True))
            If Param.TipoFiltro = TParam.ParamTipo Then
                _Sql.Where(New TField("A", "Licencia"), OperadoresFiltros.En, New TConjunto(Param.Empresa))
            ElseIf Param.TipoFiltro = TParam.Sucursal Then
                _Sql.Where(New TField("A", "Sucursal"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            _Sql.OrdenBy(New TField("A", "Empresa"), TipoOrden.Ascendente)
            _Sql.OrdenBy(New TField("A", "Sucursal"), TipoOrden.Ascendente)

            If _Sql.Open() Then
                _Eof = (_Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Same query as Lista_Por_Usuario, with the user taken from Param.Usuario and the rows kept in
    ''' _Data; branches without a license appear with an empty Licencia.
    ''' </summary>
    Public Function List_Sucursal(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _Join As New TJoin(TTipoJoin.Left, "LDLIC_Licencia", "C", True)
            _Join.Where(New TField("C", "Empresa"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Join.Where(New TField("C", "Sucursal"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))


            Dim ljoin As New TJoin(TTipoJoin.Inner, "Sucursal", "B", True)
            ljoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            Dim ljpermiso As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "D", True)
            ljpermiso.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ljpermiso.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TIsNull(New TField("C", "Licencia"), New TValue(""), "Licencia"))
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Emp_Nombre"))
            _Sql.Selected(New TField("B", "Suc_Id"))
            _Sql.Selected(New TField("B", "Suc_Nombre"))

            _Sql.From(New TFrom("Empresa", "A", True))
            _Sql.From(ljoin)
            _Sql.From(ljpermiso)
            _Sql.From(_Join)

            _Sql.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))

            _Sql.OrdenBy(New TField("B", "Emp_Id"), TipoOrden.Ascendente)
            _Sql.OrdenBy(New TField("B", "Suc_Nombre"), TipoOrden.Ascendente)

            If _Sql.Open() Then
                _Eof = (_Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List_Sucursal")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when a license row exists for the company and branch and the stored
    ''' procedure's Resultado column is 1; each failure path sets _MsgError to a specific message.
    ''' Unlike the other methods, exceptions here are not passed to Save_Msg.
    ''' </summary>
    Function Verificar_Licencia(ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As Boolean
        Try

            Dim lsql As New TQuery(_Transaccion.Conexion)

            lsql.Selected(New TField("Licencia"))
            lsql.From(New TFrom("LDLIC_Licencia", True))

            lsql.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            lsql.Where(New TField("Sucursal"), OperadoresFiltros.Igual, New TValue(pSucursal))

            If lsql.Open Then

                ' Only the first matching row's Licencia is passed on; if several rows share the
                ' same company and branch, the rest are ignored.
                If lsql.RowCount > 0 Then

                    Dim lsp As TStoreProcedure

                    lsp = New TStoreProcedure(_Transaccion.Conexion)
                    lsp.ResultData = True
                    lsp.SpName = "LDLIC_VerificaLicencia"

                    lsp.Param(New TValue(lsql.Data.Rows(0).Item("Licencia")), TTipoParamSP.Input)
                    lsp.Param(New TValue(pEmpresa), TTipoParamSP.Input)
                    lsp.Param(New TValue(pSucursal), TTipoParamSP.Input)
                    ' The procedure takes four inputs in this order: the license, the company, the
                    ' branch, and a fixed 0.
                    lsp.Param(New TValue(0), TTipoParamSP.Input)

                    If lsp.Execute Then

                        ' Any Resultado other than 1 counts as an invalid license, e.g. a result
                        ' of 0 returns False with the provider message.
                        If lsp.Data.Rows(0).Item("Resultado") = 1 Then
                            Return True
                        Else
                            _MsgError = "La Licencia no es valida, consulte con su proveedor"
                            Return False
                        End If


                    Else
                        _MsgError = lsp.MSG_Error
                        Return False

                    End If

                Else

                    _MsgError = "No existe la licencia asociada a la sucursal"
                    Return False

                End If

            Else

                _MsgError = lsql.MSG_Error
                Return False

            End If




        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Métodos Abstractos en Acceso_Tablas"

    ''' <summary>
    ''' Reads only row 0 of the first table in _Data, so the caller must have filled _Data with at
    ''' least one row first, as ListKey does. Empresa and Sucursal fall back to 0 when null, while
    ''' Licencia is copied as stored.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Licencia = .Item("Licencia")
            _Cols.Empresa = IIf(Not IsDBNull(.Item("Empresa")), .Item("Empresa"), 0)
            _Cols.Sucursal = IIf(Not IsDBNull(.Item("Sucursal")), .Item("Sucursal"), 0)

        End With

    End Sub

    ''' <summary>
    ''' Returns the constant 1 regardless of table contents.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        Return 1

    End Function

#End Region

End Class
