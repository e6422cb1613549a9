' Maintains rows of the FE_Identificacion_Tributaria table, keyed by Identificacion_Id, and can
' copy that id into Cliente_Cedula of a linked Cliente row. Callers fill the record exposed by
' Col, then call Insert, Modify, Modify_Pos or Remove, or set only the id before calling ListKey,
' List, Lista or Exists. Every statement is built on _Transaccion.Conexion from the base class, so
' all of them share one connection. Writes stamp Identificacion_Fec_Actualizacion with the local
' Now and ignore any Fec_Actualizacion set by the caller. Failures are logged through Save_Msg and
' left in _MsgError, and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TFE_Identificacion_Tributaria
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared record that carries values into every write and supplies the id for every lookup;
    ''' ListKey refills it, and List and a failed ListKey clear it with Initialize.
    ''' </summary>
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegFE_Identificacion_Tributaria

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegFE_Identificacion_Tributaria
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegFE_Identificacion_Tributaria)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The Cliente update runs only after the insert succeeded and only when Cliente_Id is
    ''' non-zero. For example, Emp_Id 3 and Cliente_Id 57 set that client's Cliente_Cedula to the
    ''' new Identificacion_Id, while Cliente_Id 0 skips it. Emp_Id is used only to target that
    ''' client row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim _Insert As New TInsert(_Transaccion.Conexion)
            _Insert.Table = "FE_Identificacion_Tributaria"

            ' The key comes from the caller; GetNext_Identity is not consulted here.
            _Insert.Into("Identificacion_Id", _Cols.Identificacion_Id)
            _Insert.Into("Identificacion_Formato", _Cols.Formato)
            _Insert.Into("Identificacion_Nombre", _Cols.Nombre)
            _Insert.Into("Identificacion_Telefono", _Cols.Telefono)
            _Insert.Into("Identificacion_EMail", _Cols.EMail)
            _Insert.Into("Identificacion_EMail_CC", _Cols.EMail_CC)
            _Insert.Into("Identificacion_Direccion", _Cols.Direccion)
            _Insert.Into("Identificacion_Actividad", _Cols.Actividad_Economica)
            _Insert.Into("Identificacion_Fec_Actualizacion", Now)

            If _Insert.Execute Then
                '############### Actualiza Bitacora Cedula ############################
                If _Cols.Cliente_Id <> 0 Then
                    Dim _Update As New TUpdate(_Transaccion.Conexion)
                    _Update.Table = "Cliente"
                    _Update.SetValue("Cliente_Cedula", _Cols.Identificacion_Id)
                    ' Both conditions are added, so the update only touches the client with this
                    ' Cliente_Id inside the company given by Emp_Id.
                    _Update.Where(New TField("Emp_Id"), , _Cols.Emp_Id)
                    _Update.Where(New TField("Cliente_Id"), , _Cols.Cliente_Id)
                    If Not _Update.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update.MSG_Error, "Insert")
                        _MsgError = _Update.MSG_Error
                        Return False
                    End If
                End If
                '#####################################################################
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column except the key, matched on Identificacion_Id, and then repeats
    ''' Insert's Cliente_Cedula step under the same non-zero Cliente_Id rule. If no row has that id,
    ''' the update matches nothing, and the result is whatever Execute reports.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Update As New TUpdate(_Transaccion.Conexion)
            _Update.Table = "FE_Identificacion_Tributaria"

            _Update.SetValue("Identificacion_Formato", _Cols.Formato)
            _Update.SetValue("Identificacion_Nombre", _Cols.Nombre)
            _Update.SetValue("Identificacion_Telefono", _Cols.Telefono)
            _Update.SetValue("Identificacion_EMail", _Cols.EMail)
            _Update.SetValue("Identificacion_Direccion", _Cols.Direccion)
            _Update.SetValue("Identificacion_Fec_Actualizacion", Now)
            _Update.SetValue("Identificacion_EMail_CC", _Cols.EMail_CC)
            _Update.SetValue("Identificacion_Actividad", _Cols.Actividad_Economica)

            ' The id is only the filter, so a changed id cannot be saved here; Remove followed by
            ' Insert would be needed.
            _Update.Where(New TField("Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Update.Execute Then
                '############### Actualiza Bitacora Cedula ############################
                If _Cols.Cliente_Id <> 0 Then
                    Dim _Update2 As New TUpdate(_Transaccion.Conexion)
                    _Update2.Table = "Cliente"
                    _Update2.SetValue("Cliente_Cedula", _Cols.Identificacion_Id)
                    _Update2.Where(New TField("Emp_Id"), , _Cols.Emp_Id)
                    _Update2.Where(New TField("Cliente_Id"), , _Cols.Cliente_Id)
                    If Not _Update2.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update2.MSG_Error, "Update")
                        _MsgError = _Update2.MSG_Error
                        Return False
                    End If
                End If
                '#####################################################################
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update.MSG_Error, "Update")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Identificacion_Id alone and leaves any Cliente_Cedula that still holds this id
    ''' untouched.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "FE_Identificacion_Tributaria"
            _Delete.Where(New TField("Identificacion_Id"), , _Cols.Identificacion_Id)
            If _Delete.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a single record. On a hit, the query result replaces the table data, and Record_Load
    ''' copies the first row into _Cols. No row gives False with _Eof set and _Cols cleared. Only an
    ''' open failure or an exception is passed to Save_Msg.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Querys As New TQuery(_Transaccion.Conexion)
            _Querys.Selected(New TField("A", "Identificacion_Id"))
            _Querys.Selected(New TField("A", "Identificacion_Formato"))
            _Querys.Selected(New TField("A", "Identificacion_Nombre"))
            _Querys.Selected(New TField("A", "Identificacion_Telefono"))
            _Querys.Selected(New TField("A", "Identificacion_EMail"))
            _Querys.Selected(New TField("A", "Identificacion_EMail_CC"))
            _Querys.Selected(New TField("A", "Identificacion_Direccion"))
            _Querys.Selected(New TField("A", "Identificacion_Fec_Actualizacion"))
            _Querys.Selected(New TField("A", "Identificacion_Actividad"))
            _Querys.From(New TFrom("FE_Identificacion_Tributaria", "A"))
            _Querys.Where(New TField("A", "Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Querys.Open Then
                If _Querys.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first lets Record_Load read the fresh result through
                    ' _Data.Tables(0).
                    Call Clear()
                    _Data.Tables.Add(_Querys.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' After a miss _Cols is blank, so the id must be set again before any later
                    ' call.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Querys.MSG_Error, "ListKey")
                _MsgError = _Querys.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same id filter as ListKey rather than Param, so it returns at most the rows for
    ''' that one id. The result stays in _Data, and _Eof reports whether it is empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Identificacion_Id"))
            _Query.Selected(New TField("A", "Identificacion_Formato"))
            _Query.Selected(New TField("A", "Identificacion_Nombre"))
            _Query.Selected(New TField("A", "Identificacion_Telefono"))
            _Query.Selected(New TField("A", "Identificacion_EMail"))
            _Query.Selected(New TField("A", "Identificacion_EMail_CC"))
            _Query.Selected(New TField("A", "Identificacion_Direccion"))
            _Query.Selected(New TField("A", "Identificacion_Fec_Actualizacion"))
            _Query.Selected(New TField("A", "Identificacion_Actividad"))
            _Query.From(New TFrom("FE_Identificacion_Tributaria", "A"))
            _Query.Where(New TField("A", "Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Query.Open Then
                ' An empty result still returns True; callers must check _Eof to tell that apart
                ' from a hit.
                _Eof = _Query.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = ""
                ' Unlike ListKey, the row is not copied into _Cols, and the record is reset,
                ' including its id.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            ' In a Boolean function Nothing converts to False.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching rows as new record objects and leaves _Data and _Cols as they were.
    ''' Results are an empty list when nothing matches, Nothing when the query fails to open, and
    ''' Nothing after an exception. Only the exception case is logged, using ex.Source as the label.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegFE_Identificacion_Tributaria)
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            Dim _Lista As New List(Of TRegFE_Identificacion_Tributaria)

            _Query.Selected(New TField("A", "Identificacion_Id"))
            _Query.Selected(New TField("A", "Identificacion_Formato"))
            _Query.Selected(New TField("A", "Identificacion_Nombre"))
            _Query.Selected(New TField("A", "Identificacion_Telefono"))
            _Query.Selected(New TField("A", "Identificacion_EMail"))
            _Query.Selected(New TField("A", "Identificacion_EMail_CC"))
            _Query.Selected(New TField("A", "Identificacion_Direccion"))
            _Query.Selected(New TField("A", "Identificacion_Fec_Actualizacion"))
            _Query.Selected(New TField("A", "Identificacion_Actividad"))
            _Query.From(New TFrom("FE_Identificacion_Tributaria", "A"))
            _Query.Where(New TField("A", "Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' Cliente_Id and Emp_Id are not columns of this table, so they keep their
                    ' defaults in the built records.
                    Dim Res = From A In _Query.Data.Rows
                              Select New TRegFE_Identificacion_Tributaria() With {
                                            .Identificacion_Id = A("Identificacion_Id"),
                                            .Formato = A("Identificacion_Formato"),
                                            .Nombre = A("Identificacion_Nombre"),
                                            .Telefono = A("Identificacion_Telefono"),
                                            .EMail = A("Identificacion_EMail"),
                                            .Direccion = A("Identificacion_Direccion"),
                                            .Fec_Actualizacion = A("Identificacion_Fec_Actualizacion"),
                                            .EMail_CC = A("Identificacion_EMail_CC"),
                                            .Actividad_Economica = A("Identificacion_Actividad")
                                    }
                    _Lista = Res.ToList
                End If
            Else
                ' This path does not set _MsgError, so a failed open and an exception look alike
                ' to the caller.
                _Lista = Nothing
            End If
            Return _Lista

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#Region "================ [ Modify_Pos ] ================"
    ''' <summary>
    ''' A narrower Modify that changes only Nombre and Direccion plus the timestamp. It leaves
    ''' format, phone, e-mails and activity as stored, and it never touches Cliente.
    ''' </summary>
    Public Function Modify_Pos() As Boolean
        Try
            Dim _Update As New TUpdate(_Transaccion.Conexion)
            _Update.Table = "FE_Identificacion_Tributaria"

            _Update.SetValue("Identificacion_Nombre", _Cols.Nombre)
            _Update.SetValue("Identificacion_Direccion", _Cols.Direccion)
            _Update.SetValue("Identificacion_Fec_Actualizacion", Now)
            _Update.Where(New TField("Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Update.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update.MSG_Error, "Update")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Precondition: at least one row in _Data.Tables(0). ListKey calls it only after its row count
    ''' check; any extra rows are ignored.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Identificacion_Id = .Item("Identificacion_Id")
            _Cols.Formato = .Item("Identificacion_Formato")
            _Cols.Nombre = .Item("Identificacion_Nombre")
            _Cols.Telefono = .Item("Identificacion_Telefono")
            _Cols.EMail = .Item("Identificacion_EMail")
            _Cols.Direccion = .Item("Identificacion_Direccion")
            _Cols.Fec_Actualizacion = .Item("Identificacion_Fec_Actualizacion")
            _Cols.EMail_CC = .Item("Identificacion_EMail_CC")
            _Cols.Actividad_Economica = .Item("Identificacion_Actividad")
        End With
    End Sub

    ''' <summary>
    ''' Constant value. This table's key is supplied in _Cols.Identificacion_Id rather than
    ''' generated.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' True only when a row with the current Identificacion_Id is found. A failed query or an
    ''' exception also yields False, logged and kept in _MsgError, so False does not prove the id is unused.
    ''' </summary>
    Public Function Exists() As Boolean
        Try
            Dim _Querys As New TQuery(_Transaccion.Conexion)
            _Querys.Selected(New TField("A", "Identificacion_Id"))
            _Querys.From(New TFrom("FE_Identificacion_Tributaria", "A"))
            _Querys.Where(New TField("A", "Identificacion_Id"), , _Cols.Identificacion_Id)

            If _Querys.Open Then
                If _Querys.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Querys.MSG_Error, "Exists")
                _MsgError = _Querys.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Exists")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
