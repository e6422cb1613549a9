' Maintains Cadena_Imagen, where each row ties an image path to a company (Emp_Id), a chain
' (Cadena_Id) and an Imagen_Id. Col is the working record. Insert, Modify, Remove and ListKey take
' their keys from it. ListKey fetches one row into _Data and copies it back into Col through
' Record_Load. List adds every Id and Path of a company and chain to _Data for display. Writes
' stamp Imagen_Fec_Actualizacion with the current time, and every failure is logged, stored in
' _MsgError and reported as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCadenaImagen
    Inherits TManagerTable
    Private _Cols As New TRegCadenaImagen
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegCadenaImagen
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCadenaImagen)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim oCommand As New TInsert(_Transaccion.Conexion)
            oCommand.Table = "Cadena_Imagen"
            oCommand.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oCommand.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            ' Imagen_Id is not written, so any value in Col.Imagen_Id is ignored on insert.
            oCommand.Into("Imagen_Path", New TValue(_Cols.Path))
            oCommand.Into("Imagen_Fec_Actualizacion", New TValue(Now))
            If oCommand.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Insert")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim oCommand As New TUpdate(_Transaccion.Conexion)
            oCommand.Table = "Cadena_Imagen"
            oCommand.SetValue("Imagen_Path", New TValue(_Cols.Path))
            oCommand.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))
            ' All three key columns filter the update, so Col must hold the target row's Emp_Id,
            ' Cadena_Id and Imagen_Id.
            oCommand.Where(New TField("Emp_Id"), OperadoresFiltros.En, New TValue(_Cols.Emp_Id))
            oCommand.Where(New TField("Cadena_Id"), OperadoresFiltros.En, New TValue(_Cols.Cadena_Id))
            oCommand.Where(New TField("Imagen_Id"), OperadoresFiltros.En, New TValue(_Cols.Imagen_Id))
            If oCommand.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Update")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim oCommand As New TDelete(_Transaccion.Conexion)
            oCommand.Table = "Cadena_Imagen"
            ' Only company and chain filter the delete, so every image row of that chain is
            ' removed, whatever Imagen_Id Col holds.
            oCommand.Where(New TField("Emp_Id"), OperadoresFiltros.En, New TValue(_Cols.Emp_Id))
            oCommand.Where(New TField("Cadena_Id"), OperadoresFiltros.En, New TValue(_Cols.Cadena_Id))
            If Not oCommand.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Remove")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oCommand As New TQuery(_Transaccion.Conexion)
            oCommand.Selected(New TField("A", "Emp_Id"))
            oCommand.Selected(New TField("A", "Cadena_Id"))
            oCommand.Selected(New TField("A", "Imagen_Id"))
            oCommand.Selected(New TField("A", "Imagen_Path"))
            oCommand.From(New TFrom("Cadena_Imagen", "A", True))
            oCommand.Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(_Cols.Emp_Id))
            oCommand.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.En, New TValue(_Cols.Cadena_Id))
            oCommand.Where(New TField("A", "Imagen_Id"), OperadoresFiltros.En, New TValue(_Cols.Imagen_Id))
            If oCommand.Open Then
                If oCommand.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result is added, so Tables(0) is this result when
                    ' Record_Load reads it.
                    Me.Clear()
                    _Data.Tables.Add(oCommand.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' "Not found" also returns False. _Eof tells it apart from a query error, and
                    ' Col is reset so values from an earlier lookup do not linger.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "ListKey")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oCommand As New TQuery(_Transaccion.Conexion)
            ' The aliases Id and Path differ from the column names Record_Load reads, so this
            ' result cannot be loaded into Col.
            oCommand.Selected(New TField("A", "Imagen_Id", "Id"))
            oCommand.Selected(New TField("A", "Imagen_Path", "Path"))
            oCommand.From(New TFrom("Cadena_Imagen", "A", True))
            oCommand.Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TValue(Param.Empresa))
            oCommand.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.En, New TValue(Param.Cadena))

            If oCommand.Open Then
                If oCommand.RowCount > 0 Then
                    ' There is no Clear here: the table is appended to whatever _Data already
                    ' holds. An empty result still returns True and leaves _MsgError unchanged.
                    _Data.Tables.Add(oCommand.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "List")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row of the first table, so it needs at least one row; ListKey calls it
    ''' only after RowCount &gt; 0. A DBNull in any of the four columns makes a conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Cadena_Id = CInt(.Item("Cadena_Id"))
            _Cols.Imagen_Id = CLng(.Item("Imagen_Id"))
            _Cols.Path = CStr(.Item("Imagen_Path"))
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1, whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
