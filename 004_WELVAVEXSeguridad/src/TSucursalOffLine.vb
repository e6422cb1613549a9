' Manages rows of the Sucursal_OffLine table, which links a company and branch to a user id and a
' date, using the TInsert, TUpdate, TDelete and TQuery builders on the connection of the current
' _Transaccion. Single-row operations take their key values from the Col record, so Emp_id (and
' Suc_id where a row is targeted) must be set before they are called. Read methods replace the
' loaded data with the query result, set _Eof, and then either load the first row into Col or
' reset Col. Bulk methods add or delete offline rows for every branch of a company outside a given
' list and then record the change through TPVBitacoraOnLine. The public data methods catch their
' own failures, log them through Save_Msg, copy the text into _MsgError and return False.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
    ''' <summary>
    ''' Table manager for Sucursal_OffLine; the key is the pair Emp_id plus Suc_id, which Modify,
    ''' Remove, ListKey and List all filter on.
    ''' </summary>
    Public Class TSucursalOffLine
        Inherits TManagerTable

#Region "--> Variables Locales... "

        ''' <summary>
        ''' The single current record: it supplies key and column values for writes and key-based
        ''' reads, receives the first row after ListKey, and is reset by Initialize after List-style
        ''' reads.
        ''' </summary>
        Private _Cols As New WELVAVEX.AccesoTablas.TRegSucursalOffLine

#End Region

#Region "--> Metodos Generador..."

        ''' <summary>
        ''' The connection is handed to the base class; every statement in this class is built on
        ''' _Transaccion.Conexion rather than on pConexion directly.
        ''' </summary>
        Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub


        ''' <summary>
        ''' Setting Col swaps the whole record object, so later writes and key-based reads use the
        ''' values of the object assigned here.
        ''' </summary>
        Property Col() As WELVAVEX.AccesoTablas.TRegSucursalOffLine
            Get
                Return _Cols
            End Get
            Set(ByVal vNewValue As WELVAVEX.AccesoTablas.TRegSucursalOffLine)
                _Cols = vNewValue
            End Set
        End Property

        Public Overrides Function Insert() As Boolean
            Try
                ' Builds a single-row insert; the statement runs only when Execute is called
                ' below.
                Dim Sql As New TInsert(_Transaccion.Conexion)
                Sql.Table = "Sucursal_OffLine"
                Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
                ' Suc_id is not read from Col: GetNext_Identity returns the highest Suc_id stored
                ' for Col.Emp_id plus one, so Col.Emp_id must be set first. If that lookup fails
                ' it throws, and the Catch of this method turns it into a False result with the
                ' message in _MsgError.
                Sql.Into("Suc_id", New TValue(GetNext_Identity))
                Sql.Into("Usuario_id", New TValue(_Cols.Usuario_id))
                Sql.Into("OffLine_Fecha", New TValue(_Cols.Fecha))

                ' Execute reports failure by returning False with the reason in MSG_Error, which
                ' is logged under the label "Insert" and kept in _MsgError for the caller.
                If Sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "Insert")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Insert")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function Modify() As Boolean

            Try

                ' Updates the row identified by Col's key; Col must already hold both key parts,
                ' for example after a successful ListKey.
                Dim Sql As New TUpdate(_Transaccion.Conexion)
                Sql.Table = "Sucursal_OffLine"

                ' Only Usuario_id and OffLine_Fecha are written; the key columns identify the row
                ' and are never changed by this method.
                Sql.SetValue("Usuario_id", New TValue(_Cols.Usuario_id))
                Sql.SetValue("OffLine_Fecha", New TValue(_Cols.Fecha))

                ' Both key conditions are needed: with only the Emp_id condition every row of that
                ' company would receive the same user and date.
                Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                If Sql.Execute Then
                    Return True
                Else
                    ' Failures of Modify are logged under the label "Update", not "Modify".
                    Save_Msg(Me, Sql.MSG_Error, "Update")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Update")
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        Public Overrides Function Remove() As Boolean
            Try
                ' Deletes by the full key held in Col, so at most the one row with that Emp_id and
                ' Suc_id is removed.
                Dim Sql As New TDelete(_Transaccion.Conexion)
                Sql.Table = "Sucursal_OffLine"

                ' Dropping either condition would widen the delete, to all rows of the company or
                ' to the same Suc_id across companies.
                Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                If Sql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "Remove")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Remove")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Looks up one row by the key in Col. On a hit it loads that row back into Col and returns
        ''' True; on zero rows it sets _Eof, stores "No hay datos" and resets Col, returning False,
        ''' so a False result alone does not separate a missing row from a failed query.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)

                Sql.Selected(New TField("A", "Emp_id"))
                Sql.Selected(New TField("A", "Suc_id"))
                Sql.Selected(New TField("A", "Usuario_id"))
                Sql.Selected(New TField("A", "OffLine_Fecha"))
                ' The table gets the alias A, which every selected field and filter in this query
                ' refers to.
                Sql.From(New TFrom("Sucursal_OffLine", "A", True))

                Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                If Sql.Open Then
                    ' The row count is checked first because Record_Load reads Rows(0) of the
                    ' loaded table and would fail on an empty result.
                    If Sql.RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result table is added; Record_Load then reads row
                        ' 0 of table 0 of _Data.
                        Clear()
                        _Data.Tables.Add(Sql.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Sql.MSG_Error, "ListKey")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "ListKey")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Filters by the same key as ListKey, built from Col's Emp_id and Suc_id. Unlike ListKey
        ''' it returns True even when nothing matches, reporting emptiness only through _Eof, and it
        ''' resets Col instead of loading a row, so callers read the rows from _Data.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)

                Sql.Selected(New TField("A", "Emp_id"))
                Sql.Selected(New TField("A", "Suc_id"))
                Sql.Selected(New TField("A", "Usuario_id"))
                Sql.Selected(New TField("A", "OffLine_Fecha"))
                Sql.From(New TFrom("Sucursal_OffLine", "A", True))

                Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

                If Sql.Open Then
                    ' _Eof is True exactly when the query returned no rows; with one matching row
                    ' it is False.
                    _Eof = (Sql.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    ' _MsgError is cleared on success so an earlier failure message does not
                    ' linger after a good read.
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "List")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "List")
                _MsgError = ex.Message
                Return False
            End Try

        End Function
#End Region

#Region "Metodos Personalizados"

        ''' <summary>
        ''' Marks branches as offline in bulk: every branch of pParam.Empresa whose id is not in
        ''' pParam.Sucursales gets a Sucursal_Offline row carrying pParam.Usuario. For example, with
        ''' branches 1 to 5 and Sucursales holding 1 and 2, rows for 3, 4 and 5 are inserted in one
        ''' INSERT from SELECT statement.
        ''' </summary>
        Public Function Sucursales_Offline_Insertar(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
            Try

                Dim Sql As New TInsert(_Transaccion.Conexion)

                ' This subquery produces the rows to insert; it runs inside the insert statement
                ' and is never opened on its own.
                Dim tmp As New TQuery(_Transaccion.Conexion)

                With tmp
                    .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                    .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                    ' The user id is a constant column named Usuario_Id, repeated on every
                    ' selected branch so the insert can map it like a real field.
                    .Selected(New TValue(pParam.Usuario, "Usuario_Id"))
                    .From(New TFrom("Sucursal", "A", True))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                    ' No_En excludes the listed branch ids, so the list names branches to leave
                    ' out, not branches to mark.
                    .Where(New TField("Suc_Id"), OperadoresFiltros.No_En, New TConjunto(pParam.Sucursales))
                End With

                With Sql
                    .Clear()
                    .Table = "Sucursal_Offline"
                    ' Each target column is filled from the subquery column of the same name under
                    ' alias A; OffLine_Fecha is not part of this insert.
                    .Into("Emp_Id", New TField("A", "Emp_Id"))
                    .Into("Suc_Id", New TField("A", "Suc_Id"))
                    .Into("Usuario_Id", New TField("A", "Usuario_Id"))
                    ' The subquery is wrapped as a derived table with alias A so the Into mappings
                    ' above can refer to its columns.
                    .From(New TFrom(tmp, "A"))
                    If Not .Execute Then
                        Save_Msg(Me, Sql.MSG_Error, "Insert")
                        _MsgError = Sql.MSG_Error
                        Return False
                    End If
                End With

                ' The log entry is written only after the insert succeeds, and its result becomes
                ' the result of this method, so a True return means both steps succeeded.
                Dim Bitacora As New TPVBitacoraOnLine(_Transaccion.Conexion)
                Return Bitacora.Insertar_SucursalesBitacoraOnline(pParam)


            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Insert")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes every Sucursal_OffLine row of pParam.Empresa whose Suc_id is not in
        ''' pParam.Sucursales. For example, with offline rows for branches 1, 3 and 5 and Sucursales
        ''' holding 1, the rows for 3 and 5 are deleted and the row for 1 stays.
        ''' </summary>
        Public Function Sucursales_Offline_Borrar(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
            Try
                Dim Sql As New TDelete(_Transaccion.Conexion)
                Sql.Table = "Sucursal_OffLine"

                Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                Sql.Where(New TField("Suc_id"), OperadoresFiltros.No_En, New TConjunto(pParam.Sucursales))

                ' As in the insert method, the log entry is made only after a successful delete
                ' and its result decides the return value.
                If Sql.Execute Then
                    Dim Bitacora As New TPVBitacoraOnLine(_Transaccion.Conexion)
                    Return Bitacora.Insertar_SucursalesBitacoraOnline(pParam)
                Else
                    Save_Msg(Me, Sql.MSG_Error, "Remove")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Remove")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Existence check for one company and branch pair: True only when a Sucursal_OffLine row
        ''' matches. It does not touch _Data, Col or _Eof, and on a plain miss it returns False
        ''' without setting _MsgError.
        ''' </summary>
        Public Function ConsultaSucursalOffline(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)

                Sql.Selected(New TField("A", "Emp_id"))
                Sql.Selected(New TField("A", "Suc_id"))
                Sql.Selected(New TField("A", "Usuario_id"))
                Sql.Selected(New TField("A", "OffLine_Fecha"))
                Sql.From(New TFrom("Sucursal_OffLine", "A", True))

                Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

                If Sql.Open Then
                    ' Any row count above zero counts as found; the selected columns are not read.
                    If Sql.RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, Sql.MSG_Error, "ConsultaSucursalOffline")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "ConsultaSucursalOffline")
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Lists the branches the user may see that do have a Sucursal_OffLine row, with their
        ''' company, three level, chain, branch type and zone names. Tables are listed in From and
        ''' tied together by equality conditions in Where, so a branch missing from any joined table
        ''' drops out of the result.
        ''' </summary>
        Public Function ObtenerSucursalesFueraLinea(Param As ParamFilter) As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)

                ' Campos Empresa
                Sql.Selected(New TField("A", "Emp_Id"))
                Sql.Selected(New TField("A", "Emp_Nombre"))

                ' Campos Nivel1
                Sql.Selected(New TField("B", "Nivel1_Id"))
                Sql.Selected(New TField("B", "Nivel1_Nombre"))

                ' Campos Nivel2
                Sql.Selected(New TField("C", "Nivel2_Id"))
                Sql.Selected(New TField("C", "Nivel2_Nombre"))

                ' Campos Nivel3
                Sql.Selected(New TField("D", "Nivel3_Id"))
                Sql.Selected(New TField("D", "Nivel3_Nombre"))

                ' Campos Sucursal
                Sql.Selected(New TField("E", "Suc_Id"))
                Sql.Selected(New TField("E", "Suc_Nombre"))
                Sql.Selected(New TField("E", "Suc_CEDI"))

                With Sql
                    ' Campos Cadena
                    .Selected(New TField("G", "Cadena_Id"))
                    .Selected(New TField("G", "Cadena_Nombre"))

                    ' Campos Tipo_Sucursal
                    .Selected(New TField("H", "TipoSucursal_Id"))
                    .Selected(New TField("H", "TipoSucursal_Nombre"))

                    ' Campos Zona
                    .Selected(New TField("I", "Zona_Id"))
                    .Selected(New TField("I", "Zona_Nombre"))

                    ' Campo Suc_Activo
                    .Selected(New TField("E", "Suc_Activo"))

                    ' Tabla Empresas
                    .From(New TFrom("Empresa", "A", True))
                    ' Tabla Nivle1
                    .From(New TFrom("Nivel1", "B", True))
                    ' Tabla Nivel2
                    .From(New TFrom("Nivel2", "C", True))
                    ' Tabla Nivel3
                    .From(New TFrom("Nivel3", "D", True))
                    ' Tabla Sucursal
                    .From(New TFrom("Sucursal", "E", True))
                    ' Tabla Sucursa_x_Usuario
                    .From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))
                    ' Tabla Cadena
                    .From(New TFrom("Cadena", "G", True))
                    ' Tabla Tipo_Sucursal
                    .From(New TFrom("Tipo_Sucursal", "H", True))
                    ' Tabla Zona
                    .From(New TFrom("Zona", "I", True))
                    ' Tabla Sucursal Offline
                    .From(New TFrom("Sucursal_Offline", "J", True))

                    ' Filtros Usuario
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                    ' Param.Id is matched against the user column of the branch assignment table
                    ' F, which limits the result to branches assigned to that user.
                    .Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                    ' Filtros Nivel1
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    ' Level rows with id 0 are excluded at each level, and the same applies to
                    ' branch id 0 further down.
                    .Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Nivel2
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
                    .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Nivel3
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
                    ' Each level is matched on the full chain of parent ids, so a Nivel3 row only
                    ' joins under its own Nivel1 and Nivel2 pair.
                    .Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
                    .Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Sucursal
                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    ' Each branch is placed under its Nivel3 by matching all three level ids, not
                    ' Nivel3_Id alone.
                    .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                    .Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
                    .Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
                    .Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

                    ' Filtros Sucirsal_X_Usuario
                    .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    ' Assignment rows are matched on company and branch, so a branch appears once
                    ' for each matching assignment of this user.
                    .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

                    ' Filtros Cadena
                    .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

                    ' Filtros Tipo Sucursal
                    .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))

                    ' Filtros Zona
                    .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))

                    ' Filtros Sucursal_Offline
                    .Where(New TField("J", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                    ' Matching J on company and branch keeps only branches that have an offline
                    ' row; this is the condition that separates this method from
                    ' ObtenerSucursalesEnLinea.
                    .Where(New TField("J", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_id"))

                    ' Filtro Sucursal Activo
                    If Not Param.Activo Then
                        .Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(True))
                    End If


                    ' Ordenamiento
                    .OrdenBy(New TField("A", "Emp_Nombre"))
                    .OrdenBy(New TField("B", "Nivel1_Nombre"))
                    .OrdenBy(New TField("C", "Nivel2_Nombre"))
                    .OrdenBy(New TField("D", "Nivel3_Nombre"))
                    .OrdenBy(New TField("E", "Suc_Nombre"))


                End With


                ' A query that finds no rows still returns True with _Eof set; Col is reset
                ' because the result holds many rows, not one record.
                If Sql.Open Then
                    _Eof = (Sql.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "ObtenerSucursalesXNivel")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                ' In the Catch the log label is the exception Source rather than a fixed method
                ' name.
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Same branch list as ObtenerSucursalesFueraLinea, with the same joins, user, level and
        ''' active filters and order, but keeping only branches without a Sucursal_Offline row for
        ''' the company. For one set of parameters the two methods therefore split the user's
        ''' branches between them.
        ''' </summary>
        Public Function ObtenerSucursalesEnLinea(Param As ParamFilter) As Boolean
            Try
                Dim Sql As New TQuery(_Transaccion.Conexion)

                ' Campos Empresa
                Sql.Selected(New TField("A", "Emp_Id"))
                Sql.Selected(New TField("A", "Emp_Nombre"))

                ' Campos Nivel1
                Sql.Selected(New TField("B", "Nivel1_Id"))
                Sql.Selected(New TField("B", "Nivel1_Nombre"))

                ' Campos Nivel2
                Sql.Selected(New TField("C", "Nivel2_Id"))
                Sql.Selected(New TField("C", "Nivel2_Nombre"))

                ' Campos Nivel3
                Sql.Selected(New TField("D", "Nivel3_Id"))
                Sql.Selected(New TField("D", "Nivel3_Nombre"))

                ' Campos Sucursal
                Sql.Selected(New TField("E", "Suc_Id"))
                Sql.Selected(New TField("E", "Suc_Nombre"))
                Sql.Selected(New TField("E", "Suc_CEDI"))

                With Sql
                    ' Campos Cadena
                    .Selected(New TField("G", "Cadena_Id"))
                    .Selected(New TField("G", "Cadena_Nombre"))

                    ' Campos Tipo_Sucursal
                    .Selected(New TField("H", "TipoSucursal_Id"))
                    .Selected(New TField("H", "TipoSucursal_Nombre"))

                    ' Campos Zona
                    .Selected(New TField("I", "Zona_Id"))
                    .Selected(New TField("I", "Zona_Nombre"))

                    ' Campo Suc_Activo
                    .Selected(New TField("E", "Suc_Activo"))

                    ' Tabla Empresas
                    .From(New TFrom("Empresa", "A", True))
                    ' Tabla Nivle1
                    .From(New TFrom("Nivel1", "B", True))
                    ' Tabla Nivel2
                    .From(New TFrom("Nivel2", "C", True))
                    ' Tabla Nivel3
                    .From(New TFrom("Nivel3", "D", True))
                    ' Tabla Sucursal
                    .From(New TFrom("Sucursal", "E", True))
                    ' Tabla Sucursa_x_Usuario
                    .From(New TFrom("Seg_Sucursal_x_Usuario", "F", True))
                    ' Tabla Cadena
                    .From(New TFrom("Cadena", "G", True))
                    ' Tabla Tipo_Sucursal
                    .From(New TFrom("Tipo_Sucursal", "H", True))
                    ' Tabla Zona
                    .From(New TFrom("Zona", "I", True))

                    ' Filtros Usuario
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                    ' Param.Id restricts the result to branches assigned to this user through
                    ' table F.
                    .Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                    ' Filtros Nivel1
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Nivel2
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
                    .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Nivel3
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
                    .Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
                    .Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))

                    ' Filtros Sucursal
                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    ' Branch id 0 is excluded, as in the offline listing.
                    .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
                    .Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
                    .Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
                    .Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

                    ' Filtros Sucirsal_X_Usuario
                    .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

                    ' Filtros Cadena
                    .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("G", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

                    ' Filtros Tipo Sucursal
                    .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("H", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("E", "TipoSucursal_Id"))

                    ' Filtros Zona
                    .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("I", "Zona_Id"), OperadoresFiltros.Igual, New TField("E", "Zona_Id"))

                    ' Filtro Sucursal Activo
                    If Not Param.Activo Then
                        .Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(True))
                    End If

                    ' Filtro Sucursales en Cache
                    .Where(New TField("E", "Suc_Id"), OperadoresFiltros.No_En, New TField("select Suc_id from Sucursal_Offline where Emp_Id = " & Param.Empresa))

                    ' Ordenamiento
                    .OrdenBy(New TField("A", "Emp_Nombre"))
                    .OrdenBy(New TField("B", "Nivel1_Nombre"))
                    .OrdenBy(New TField("C", "Nivel2_Nombre"))
                    .OrdenBy(New TField("D", "Nivel3_Nombre"))
                    .OrdenBy(New TField("E", "Suc_Nombre"))


                End With


                ' As in the offline listing, an empty result still returns True and is reported
                ' through _Eof.
                If Sql.Open Then
                    _Eof = (Sql.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Sql.MSG_Error, "ObtenerSucursalesXNivel")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

#End Region

#Region " --> valores por defecto para el ingreso de de datos ..."

        ''' <summary>
        ''' Copies row 0 of table 0 of _Data into Col; callers must make sure that row exists, as
        ''' ListKey does through its row count check. OffLine_Fecha is read into Col.Fecha.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            ' Col is reset before filling so any field not copied below holds its initial value
            ' rather than data from an earlier record.
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Emp_id = .Item("Emp_id")
                _Cols.Suc_id = .Item("Suc_id")
                _Cols.Usuario_id = .Item("Usuario_id")
                _Cols.Fecha = .Item("OffLine_Fecha")
            End With
        End Sub

        ''' <summary>
        ''' Computes the next branch id for Col.Emp_id as the highest Suc_id stored for that company
        ''' plus one. For example, if the company has rows with Suc_id 3 and 7 the result is 8;
        ''' Insert uses this value instead of Col.Suc_id.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TMax(New TField("A", "suc_Id"), "Maximo"))
            Sql.From(New TFrom("Sucursal_OffLine", "A", True))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            If Sql.Open Then
                ' MAX over no rows yields a single row with a null value, so a company with no
                ' offline rows gets 1 as its first id.
                If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return Sql.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' A failed lookup throws instead of returning a value, so the caller's Try block,
                ' here Insert's, handles the message.
                Throw New Exception(Sql.MSG_Error)
            End If
        End Function

#End Region

    End Class
End Namespace
