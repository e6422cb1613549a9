' Maps rows of the Exp_Tiempo table onto a TRegTiempo record in _Cols, keyed by Emp_id plus
' Estatus_Id and carrying a name and two date values. Callers set Col and call Insert, Modify or
' Remove. For reads they use ListKey (one row into Col), List (a filtered, display-shaped table
' left in _Data) or Obtener_Tiempos_Por_Empresa (all rows of one company as a list). Each data
' method runs on the base class's _Transaccion connection and reports failure by returning False
' or Nothing. A failed statement or exception is logged through Save_Msg under a method label and
' also kept in _MsgError.
Imports System.Data, WELVAVEX.AccesoDatos, WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTiempo
    Inherits TManagerTable
    Private _Cols As TRegTiempo = New TRegTiempo
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegTiempo
        Get
            Return _Cols
        End Get
        Set(value As TRegTiempo)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As TInsert = New TInsert(_Transaccion.Conexion)
            Sql.Table = "Exp_Tiempo"

            Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
            Sql.Into("Estatus_Id", New TValue(_Cols.Estatus_Id))
            Sql.Into("Tiempo_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("Tiempo_Maximo", New TValue(_Cols.Maximo))
            Sql.Into("Tiempo_Cambio", New TValue(_Cols.Cambio))
            ' Tiempo_Fec_Actualizacion is written on insert and update, but none of the queries
            ' below select it. After a read, Col.Fec_Actializacion keeps whatever Initialize
            ' leaves there.
            Sql.Into("Tiempo_Fec_Actualizacion", New TValue(_Cols.Fec_Actializacion))

            If Sql.Execute() Then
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
            Dim Sql As TUpdate = New TUpdate(_Transaccion.Conexion)
            Sql.Table = "Exp_Tiempo"

            ' Only the name and date columns are set. Emp_id and Estatus_Id act as the key in the
            ' Where below and stay unchanged, so moving a row to another key takes Remove followed
            ' by Insert.
            Sql.SetValue("Tiempo_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Tiempo_Maximo", New TValue(_Cols.Maximo))
            Sql.SetValue("Tiempo_Cambio", New TValue(_Cols.Cambio))
            Sql.SetValue("Tiempo_Fec_Actualizacion", New TValue(_Cols.Fec_Actializacion))

            ' Both conditions together pick the single row for one company and status id.
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Estatus_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Estatus_Id))

            If Sql.Execute() Then
                Return True
            Else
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
            Dim Sql As TDelete = New TDelete(_Transaccion.Conexion)
            Sql.Table = "Exp_Tiempo"

            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Estatus_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Estatus_Id))

            If Sql.Execute() Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Estatus_Id"))
            Sql.Selected(New TField("A", "Tiempo_Nombre"))
            Sql.Selected(New TField("A", "Tiempo_Maximo"))
            Sql.Selected(New TField("A", "Tiempo_Cambio"))
            Sql.From(New TFrom("Exp_Tiempo", "A", True))

            ' The filter is Col's current key, so Emp_id and Estatus_Id must be set before the
            ' call.
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Estatus_Id))


            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear precedes the add so that Record_Load's Tables(0).Rows(0) refers to
                    ' this query's result.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()

                    Return True
                Else
                    ' No match is not logged through Save_Msg, unlike a failed query. Col is reset
                    ' and False is returned.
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

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            ' The third TField argument renames the column. The table List produces therefore has
            ' the columns Id, Nombre, Máximo and Cambio, not the raw names Record_Load reads.
            Sql.Selected(New TField("A", "Estatus_Id", "Id"))
            Sql.Selected(New TField("A", "Tiempo_Nombre", "Nombre"))
            ' TDateTOString turns each date into text using the YYYYMMddHHmmss pattern from
            ' FormatoFechas, so these columns come back as strings.
            Sql.Selected(New TDateTOString(New TField("A", "Tiempo_Maximo"), FormatoFechas.YYYYMMddHHmmss, "Máximo"))
            Sql.Selected(New TDateTOString(New TField("A", "Tiempo_Cambio"), FormatoFechas.YYYYMMddHHmmss, "Cambio"))
            Sql.From(New TFrom("Exp_Tiempo", "A", True))

            ' The company filter always applies, and here it comes from Param.Empresa rather than
            ' Col.
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' TipoFiltro adds at most one filter. The id case gives an exact Estatus_Id match on
            ' Id_String, and the nombre case gives a Parecido match on the name through TConjunto.
            ' Any other value lists every row of the company.
            If Param.TipoFiltro = TParam.id Then
                Sql.Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Igual, New TValue(Param.Id_String))
            ElseIf Param.TipoFiltro = TParam.nombre Then
                Sql.Where(New TField("A", "Tiempo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Sql.Open Then
                ' An empty result still returns True with Eof set. Col is reset because List makes
                ' no single record current.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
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

    Public Function Obtener_Tiempos_Por_Empresa() As List(Of TRegTiempo)
        ' Starts empty, so a successful query with no rows returns an empty list and sets
        ' _MsgError. Nothing is returned only on failure.
        Dim _Dato As List(Of TRegTiempo) = New List(Of TRegTiempo)
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Estatus_Id"))
            Sql.Selected(New TField("A", "Tiempo_Nombre"))
            Sql.Selected(New TField("A", "Tiempo_Maximo"))
            Sql.Selected(New TField("A", "Tiempo_Cambio"))
            Sql.From(New TFrom("Exp_Tiempo", "A", True))

            ' The company comes from Col.Emp_id, which must be set beforehand; Col's Estatus_Id
            ' plays no part here.
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' Each row becomes a new TRegTiempo, and Col and _Data stay untouched.
                    ' Fec_Actializacion is not selected, so it is not set on these records.
                    _Dato = (From d As Object In Sql.Data.Rows
                             Select New TRegTiempo With {
                                 .Cambio = d("Tiempo_Cambio"),
                                 .Emp_id = d("Emp_id"),
                                 .Estatus_Id = d("Estatus_Id"),
                                 .Maximo = d("Tiempo_Maximo"),
                                 .Nombre = d("Tiempo_Nombre")
                             }).ToList
                Else
                    _MsgError = "No hay datos"
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "Obtener_Tiempos_Por_Empresa")
                _MsgError = Sql.MSG_Error
                ' Nothing, rather than an empty list, signals that the query itself failed; the
                ' reason is in _MsgError.
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Tiempos_Por_Empresa")
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return _Dato
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Precondition: at least one row, which ListKey ensures before calling. The five names
        ' must match ListKey's selected columns, or Item fails for a missing column.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Estatus_Id = .Item("Estatus_Id")
            _Cols.Nombre = .Item("Tiempo_Nombre")
            _Cols.Maximo = .Item("Tiempo_Maximo")
            _Cols.Cambio = .Item("Tiempo_Cambio")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
