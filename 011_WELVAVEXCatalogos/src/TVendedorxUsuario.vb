' Keeps the Vendedor_x_Usuario table, which links a user to a company and a seller, with rows
' found by Usuario_Id. It builds its statements with TUpdate, TInsert, TDelete and TQuery on the
' connection held in the inherited _Transaccion. The _Cols record is the shared state: callers
' fill it before Insert, Modify, Remove or Remove2, and ListKey fills it back from the first
' result row through Record_Load. Each method catches its own exceptions and returns False, saves
' the message with Save_Msg and copies it into _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TVendedorxUsuario
    Inherits TManagerTable


    Private _Cols As TRegVendedorxUsuario = New TRegVendedorxUsuario
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Property Col As TRegVendedorxUsuario
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVendedorxUsuario)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Works as an upsert: it first updates the row for _Cols.Usuario_Id and inserts only when that
    ''' update touched nothing, so calling it for a user who already has a row rewrites that row
    ''' instead of adding a second one.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As TUpdate = New TUpdate(_Transaccion.Conexion)
            Ins.Table = "Vendedor_x_Usuario"

            Ins.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.SetValue("Vendedor_Id", New TValue(_Cols.Vendedor_Id))
            ' The timestamp comes from the local clock through Now, not from the database server.
            Ins.SetValue("Ult_Fec_Actualizacion", New TValue(Now))
            Ins.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Not Ins.Execute Then
                Save_Msg(Me, Ins.MSG_Error, "Update")
                _MsgError = Ins.MSG_Error
                Return False
            End If

            ' For example, a user with no row yet gives a RowAfected of 0 and takes the insert
            ' path, while a user with one row gives 1 and skips the insert.
            If Ins.RowAfected <= 0 Then

                Dim Ins2 As TInsert = New TInsert(_Transaccion.Conexion)
                Ins2.Table = "Vendedor_x_Usuario"

                Ins2.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                Ins2.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Ins2.Into("Vendedor_Id", New TValue(_Cols.Vendedor_Id))
                Ins2.Into("Ult_Fec_Actualizacion", New TValue(Now))

                If Not Ins2.Execute Then
                    Save_Msg(Me, Ins2.MSG_Error, "Insert")
                    _MsgError = Ins2.MSG_Error
                    Return False
                End If

            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Unlike Insert, this never falls back to inserting, so it still returns True when no row
    ''' matched the user.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As TUpdate = New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Vendedor_x_Usuario"
            Upd.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            Upd.SetValue("Vendedor_Id", New TValue(_Cols.Vendedor_Id))
            Upd.SetValue("Ult_Fec_Actualizacion", New TValue(Now))
            Upd.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Not Upd.Execute Then
                Save_Msg(Me, Upd.MSG_Error, "Update")
                _MsgError = Upd.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Usuario_Id alone, so it deletes the user's rows whatever their Emp_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As TDelete = New TDelete(_Transaccion.Conexion)
            del.Table = "Vendedor_x_Usuario"
            del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not del.Execute() Then
                Save_Msg(Me, del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds Emp_Id as a second filter next to Usuario_Id, so both values in _Cols must be set
    ''' before the call.
    ''' </summary>
    Function Remove2() As Boolean
        Try
            Dim del As TDelete = New TDelete(_Transaccion.Conexion)
            del.Table = "Vendedor_x_Usuario"
            del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Not del.Execute() Then
                Save_Msg(Me, del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the user's row together with the seller name from Vendedor. The two field-to-field
    ''' conditions tie B to A's Emp_Id and Vendedor_Id, so a link whose seller is missing from
    ''' Vendedor returns no row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As TQuery = New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Usuario_Id"))
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Vendedor_Id"))
            Consulta.Selected(New TField("B", "Vendedor_Nombre"))
            Consulta.Selected(New TField("A", "Ult_Fec_Actualizacion"))

            Consulta.From(New TFrom("Vendedor_x_Usuario", "A", True))
            Consulta.From(New TFrom("Vendedor", "B", True))

            Consulta.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Consulta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Consulta.Where(New TField("B", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))

            If Not Consulta.Open Then
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                Return False
            End If

            ' An empty result still returns True: the caller must check _Eof to tell "not found"
            ' from success, and _Cols is reset so no earlier values remain.
            If Consulta.RowCount <= 0 Then
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
            Else
                _Eof = False
                ' Clear runs before the add so that Tables(0), which Record_Load reads, is this
                ' query's result.
                Clear()
                _Data.Tables.Add(Consulta.Data)
                Record_Load()
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Selects every row of the table with no filter and no seller name, and leaves the rows only
    ''' in _Data: _Cols is reset, not loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Consulta As TQuery = New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Usuario_Id"))
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Vendedor_Id"))
            Consulta.Selected(New TField("A", "Ult_Fec_Actualizacion"))

            Consulta.From(New TFrom("Vendedor_x_Usuario", "A", True))

            If Not Consulta.Open Then
                Save_Msg(Me, Consulta.MSG_Error, "List")
                _MsgError = Consulta.MSG_Error
                Return False
            End If

            ' The result table is added even when it is empty, so _Data always holds this query's
            ' table after a successful call.
            _Eof = Consulta.RowCount() <= 0
            Clear()
            _Data.Tables.Add(Consulta.Data)
            _MsgError = ""
            _Cols.Initialize()
            Return True


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function






    ''' <summary>
    ''' Loads only row 0 of the first table and needs a Vendedor_Nombre column, which only ListKey's
    ''' query selects, so it fits ListKey's result and not List's.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            ' Vendedor_Id is read as Long, while Usuario_Id and Emp_Id are read as Integer.
            _Cols.Vendedor_Id = CLng(.Item("Vendedor_Id"))
            _Cols.Vendedor_Nombre = CStr(.Item("Vendedor_Nombre"))
            _Cols.Fec_Acualizacion = CDate(.Item("Ult_Fec_Actualizacion"))
        End With

    End Sub

    ''' <summary>
    ''' Returns a fixed 1. None of this class's methods call it, because rows are identified by the
    ''' caller-supplied Usuario_Id.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
