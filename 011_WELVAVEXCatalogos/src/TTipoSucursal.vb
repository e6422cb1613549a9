' Maintains rows of the Tipo_Sucursal table, keyed by Emp_Id and TipoSucursal_Id, through the
' record held in Col. Callers fill Col, then call Insert, Modify or Remove. ListKey reads one row
' back into Col through Record_Load, List fills the inherited data set, and Lista returns typed
' records. On failure each public method returns False, 0 or Nothing and passes the message to
' Save_Msg and _MsgError. The only exception that can escape comes from GetNext_Identity, and
' Insert catches it. TipoSucursal_Asociado_Sucursal checks the Sucursal table for rows that use
' the current type.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES.Metodos
Public Class TTipoSucursal
    Inherits TManagerTable
    ''' <summary>
    ''' The current record: input for writes and key lookups, and output of ListKey. Emp_Id should
    ''' be set before any call, since every query here filters on it.
    ''' </summary>
    Private _Cols As New TRegTipoSucursal
    ''' <summary>
    ''' Audit log for deletions; Remove sets its Concepto and adds one entry after each successful
    ''' delete.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegTipoSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoSucursal)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim Inst As New AccesoDatos.TInsert(_Transaccion.Conexion)
            ' The key is computed before the insert and written into Col, so Col holds the new id
            ' afterwards, even when the insert fails. A failed MAX query throws inside
            ' GetNext_Identity and lands in the Catch below.
            _Cols.TipoSucursal_Id = GetNext_Identity()
            Inst.Table = "Tipo_Sucursal"
            Inst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Inst.Into("TipoSucursal_Id", New TValue(_Cols.TipoSucursal_Id))
            Inst.Into("TipoSucursal_Nombre", New TValue(_Cols.Nombre))
            ' The timestamp comes from the application's local clock through Now.
            Inst.Into("TipoSucursal_Fec_Actualizacion", New TValue(Now))
            If Inst.Execute Then
                Return True
            Else
                Save_Msg(Me, Inst.MSG_Error, "Insert")
                _MsgError = Inst.MSG_Error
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
            Dim Inst As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            Inst.Table = "Tipo_Sucursal"
            ' Only the name and the timestamp change; Emp_Id and TipoSucursal_Id serve solely as
            ' the filter, so Modify cannot change a row's key.
            Inst.SetValue("TipoSucursal_Nombre", New TValue(_Cols.Nombre))
            Inst.SetValue("TipoSucursal_Fec_Actualizacion", New TValue(Now))


            Inst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Inst.Where(New TField("TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoSucursal_Id))
            If Inst.Execute Then
                Return True
            Else
                Save_Msg(Me, Inst.MSG_Error, "Modify")
                _MsgError = Inst.MSG_Error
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
            ' Concepto takes the runtime class name, so a derived class would log under its own
            ' name.
            _Bitacora.Concepto = Me.GetType.Name
            Dim Inst As New AccesoDatos.TDelete(_Transaccion.Conexion)
            Inst.Table = "Tipo_Sucursal"
            Inst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Inst.Where(New TField("TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoSucursal_Id))
            If Inst.Execute Then
                ' The log entry stores the executed delete SQL text together with the company id.
                ' The delete has already executed before BeginTransaction is called below, so it
                ' lies outside that transaction.
                _Bitacora.Add("Tipo_Sucursal", Inst.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                ' Any failure while saving the log entry is logged and its transaction rolled back,
                ' and Remove still returns True once the row is gone.
                Try
                    _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
                    _Transaccion.Commit()
                Catch ex As Exception
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                End Try
                Return True
            Else
                Save_Msg(Me, Inst.MSG_Error, "Remove")
                _MsgError = Inst.MSG_Error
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
            Dim LstKey As New TQuery(_Transaccion.conexion)
            LstKey.Selected(New TField("A", "Emp_Id"))
            LstKey.Selected(New TField("A", "TipoSucursal_Id"))
            LstKey.Selected(New TField("A", "TipoSucursal_Nombre"))
            LstKey.From(New TFrom("Tipo_Sucursal", "A", True))
            LstKey.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LstKey.Where(New TField("TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoSucursal_Id))
            If LstKey.Open Then
                ' A lookup by the full key; when rows come back, the first one is loaded into Col
                ' through Record_Load.
                If LstKey.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(LstKey.Data)
                    Record_Load()
                    Return True
                Else
                    ' Not found returns False, as a query failure does. Only this path sets _Eof
                    ' to True and resets Col, which lets callers tell the two cases apart.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, LstKey.MSG_Error, "ListKey")
                _MsgError = LstKey.MSG_Error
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
            Dim Lst As New TQuery(_Transaccion.conexion)
            Lst.Selected(New TField("A", "TipoSucursal_Id", "Id"))
            Lst.Selected(New TField("A", "TipoSucursal_Nombre", "Nombre"))
            Lst.From(New TFrom("Tipo_Sucursal", "A", True))
            Lst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' With any other filter type, every type of the company is listed. A name filter uses
            ' Parecido against a TConjunto built from Param.Nombre.
            If Param.TipoFiltro = TParam.ID Then
                Lst.Where(New TField("A", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Lst.Where(New TField("A", "TipoSucursal_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Lst.OrdenBy(New TField("A", "TipoSucursal_Nombre"), TipoOrden.Ascendente)
            If Lst.Open Then
                ' An empty result still returns True, with _Eof marking it. Col is reset rather
                ' than loaded because the aliased columns Id and Nombre are not the names
                ' Record_Load reads.
                _Eof = Lst.RowCount <= 0
                Clear()
                _Data.Tables.Add(Lst.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Lst.MSG_Error, "List")
                _MsgError = Lst.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function Lista(Param As ParamFilter) As List(Of TRegTipoSucursal)
        Try
            Dim List As New TQuery(_Transaccion.conexion)
            Dim LstTipoSucursal As New List(Of TRegTipoSucursal)
            List.Selected(New TField("A", "TipoSucursal_Id", "Id"))
            List.Selected(New TField("A", "TipoSucursal_Nombre", "Nombre"))
            List.From(New TFrom("Tipo_Sucursal", "A", True))
            List.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.ID Then
                List.Where(New TField("A", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                List.Where(New TField("A", "TipoSucursal_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            List.OrdenBy(New TField("A", "TipoSucursal_Nombre"), TipoOrden.Ascendente)
            If List.Open Then
                ' Each row becomes a record holding only the id and the name; Emp_Id is left
                ' unset. No rows give an empty list, while a failed query gives Nothing.
                LstTipoSucursal = (From A In List.Data.Rows Select New TRegTipoSucursal With {.TipoSucursal_Id = A("Id"), .Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(List.MSG_Error)
            End If
            Return LstTipoSucursal
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for Sucursal rows of the company that use the type in Col. Returns the first Suc_Id
    ''' found, or 0 both when none exist and when the query fails; _MsgError tells the two apart.
    ''' </summary>
    Public Function TipoSucursal_Asociado_Sucursal() As Integer
        Try
            Dim LstKey As New TQuery(_Transaccion.conexion)
            LstKey.Selected(New TField("A", "Suc_Id"))
            LstKey.From(New TFrom("Sucursal", "A", True))
            LstKey.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LstKey.Where(New TField("TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoSucursal_Id))
            If LstKey.Open Then
                If LstKey.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' The inherited data set is replaced with the Sucursal rows, which hold only
                    ' Suc_Id, so a later Record_Load would not find the Tipo_Sucursal columns.
                    _Data.Tables.Add(LstKey.Data)
                    With _Data.Tables(0).Rows(0)
                        ' The first Suc_Id is returned. Col keeps the type key.
                        Return .Item("Suc_Id")
                    End With
                Else
                    ' Unlike ListKey, this path leaves _Eof and Col as they were.
                    _MsgError = "No hay datos"
                    Return 0
                End If
            Else
                Save_Msg(Me, LstKey.MSG_Error, "ListKey")
                _MsgError = LstKey.MSG_Error
                Return 0
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        ' Col is reset first so fields not read here return to their defaults. Only the first row
        ' of the first table is read, so _Data must already hold at least one row. Emp_Id and
        ' TipoSucursal_Id are taken as they are, while a null name becomes an empty string.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.TipoSucursal_Id = .Item("TipoSucursal_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("TipoSucursal_Nombre")), .Item("TipoSucursal_Nombre"), "")
        End With
    End Sub
    ''' <summary>
    ''' Numbers run per company. If the highest TipoSucursal_Id for the Emp_Id is 7, the result is
    ''' 8. If the company has no types, MAX is null and the result is 1. A failed query raises its
    ''' error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Max As New TQuery(_Transaccion.conexion)
        ' The MAX column is aliased Maximo so that the single result row can be read by name
        ' below.
        Max.Selected(New TMax(New TField("A", "TipoSucursal_Id"), "Maximo"))
        Max.From(New TFrom("Tipo_Sucursal", "A", True))
        Max.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Max.Open Then
            If IsDBNull(Max.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Max.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Max.MSG_Error)
        End If
    End Function
End Class
