' Maps the Taller table, keyed by company (Emp_Id) and workshop (Taller_Id), to one record object
' held in _Cols. Callers fill Col, then call Insert, Modify or Remove, which send its values as
' SQL through the inherited transaction's connection. ListKey loads one row back into Col through
' Record_Load. List and Lista_Para_Busqueda_X_Sucursal instead place a result table in the
' inherited data set and leave Col reinitialized. Each method returns False on failure and leaves
' the text in _MsgError after logging it with Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas.TParam
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TTaller
    Inherits TManagerTable

#Region "Table"

    ''' <summary>
    ''' Holds the current record. Every write and key lookup reads its key fields, and ListKey, List
    ''' and the branch search overwrite it.
    ''' </summary>
    Dim _Cols As TRegTaller = New TRegTaller
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Exposes the shared record. The setter replaces the object, so later calls read the new one
    ''' and no longer the old one.
    ''' </summary>
    Public Property Col() As TRegTaller
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTaller)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserta un registro en la tabla
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Inserta un registro en la tabla</remarks>
    Public Overrides Function Insert() As Boolean
        Try

            Dim qryInsert As TInsert = New TInsert(_Transaccion.Conexion)
            ' Emp_Id must already be set, because the next number is counted within that company.
            ' Any Taller_Id the caller set is replaced. If the number query cannot be opened, the
            ' exception lands in the Catch below and Insert returns False.
            _Cols.Taller_Id = GetNext_Identity()
            With qryInsert
                .Table = "Taller"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Taller_Id", New TValue(_Cols.Taller_Id))
                .Into("Taller_Nombre", New TValue(_Cols.Nombre))
                .Into("Taller_Encargado", New TValue(_Cols.Encargado))
                ' The update date always comes from the clock at insert time, not from
                ' _Cols.Fec_Actualizacion.
                .Into("Taller_Fec_Actualizacion", New TValue(Now))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un registro n la table
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Modifica un registro n la table</remarks>
    Public Overrides Function Modify() As Boolean
        Try
            Dim qryUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
            With qryUpdate
                .Table = "Taller"
                ' Only the name, the person in charge and the date are written. Emp_Id and
                ' Taller_Id serve only to select the row, so a record cannot be moved to another
                ' key here.
                .SetValue("Taller_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Taller_Encargado", New TValue(_Cols.Encargado))
                .SetValue("Taller_Fec_Actualizacion", New TValue(Now))
                ' Both key conditions are needed. Filtering on Taller_Id alone would touch the
                ' same number in every company, since numbers restart per company.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un registro en la table
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Elimina un registro en la table</remarks>
    Public Overrides Function Remove() As Boolean
        Try
            Dim qryDelete As TDelete = New TDelete(_Transaccion.Conexion)
            With qryDelete
                .Table = "Taller"
                ' Deletes by the full key, so _Cols must hold the row's Emp_Id and Taller_Id, for
                ' example as loaded by ListKey.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extrae un registro de la table
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Extrae un registro de la table</remarks>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim qrySelect As TQuery = New TQuery(_Transaccion.Conexion)

            With qrySelect

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Taller_Id"))
                .Selected(New TField("A", "Taller_Nombre"))
                .Selected(New TField("A", "Taller_Encargado"))
                .Selected(New TField("A", "Taller_Fec_Actualizacion"))
                ' Reads the columns under their real names, which Record_Load depends on.
                .From(New TFrom("Taller", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))

                If .Open Then
                    ' Zero rows counts as failure here, unlike List, which returns True on an
                    ' empty result.
                    If .RowCount > 0 Then
                        _Eof = False
                        ' The previous contents are cleared before the new table is added, so
                        ' table 0 is this result when Record_Load reads it.
                        Clear()
                        _Data.Tables.Add(.Data)

                        Record_Load()

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' After a miss the record is reinitialized, so the key the caller searched
                        ' with is not kept in Col.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lista varios registro de la table
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Lista varios registro de la table</remarks>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim qrySelect As TQuery = New TQuery(_Transaccion.Conexion)
            With qrySelect
                ' The columns come back under the aliases Id, Nombre and Encargado, with no Emp_Id
                ' or date. Record_Load cannot be used on this result.
                .Selected(New TField("A", "Taller_Id", "Id"))
                .Selected(New TField("A", "Taller_Nombre", "Nombre"))
                .Selected(New TField("A", "Taller_Encargado", "Encargado"))

                .From(New TFrom("Taller", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' A TipoFiltro of Id gives an exact match and Nombre gives a Parecido match. Any
                ' other value adds no condition, so every workshop of Param.Empresa is listed.
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Taller_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If


                If .Open Then
                    ' An empty result still returns True. Callers must test _Eof to tell that no
                    ' rows came back.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' List fills the data table and not Col, so the record is reinitialized to
                    ' avoid leaving values from an earlier lookup.
                    _Cols.Initialize()

                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the workshops whose Sucursal_Base parameter equals the given branch. It returns only
    ''' Id and Nombre, with the same True-on-empty and _Eof rules as List.
    ''' </summary>
    Public Function Lista_Para_Busqueda_X_Sucursal(ByVal Param As ParamFilter) As Boolean

        Try
            Dim qrySelect As TQuery = New TQuery(_Transaccion.Conexion)
            With qrySelect
                .Selected(New TField("A", "Taller_Id", "Id"))
                .Selected(New TField("B", "Taller_Nombre", "Nombre"))

                ' The two tables are joined through the Where conditions below, which match Emp_Id
                ' and Taller_Id between them.
                .From(New TFrom("Taller_Parametros", "A", True))
                .From(New TFrom("Taller", "B", True))


                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                .Where(New TField("A", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Sucursal_Base"))
                ' The parameter value is compared as text, so branch 3 matches a Parametro_Valor
                ' of "3".
                .Where(New TField("A", "Parametro_Valor"), OperadoresFiltros.Igual, New TValue(Param.Sucursal.ToString))


                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Taller_Id"), OperadoresFiltros.Igual, New TField("A", "Taller_Id"))


                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()

                    Return True
                Else
                    ' Failures here are logged under the tag "List", the same tag that List uses.
                    Call Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Carga la información de la consulta al objeto
    ''' </summary>
    ''' <remarks>Carga la información de la consulta al objeto</remarks>
    Protected Overrides Sub Record_Load()


        ' Reinitializes first, so no field from an earlier record is left over.
        _Cols.Initialize()

        ' Requires at least one row in table 0 carrying the real Taller column names. ListKey
        ' ensures this by checking RowCount > 0 and adding its result after Clear.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Taller_Id = .Item("Taller_Id")
            _Cols.Nombre = .Item("Taller_Nombre")
            _Cols.Encargado = .Item("Taller_Encargado")
            _Cols.Fec_Actualizacion = .Item("Taller_Fec_Actualizacion")
        End With

    End Sub

    ''' <summary>
    ''' Retorna el ID único siguiente para una table
    ''' </summary>
    ''' <returns>Long</returns>
    ''' <remarks>Retorna el ID único siguiente para una table</remarks>
    Protected Overrides Function GetNext_Identity() As Long

        Dim qrySelect As TQuery = New TQuery(_Transaccion.Conexion)

        With qrySelect
            ' MAX is taken over one company only. For example, ids 1, 2 and 7 give 8, whatever
            ' other companies hold.
            .Selected(New TMax(New TField("A", "Taller_Id"), "Maximo"))
            .From(New TFrom("Taller", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                ' MAX over no rows yields NULL, so a company's first workshop gets id 1.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' When the query cannot be opened, its error is raised so that the insert fails.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

#End Region

End Class
