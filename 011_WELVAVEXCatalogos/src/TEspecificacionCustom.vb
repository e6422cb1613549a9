' Keeps the custom values of an article specification in table Articulo_Espec_Custom, each row
' keyed by company, specification and a custom number, and offers insert, update, delete and
' queries on them through the TManagerTable base. The current record lives in _Cols: Insert,
' Modify, Remove and ListKey read their key from it, and ListKey writes a found row back into it
' through Record_Load. List fills the shared _Data set, while Lista returns the same filtered rows
' as typed records. The public operations run on the connection of _Transaccion and report failure
' by returning False or Nothing; caught errors also go to _MsgError and Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TEspecificacionCustom
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. It supplies the key and values for writes and key lookups, and it receives
    ''' the row loaded by ListKey. The Col property lets callers read or replace it.
    ''' </summary>
    Private _Cols As TRegEspecificacionCustom
    Private Const _Tipo_Multiple As String = "Multiple"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEspecificacionCustom
    End Sub

    Public Property Col() As TRegEspecificacionCustom
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEspecificacionCustom)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The number is taken before the statement is built and is stored in _Cols, so after a
            ' successful insert the caller can read the new Id from Col. GetNext_Identity counts
            ' within _Cols.Emp_Id and _Cols.Espec_Id, so both must be set first. If its query
            ' fails it throws, and the Catch below turns that into False with the message in
            ' _MsgError.
            _Cols.Especif_Custom_Id = GetNext_Identity()

            Dim mInsert As New TInsert(_Transaccion.Conexion)
            With mInsert
                .Table = "Articulo_Espec_Custom"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Espec_Id", New TValue(_Cols.Espec_Id))
                .Into("Espec_Custom_Id", New TValue(_Cols.Especif_Custom_Id))
                .Into("Espec_Custom_Nombre", New TValue(_Cols.Especif_Custom_Nombre))
                ' The update timestamp comes from the local clock at call time, not from the
                ' database.
                .Into("Espec_Custom_Fec_Actualizacion", New TValue(Now))
            End With

            If mInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, mInsert.MSG_Error, "Insert")
                _MsgError = mInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim mUpdate As New TUpdate(_Transaccion.Conexion)
            With mUpdate
                .Table = "Articulo_Espec_Custom"

                ' Only the name and the timestamp change. The three key columns select the row, so
                ' a record's key cannot be changed through this method.
                .SetValue("Espec_Custom_Nombre", New TValue(_Cols.Especif_Custom_Nombre))
                .SetValue("Espec_Custom_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Espec_Id"), , New TValue(_Cols.Espec_Id))
                .Where(New TField("Espec_Custom_Id"), , New TValue(_Cols.Especif_Custom_Id))
            End With

            If mUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, mUpdate.MSG_Error, "Modify")
                _MsgError = mUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            With mDelete
                .Table = "Articulo_Espec_Custom"
                ' The delete matches on all three key columns of _Cols.
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Espec_Id"), , New TValue(_Cols.Espec_Id))
                .Where(New TField("Espec_Custom_Id"), , New TValue(_Cols.Especif_Custom_Id))
            End With

            If mDelete.Execute() Then
                Return True
            Else
                Save_Msg(Me, mDelete.MSG_Error, "Remove")
                _MsgError = mDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)
            With mQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Espec_Id"))
                .Selected(New TField("A", "Espec_Custom_Id"))
                .Selected(New TField("A", "Espec_Custom_Nombre"))


                .From(New TFrom("Articulo_Espec_Custom", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Espec_Id"), , New TValue(_Cols.Espec_Id))
                .Where(New TField("A", "Espec_Custom_Id"), , New TValue(_Cols.Especif_Custom_Id))

                ' ListKey treats a missing row as a failure, unlike List, which succeeds on an
                ' empty result.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Record_Load reads Tables(0).Rows(0) using the unaliased column names
                        ' selected above, so this table must be the first in _Data.
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' _Eof is set and _Cols is reset, so it no longer holds the key that was
                        ' searched for.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)
            Dim NameClass As String = "Vacio"

            With mQuery
                .Clear()
                .Selected(New TField("A", "Espec_Custom_Id", "Id"))
                .Selected(New TField("A", "Espec_Custom_Nombre", "Nombre"))
                .From(New TFrom("Articulo_Espec_Custom", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                ' An Especificacion of 0 means no specification filter, so the custom values of
                ' every specification in the company are listed.
                If Not Param.Especificacion = 0 Then
                    .Where(New TField("A", "Espec_Id"), , New TValue(Param.Especificacion))
                End If

                ' TipoFiltro adds at most one more filter: a Parecido match on the name or an
                ' exact Id. Any other value lists everything the earlier filters allow.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("Espec_Custom_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("Espec_Custom_Id"), , New TValue(Param.Id))
                End If

                If .Open Then
                    ' An empty result still returns True, and callers tell it apart through _Eof.
                    ' _Cols is reset because a list has no current record.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _Data.DataSetName = NameClass
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns typed records instead of filling _Data, and it
    ''' leaves _Eof and _Cols untouched. Only the Id and the name are set on each record, so Emp_Id
    ''' and Espec_Id keep their defaults. No rows gives an empty list. A query that fails to open
    ''' gives Nothing without setting _MsgError, and an exception gives Nothing with the message
    ''' stored.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegEspecificacionCustom)
        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)
            Dim mLista As New List(Of TRegEspecificacionCustom)
            Dim NameClass As String = "Vacio"

            With mQuery
                .Clear()
                .Selected(New TField("A", "Espec_Custom_Id", "Id"))
                .Selected(New TField("A", "Espec_Custom_Nombre", "Nombre"))
                .From(New TFrom("Articulo_Espec_Custom", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                If Not Param.Especificacion = 0 Then
                    .Where(New TField("A", "Espec_Id"), , New TValue(Param.Especificacion))
                End If

                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("Espec_Custom_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = (TParam.Id) Then
                    .Where(New TField("Espec_Custom_Id"), , New TValue(Param.Id))
                End If

                If .Open Then
                    If .RowCount > 0 Then
                        ' Each row's Id and Nombre aliases map to Especif_Custom_Id and
                        ' Especif_Custom_Nombre. The late-bound A(...) lookups depend on those
                        ' aliases from the Selected calls above.
                        mLista = (From A As Object In .Data.Rows _
                                    Select New TRegEspecificacionCustom With {.Especif_Custom_Id = A("Id"), .Especif_Custom_Nombre = A("Nombre")}).ToList
                    End If
                Else
                    mLista = Nothing
                End If
            End With

            Lista = mLista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets _Cols and then copies the first row of the first table into it. It expects the
    ''' columns selected by ListKey. A null name becomes an empty string, while the key columns are
    ''' copied without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Espec_Id = .Item("Espec_Id")
            _Cols.Especif_Custom_Id = .Item("Espec_Custom_Id")
            _Cols.Especif_Custom_Nombre = IIf(Not IsDBNull(.Item("Espec_Custom_Nombre")), .Item("Espec_Custom_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Numbers are counted separately for each company and specification pair. If the query does
    ''' not open, an exception is thrown with the query error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim mQuery As New TQuery(_Transaccion.Conexion)
        With mQuery
            ' Example: if the highest number for this company and specification is 7, the next one
            ' is 8. With no rows, MAX yields NULL and numbering starts at 1.
            .Selected(New TMax(New TField("A", "Espec_Custom_Id"), "Maximo"))
            .From(New TFrom("Articulo_Espec_Custom", "A", True))
            .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Espec_Id"), , New TValue(_Cols.Espec_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
End Class
