' Reads and writes rows of the Inv_Impresor_PickinList table, keyed by company, branch and printer
' id, using the record held in Col as both the source of key and values and the target of
' single-row reads. Every command is built on the inherited transaction's connection, so callers
' set Col's keys first and then call Insert, Modify, Remove, ListKey or List. List leaves its
' result table in the inherited data set, and Salvar_Impresor_PickinList then deletes by the
' current key and reinserts each row of that table. Errors are logged through Save_Msg, copied
' into _MsgError and reported as False or Nothing, except in GetNext_Identity, which throws.
Imports WELVAVEX.MENSAJES.Metodos

Public Class TImpresor_PickinList
    Inherits AccesoTablas.TManagerTable
    ''' <summary>
    ''' Shared by all commands: Emp_Id, Suc_Id and Impresor_Id form the WHERE key for Modify, Remove
    ''' and ListKey, and ListKey, List and Record_Load reset or refill it.
    ''' </summary>
    Dim _Cols As AccesoTablas.TRegImpresor_PickinList = New AccesoTablas.TRegImpresor_PickinList

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting this replaces the record instance that every later command reads its keys and values
    ''' from.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegImpresor_PickinList
        Get
            Return (_Cols)
        End Get
        Set(ByVal Value As AccesoTablas.TRegImpresor_PickinList)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Emp_Id, Suc_Id, Impresor_Id and Nombre come from Col, but the update date is always the
    ''' current time, not Col.Fec_Actualizacion.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim cmd As AccesoDatos.TInsert

        Try
            cmd = New AccesoDatos.TInsert(_Transaccion.Conexion)

            With cmd
                .Table = "Inv_Impresor_PickinList"
                .Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New AccesoDatos.TValue(_Cols.Suc_Id))
                .Into("Impresor_Id", New AccesoDatos.TValue(_Cols.Impresor_Id))
                .Into("Impresor_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                ' Now is taken at the moment this command is built, so each row inserted in a loop
                ' gets its own timestamp.
                .Into("Impresor_Fec_Actualizacion", New AccesoDatos.TValue(Now))
                If .Execute Then
                    Return (True)
                Else
                    Save_Msg(Me, cmd.MSG_Error, "Insert")
                    _MsgError = cmd.MSG_Error
                    Return (False)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Only the name and date columns change; the three key columns select the row and are never
    ''' rewritten, so changing a key needs Remove plus Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim cmd As AccesoDatos.TUpdate

        Try

            cmd = New AccesoDatos.TUpdate(_Transaccion.Conexion)

            With cmd
                .Table = "Inv_Impresor_PickinList"
                .SetValue("Impresor_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                ' Unlike Insert, the date here is whatever Col holds, so a caller that wants a
                ' fresh date must set Fec_Actualizacion itself.
                .SetValue("Impresor_Fec_Actualizacion", New AccesoDatos.TValue(_Cols.Fec_Actualizacion))

                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                .Where(New AccesoDatos.TField("Impresor_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Impresor_Id))

                If .Execute Then
                    Return (True)
                Else
                    Save_Msg(Me, cmd.MSG_Error, "Update")
                    _MsgError = cmd.MSG_Error
                    Return (False)
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Deletes only rows matching all three key values currently in Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim cmd As AccesoDatos.TDelete

        Try

            cmd = New AccesoDatos.TDelete(_Transaccion.Conexion)
            With cmd
                .Table = "Inv_Impresor_PickinList"
                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                .Where(New AccesoDatos.TField("Impresor_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Impresor_Id))

                If .Execute Then
                    Return (True)
                Else
                    Save_Msg(Me, cmd.MSG_Error, "Remove")
                    _MsgError = cmd.MSG_Error
                    Return (False)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by the full key and, when found, copies it into Col through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim cmd As AccesoDatos.TQuery

        Try

            cmd = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With cmd
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Id"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Nombre"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Fec_Actualizacion"))

                .From(New AccesoDatos.TFrom("Inv_Impresor_PickinList", "A", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                .Where(New AccesoDatos.TField("A", "Impresor_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Impresor_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added, because Record_Load reads
                        ' Tables(0) and must see this query's result.
                        Clear()
                        _Data.Tables.Add(cmd.Data)
                        Call Record_Load()
                        Return (True)
                    Else
                        ' An empty result is reported as False with _Eof set, and Col is
                        ' reinitialized, so the caller cannot mistake stale values for a hit.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return (False)
                    End If
                Else
                    Save_Msg(Me, cmd.MSG_Error, "ListKey")
                    _MsgError = cmd.MSG_Error
                    Return (False)
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Lists every printer of one company and branch; unlike ListKey, it returns True even when no
    ''' rows match, and _Eof tells the two cases apart.
    ''' </summary>
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Dim cmd As AccesoDatos.TQuery

        Try

            cmd = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With cmd
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("A", "Suc_Id"))
                ' Aliased as Id and Nombre; Lista and Salvar_Impresor_PickinList read the rows by
                ' these aliases, so they only fit this result shape.
                .Selected(New AccesoDatos.TField("A", "Impresor_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Nombre", "Nombre"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Fec_Actualizacion"))


                .From(New AccesoDatos.TFrom("Inv_Impresor_PickinList", "A", True))


                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Sucursal))

                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(cmd.Data)
                    _MsgError = ""
                    ' Col is reset rather than loaded, so no single row is current after a
                    ' listing.
                    _Cols.Initialize()
                    Return (True)
                Else
                    Save_Msg(Me, cmd.MSG_Error, "List")
                    _MsgError = cmd.MSG_Error
                    Return (False)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns the rows as new record objects instead of keeping
    ''' them in the data set; failures yield Nothing, while no matches yield an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegImpresor_PickinList)
        Dim cmd As AccesoDatos.TQuery
        Dim Lst As New List(Of AccesoTablas.TRegImpresor_PickinList)

        Try

            cmd = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With cmd
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Nombre", "Nombre"))
                .Selected(New AccesoDatos.TField("A", "Impresor_Fec_Actualizacion"))


                .From(New AccesoDatos.TFrom("Inv_Impresor_PickinList", "A", True))


                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual,
                       New AccesoDatos.TValue(Param.Sucursal))


                If .Open Then
                    ' Rows are cast to Object and indexed late-bound by column name, with each
                    ' value converted implicitly to the matching record property.
                    Lst = (From A In cmd.Data.Rows.Cast(Of Object)()
                           Select New AccesoTablas.TRegImpresor_PickinList With {.Emp_Id = A("Emp_Id"),
                               .Suc_Id = A("Suc_Id"),
                               .Impresor_Id = A("Id"),
                               .Nombre = A("Nombre"),
                               .Fec_Actualizacion = A("Impresor_Fec_Actualizacion")}).ToList


                Else
                    ' Throwing sends a failed Open to the shared catch, so both failure kinds log
                    ' and return Nothing the same way.
                    Throw New Exception(cmd.MSG_Error)
                End If
                Return (Lst)
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Expects Tables(0) to hold a List-shaped result; it deletes the row matching Col's key, then
    ''' inserts one row per listed entry under Col's Emp_Id and Suc_Id.
    ''' </summary>
    Public Function Salvar_Impresor_PickinList() As Boolean
        Dim reg As System.Data.DataRow

        Try
            ' When Remove fails, nothing is inserted and the function ends with its default False
            ' value.
            If Remove() Then

                ' Each pass overwrites Col's id and name, so after the loop Col holds the last
                ' row's values; an empty table inserts nothing and still returns True.
                For Each reg In _Data.Tables(0).Rows
                    _Cols.Impresor_Id = reg("Id")
                    _Cols.Nombre = reg("Nombre")
                    ' Stopping on the first failed insert leaves the rows already inserted in
                    ' place; they are not undone here.
                    If Not (Insert()) Then Return (False)
                Next

                Return (True)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id and Suc_Id must already be set in Col, because GetNext_Identity computes the new id
    ''' within that company and branch.
    ''' </summary>
    Public Function Salvar_Impresor_PickinList_Registro(ByVal pNombre As String) As Boolean
        Try

            ' An exception thrown by GetNext_Identity when its query fails is caught below and
            ' reported as False.
            _Cols.Impresor_Id = GetNext_Identity()

            _Cols.Nombre = pNombre

            If Not (Insert()) Then Return (False)

            Return (True)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Loads only the first row, using unaliased column names, so it fits ListKey's result but not
    ''' List's Id and Nombre aliases.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim dtRow As System.Data.DataRow

        _Cols.Initialize()
        dtRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = dtRow("Emp_Id")
        _Cols.Suc_Id = dtRow("Suc_Id")
        _Cols.Impresor_Id = dtRow("Impresor_Id")
        _Cols.Nombre = dtRow("Impresor_Nombre")
        _Cols.Fec_Actualizacion = dtRow("Impresor_Fec_Actualizacion")

        dtRow = Nothing
    End Sub

    ''' <summary>
    ''' Next id is one more than the highest id for Col's company and branch: ids 1, 2 and 5 give 6.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim cmd As AccesoDatos.TQuery
        Dim result As Long

        cmd = New AccesoDatos.TQuery(_Transaccion.Conexion)

        With cmd
            .Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Impresor_Id"), "Maximo"))
            .From(New AccesoDatos.TFrom("Inv_Impresor_PickinList", "A", True))
            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual,
                   New AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual,
                   New AccesoDatos.TValue(_Cols.Suc_Id))

            If .Open Then
                ' MAX over no rows still returns one row holding NULL, so an empty company and
                ' branch starts at 1.
                If IsDBNull(cmd.Data.Rows(0)("Maximo")) Then
                    result = 1
                Else
                    ' The value read from the row is converted implicitly, and 1 is added to it.
                    result = cmd.Data.Rows(0)("Maximo") + 1
                End If
            Else
                ' A failed query raises its error to the caller.
                Throw New Exception(cmd.MSG_Error)
            End If
            Return (result)
        End With
    End Function

End Class
