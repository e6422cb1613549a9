' Manages the Deposito_Encargado rows of one company on top of the inherited TManagerTable
' framework, building insert, update, delete and select statements from the fields of the _Cols
' record. Insert first gives the record the next per-company Encargado_Id, while Modify, Remove
' and ListKey locate a row by the Emp_Id and Encargado_Id pair. ListKey puts one row into _Data
' and copies it into _Cols through Record_Load, List fills _Data with an Id/Nombre result and
' resets _Cols, and Lista returns separate record objects without touching _Data. Every statement
' runs on _Transaccion.Conexion, and the public methods report failures through _MsgError and a
' False or Nothing result instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Data
Imports System.Linq

Public Class TDepositoEncargado
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, read as input by Insert, Modify, Remove, ListKey and GetNext_Identity and
    ''' filled by Record_Load.
    ''' </summary>
    Private _Cols As New TRegDepositoEncargado

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Shadows hides the base member so callers get the typed record; assigning a new record here
    ''' changes what every later statement reads.
    ''' </summary>
    Public Shadows Property Col() As TRegDepositoEncargado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDepositoEncargado)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try

            Dim Inst As New TInsert(_Transaccion.Conexion)
            Inst.Table = "Deposito_Encargado"

            ' The id is computed from the maximum within _Cols.Emp_Id, so Emp_Id must be set
            ' before calling Insert; it is written back into _Cols so the caller can read the new
            ' id afterwards.
            _Cols.Encargado_Id = GetNext_Identity()

            Inst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Inst.Into("Encargado_Id", New TValue(_Cols.Encargado_Id))
            Inst.Into("Encargado_Nombre", New TValue(_Cols.Encargado_Nombre))
            Inst.Into("Encargado_Tipo", New TValue(_Cols.Encargado_Tipo))
            Inst.Into("Encargado_Identificacion", New TValue(_Cols.Encargado_Identificacion))
            ' The update date is stamped with the current time when the row is written, not taken
            ' from _Cols.
            Inst.Into("Encargado_Fec_Actualizacion", New TValue(Now))
            Inst.Into("Encargado_Activo", New TValue(_Cols.Activo))

            If Inst.Execute Then
                Return True
            Else
                ' On a failed statement the method name is logged as the source, whereas the Catch
                ' below logs ex.Source.
                Save_Msg(Me, Inst.MSG_Error, "Insert")
                _MsgError = Inst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Also reached when GetNext_Identity throws because its maximum query failed, so no
            ' insert is attempted.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Modify() As Boolean
        Try

            Dim Up As New TUpdate(_Transaccion.Conexion)
            Up.Table = "Deposito_Encargado"

            ' Emp_Id and Encargado_Id are not set here; they serve only as the key in the Where
            ' filters below.
            Up.SetValue("Encargado_Nombre", New TValue(_Cols.Encargado_Nombre))
            Up.SetValue("Encargado_Tipo", New TValue(_Cols.Encargado_Tipo))
            Up.SetValue("Encargado_Identificacion", New TValue(_Cols.Encargado_Identificacion))
            Up.SetValue("Encargado_Fec_Actualizacion", New TValue(Now))
            Up.SetValue("Encargado_Activo", New TValue(_Cols.Activo))
            Up.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Up.Where(New TField("Encargado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Encargado_Id))
            ' True reflects only that Execute succeeded; the code here does not inspect how many
            ' rows matched the key.
            If Up.Execute Then
                Return True
            Else
                Save_Msg(Me, Up.MSG_Error, "Modify")
                _MsgError = Up.MSG_Error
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
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Deposito_Encargado"
            ' Matches the same key pair as Modify.
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Encargado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Encargado_Id))
            If Del.Execute Then
                Return True
            Else
                Save_Msg(Me, Del.MSG_Error, "Remove")
                _MsgError = Del.MSG_Error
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

            Dim Sel As New TQuery(_Transaccion.Conexion)

            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Encargado_Id"))
            Sel.Selected(New TField("A", "Encargado_Nombre"))
            Sel.Selected(New TField("A", "Encargado_Tipo"))
            Sel.Selected(New TField("A", "Encargado_Identificacion"))
            Sel.Selected(New TField("A", "Encargado_Activo"))
            Sel.From(New TFrom("Deposito_Encargado", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("Encargado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Encargado_Id))

            ' Three outcomes: rows found loads the first one into _Cols and returns True; a
            ' successful query with no rows sets _Eof, the message "No hay datos" and an empty
            ' _Cols, returning False without logging; a failed query is logged and returns False.
            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    _Eof = False
                    ' _Data is cleared before adding the result so Record_Load reads this query as
                    ' Tables(0).
                    Clear()
                    _Data.Tables.Add(Sel.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sel.MSG_Error, "ListKey")
                _MsgError = Sel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim Sel As New TQuery(_Transaccion.Conexion)

            ' The Id and Nombre aliases are the column names callers see in _Data.
            Sel.Selected(New TField("A", "Encargado_Id", "Id"))
            Sel.Selected(New TField("A", "Encargado_Nombre", "Nombre"))
            Sel.From(New TFrom("Deposito_Encargado", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Sel.Where(New TField("A", "Encargado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sel.Where(New TField("A", "Encargado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Todos Then
                Sel.Where(New TField("A", "Encargado_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If
            Sel.OrdenBy(New TField("A", "Encargado_Nombre"), TipoOrden.Ascendente)

            If Sel.Open Then
                ' An empty result still returns True with _Eof set, so callers must check _Eof
                ' rather than the return value to know whether rows came back.
                _Eof = (Sel.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sel.MSG_Error, "List")
                _MsgError = Sel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds detached records instead of loading _Data, so _Eof and _Cols are left as they were; a
    ''' query with no rows gives an empty list, and a failure gives Nothing with _MsgError set but
    ''' nothing logged.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegDepositoEncargado)
        Try

            Dim Sel As New TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegDepositoEncargado)

            Sel.Selected(New TField("A", "Encargado_Id", "Id"))
            Sel.Selected(New TField("A", "Encargado_Nombre", "Nombre"))
            Sel.Selected(New TField("A", "Encargado_Activo", "Activo"))
            Sel.From(New TFrom("Deposito_Encargado", "A", True))
            Sel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Sel.Where(New TField("A", "Encargado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sel.Where(New TField("A", "Encargado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Todos Then
                Sel.Where(New TField("A", "Encargado_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If
            Sel.OrdenBy(New TField("A", "Encargado_Nombre"), TipoOrden.Ascendente)

            If Sel.Open Then
                ' Each row becomes a record with only Id, Nombre and Activo filled; a DBNull name
                ' becomes "" and a DBNull Activo becomes False, while Id is read as is.
                Resultado = (From A In Sel.Data.Rows
                             Select New TRegDepositoEncargado With {.Encargado_Id = A("Id"), .Encargado_Nombre = IIf(Not IsDBNull(A("Nombre")), A("Nombre"), ""), .Activo = IIf(Not IsDBNull(A("Activo")), A("Activo"), False)}).ToList
            Else
                ' Sends control to the Catch, which turns the query error into a Nothing result.
                Throw New Exception(Sel.MSG_Error)
            End If
            Return Resultado

        Catch ex As Exception

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the first row of the first table; ListKey calls it only after confirming at least one
    ''' row, so Rows(0) exists there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Encargado_Id = .Item("Encargado_Id")
            _Cols.Encargado_Nombre = IIf(Not IsDBNull(.Item("Encargado_Nombre")), .Item("Encargado_Nombre"), "")
            _Cols.Encargado_Tipo = IIf(Not IsDBNull(.Item("Encargado_Tipo")), .Item("Encargado_Tipo"), "")
            _Cols.Encargado_Identificacion = IIf(Not IsDBNull(.Item("Encargado_Identificacion")), .Item("Encargado_Identificacion"), "")
            ' Encargado_Activo is read into _Cols.Activo, the same property that Insert and Modify
            ' write back to that column.
            _Cols.Activo = IIf(Not IsDBNull(.Item("Encargado_Activo")), .Item("Encargado_Activo"), False)
        End With
    End Sub


    ''' <summary>
    ''' Gives the next id per company as MAX(Encargado_Id) + 1. For example, a highest id of 7
    ''' gives 8. A company with no rows gives DBNull, which becomes 1. A failed query throws
    ''' with the query error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Maximo As New TQuery(_Transaccion.Conexion)
        Maximo.Selected(New TMax(New TField("A", "Encargado_Id"), "Maximo"))
        Maximo.From(New TFrom("Deposito_Encargado", "A", True))
        Maximo.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Maximo.Open Then
            If IsDBNull(Maximo.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Maximo.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Insert calls this function inside its Try, so this exception is logged there and
            ' turns into a False result.
            Throw New Exception(Maximo.MSG_Error)
        End If
    End Function

End Class
