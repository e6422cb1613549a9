' Reads and writes rows of the Comision_Detalle table, which hold a commission amount keyed by
' Emp_Id, Comision_Id, Suc_Id and Articulo_Id. Each method builds a command with the TInsert,
' TUpdate, TDelete or TQuery builders on the shared transaction's connection, taking its key and
' values from the record held in _Cols. Callers therefore fill Col before each call. Errors are
' caught, logged through Save_Msg and kept in _MsgError, and the method then returns False or
' Nothing. ListKey copies one matching row back into _Cols through Record_Load, while List leaves
' every row of a commission, joined to Articulo for names, in _Data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TComision_Detalle
    Inherits TManagerTable
    ''' <summary>
    ''' Working record that every command reads its key and values from, and that ListKey fills with
    ''' a loaded row.
    ''' </summary>
    Private _Cols As New TRegComision_Detalle

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing the record with Nothing makes the next command fail inside its Try, so the method
    ''' returns False instead of raising.
    ''' </summary>
    Public Property Col() As TRegComision_Detalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComision_Detalle)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Articulo_Nombre is not a column of this table and is not written.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Cmd As New TInsert(_Transaccion.Conexion)
            With Cmd
                .Clear()
                .Table = "Comision_Detalle"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Comision_Id", New TValue(_Cols.Comision_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Comision_Monto", New TValue(_Cols.Comision_Monto))
                ' The timestamp comes from the client clock through Now(), not from the database;
                ' Modify stamps it the same way.
                .Into("Comision_Fec_Actualizacion", New TValue(Now()))

                If .Execute() Then
                    Return True
                Else
                    ' The builder's error text is logged and also kept in _MsgError, so the caller
                    ' can show it after False comes back.
                    Save_Msg(Me, .MSG_Error, "Insert")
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
    ''' Only the amount and timestamp change; the four key columns appear only in the Where list. To
    ''' move a row to another branch or article, call Remove and then Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            With Cmd
                .Table = "Comision_Detalle"
                .SetValue("Comision_Monto", New TValue(_Cols.Comision_Monto))
                .SetValue("Comision_Fec_Actualizacion", New TValue(Now()))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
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
    ''' The delete matches on all four key columns, so each one must be set in Col beforehand.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As New TDelete(_Transaccion.Conexion)
            With Cmd
                .Clear()
                .Table = "Comision_Detalle"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove Detalle")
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
    ''' Looks up rows by the full four-part key and selects the columns under their raw names, which
    ''' are the names Record_Load reads.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)

            With Cmd
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Comision_Monto"))


                .From(New TFrom("Comision_Detalle", "A", True))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
                If .Open() Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads _Data.Tables(0), so the query result is added just
                        ' before that call.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' When nothing matches, the record is reset and the key values the caller
                        ' set are lost, so Col must be filled again before a retry.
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

    ''' <summary>
    ''' Filters only on Emp_Id and Comision_Id, so it returns every branch and article row of one
    ''' commission. The Articulo join is written as two equality conditions on Emp_Id and
    ''' Articulo_Id.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            With Cmd
                .Selected(New TField("A", "Suc_Id", "Suc"))
                .Selected(New TField("A", "Articulo_Id", "Articulo"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Comision_Monto", "Monto"))

                .From(New TFrom("Comision_Detalle", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), , New TField("B", "Articulo_Id"))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Comision_Id"), , New TValue(_Cols.Comision_Id))
                If .Open() Then
                    ' An empty result still returns True; for example, RowCount 0 sets _Eof to
                    ' True, and the caller must test Eof rather than the return value.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' The record is cleared after listing, so keys have to be set again before the
                    ' next call.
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
    ''' Runs the same joined query as List but turns each row into a new record. Only Suc_Id,
    ''' Articulo_Id, Articulo_Nombre and Comision_Monto are filled, so Emp_Id and Comision_Id are
    ''' not copied into the records.
    ''' </summary>
    Private Function Lista() As List(Of TRegComision_Detalle)
        Try
            Dim pListaTip As New List(Of TRegComision_Detalle)
            Dim Cmd As New TQuery(_Transaccion.Conexion)

            With Cmd
                .Selected(New TField("A", "Suc_Id", "Suc"))
                .Selected(New TField("A", "Articulo_Id", "Articulo"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Comision_Monto", "Monto"))

                .From(New TFrom("Comision_Detalle", "A", True))
                .From(New TFrom("Articulo", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), , New TField("B", "Articulo_Id"))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Comision_Id"), , New TValue(_Cols.Comision_Id))

                If .Open() Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Rows are read late-bound through the column aliases given in Selected,
                        ' so those alias strings must match exactly.
                        pListaTip = (From A In .Data.Rows.Cast(Of Object)() Select New TRegComision_Detalle With {
                                         .Articulo_Id = A("Articulo"),
                                         .Articulo_Nombre = A("Nombre"),
                                         .Comision_Monto = A("Monto"),
                                         .Suc_Id = A("Suc")}).ToList()

                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Lista Detalle")
                    _MsgError = .MSG_Error
                End If
                ' When no rows come back, or Open fails, the result is an empty list. Only an
                ' exception yields Nothing.
                Return pListaTip
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into the record using unaliased column names, which
    ''' match ListKey's select but not List's aliases. Emp_Id and Comision_Id are not set here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Comision_Monto = .Item("Comision_Monto")
        End With
    End Sub

    ''' <summary>
    ''' Returns a fixed 1; Insert writes the caller-supplied key and does not call this.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
