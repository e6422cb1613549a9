' Maps rows of the Tipo_Documento table, keyed by Emp_Id plus Tipo_Id, to and from one
' TRegTipoDocumento record held in _Cols, and builds each insert, update, delete and select
' through the query builder types on _Transaccion.Conexion. Callers fill Col before Insert,
' Modify, Remove or ListKey. ListKey copies the matching row back into Col through Record_Load.
' List leaves Id and Nombre rows in _Data, while Lista returns them as new records. Statement
' errors and exceptions in these methods are caught, stored in _MsgError and reported as False or
' Nothing; GetNext_Identity instead throws.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TTipoDocumento
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Insert, Modify, Remove, ListKey and GetNext_Identity read their keys and
    ''' values from it, and Record_Load and Initialize rewrite it in place.
    ''' </summary>
    Private _Cols As New TRegTipoDocumento
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The getter returns the held instance itself, so values a caller sets through Col are what
    ''' the next Insert, Modify, Remove or ListKey uses; the setter swaps in another instance, which
    ''' later loads then overwrite.
    ''' </summary>
    Public Property Col() As TRegTipoDocumento
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoDocumento)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim mySql As New TInsert(_Transaccion.Conexion)
            mySql.Table = "Tipo_Documento"
            ' The id is chosen per company and stored in _Cols before the columns are added, so
            ' the caller can read the new key after a successful insert. If the company's highest
            ' Tipo_Id is 7, the new row gets 8. A failing id query throws, and the Catch below
            ' turns that into False.
            _Cols.Tipo_Id = GetNext_Identity()
            mySql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mySql.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            mySql.Into("Tipo_Nombre", New TValue(_Cols.Nombre))
            mySql.Into("Tipo_Nota", New TValue(_Cols.Nota))
            mySql.Into("Tipo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
            mySql.Into("Tipo_Default", New TValue(_Cols.TipoDefault))
            mySql.Into("Tipo_Permiso", New TValue(_Cols.Permiso))
            ' The update time comes from the local clock, not from the record.
            mySql.Into("Tipo_Fec_Actualizacion", New TValue(Now))
            If mySql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, mySql.MSG_Error, "Insert")
                _MsgError = mySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim mySql As New TUpdate(_Transaccion.Conexion)
            mySql.Table = "Tipo_Documento"
            ' Only the descriptive columns and the timestamp are set; Emp_Id and Tipo_Id appear
            ' only in the Where clauses, so the key in _Cols picks the row and is never changed.
            mySql.SetValue("Tipo_Nombre", New TValue(_Cols.Nombre))
            mySql.SetValue("Tipo_Nota", New TValue(_Cols.Nota))
            mySql.SetValue("Tipo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
            mySql.SetValue("Tipo_Default", New TValue(_Cols.TipoDefault))
            mySql.SetValue("Tipo_Permiso", New TValue(_Cols.Permiso))
            mySql.SetValue("Tipo_Fec_Actualizacion", New TValue(Now))
            mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mySql.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            If mySql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, mySql.MSG_Error, "Modify")
                _MsgError = mySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim mySql As New TDelete(_Transaccion.Conexion)
            mySql.Table = "Tipo_Documento"
            ' Both key parts are filtered, so the delete is limited to one document type of one
            ' company.
            mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mySql.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            If mySql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, mySql.MSG_Error, "Remove")
                _MsgError = mySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim mySql As New TQuery(_Transaccion.Conexion)
            mySql.Selected(New TField("A", "Emp_Id"))
            mySql.Selected(New TField("A", "Tipo_Id"))
            mySql.Selected(New TField("A", "Tipo_Nombre"))
            mySql.Selected(New TField("A", "Tipo_Nota"))
            mySql.Selected(New TField("A", "Tipo_Cliente_Frecuente"))
            mySql.Selected(New TField("A", "Tipo_Default"))
            mySql.Selected(New TField("A", "Tipo_Permiso"))
            mySql.From(New TFrom("Tipo_Documento", "A", True))
            mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mySql.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
            ' A failed open and an empty result are told apart: only the open failure goes to
            ' Save_Msg.
            If mySql.Open Then
                If mySql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the fresh result has to be the first table
                    ' in _Data.
                    Clear()
                    _Data.Tables.Add(mySql.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no matching row, Col is reset and False is returned with _Eof set, so
                    ' callers can tell "not found" from a query error by checking _Eof.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, mySql.MSG_Error, "ListKey")
                _MsgError = mySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim mySql As New TQuery(_Transaccion.Conexion)
            ' Only the key and name are returned, renamed Id and Nombre; code reading _Data after
            ' List must use these names.
            mySql.Selected(New TField("A", "Tipo_Id", "Id"))
            mySql.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            mySql.From(New TFrom("Tipo_Documento", "A", True))
            ' The company filter is always applied. TipoFiltro adds an exact Tipo_Id match for
            ' TParam.Id or a Parecido match on the name for TParam.Nombre; any other value lists
            ' every type of the company, ordered by name.
            mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then

                mySql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then

                mySql.Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            End If
            mySql.OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)
            If mySql.Open Then
                ' An empty result still returns True; only _Eof shows that no rows came back.
                _Eof = (mySql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(mySql.Data)
                _MsgError = ""
                ' Col is reset because the listed rows are not loaded into it; a later Modify or
                ' Remove needs its key set again.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, mySql.MSG_Error, "List")
                _MsgError = mySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs the same query as List but leaves _Data, _Eof and Col untouched, returning records that
    ''' carry only Tipo_Id and Nombre.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegTipoDocumento)
        Try
            Dim myList As New List(Of TRegTipoDocumento)
            Dim mySql As New TQuery(_Transaccion.Conexion)
            mySql.Selected(New TField("A", "Tipo_Id", "Id"))
            mySql.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            mySql.From(New TFrom("Tipo_Documento", "A", True))
            mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then

                mySql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then

                mySql.Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            End If
            mySql.OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)
            If mySql.Open Then
                myList = (From A In mySql.Data.Rows
                          Select New TRegTipoDocumento With {.Tipo_Id = A("Id"), .Nombre = A("Nombre")}).ToList
            Else
                ' Throwing sends a failed open to the Catch, so a failure returns Nothing while an
                ' empty result returns an empty list.
                Throw New Exception(mySql.MSG_Error)
            End If
            Return myList
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills Col from the first row of the first table in _Data. Emp_Id and Tipo_Id are copied as
    ''' they are; a null name or note becomes an empty string, and a null flag becomes False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Tipo_Nombre")), .Item("Tipo_Nombre"), "")
            _Cols.Nota = IIf(Not IsDBNull(.Item("Tipo_Nota")), .Item("Tipo_Nota"), "")
            _Cols.Cliente_Frecuente = IIf(Not IsDBNull(.Item("Tipo_Cliente_Frecuente")), .Item("Tipo_Cliente_Frecuente"), False)
            _Cols.TipoDefault = IIf(Not IsDBNull(.Item("Tipo_Default")), .Item("Tipo_Default"), False)
            _Cols.Permiso = IIf(Not IsDBNull(.Item("Tipo_Permiso")), .Item("Tipo_Permiso"), False)
        End With
    End Sub
    ''' <summary>Obtiene el siguiente Id para el campo Identity</summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Takes MAX(Tipo_id) only among rows of the Emp_Id in _Cols, so Emp_Id must be set before
        ' Insert. With no rows for that company the maximum is DBNull and 1 is returned; with a
        ' maximum of 7 it returns 8. A failed open throws, leaving the handling to the caller.
        Dim mySql As New TQuery(_Transaccion.Conexion)
        mySql.Selected(New TMax(New TField("A", "Tipo_id"), "Maximo"))
        mySql.From(New TFrom("Tipo_Documento", "A", True))
        mySql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If mySql.Open() Then
            If Not IsDBNull(mySql.Data.Rows(0).Item("Maximo")) Then
                Return mySql.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(mySql.MSG_Error)
        End If
    End Function
End Class
