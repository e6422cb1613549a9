' Maps rows of the Aseguradora_x_Cadena_AdmSeguro table, which link an aseguradora, cadena,
' cliente and usuario with a commission, to and from the _Cols record, using the connection of the
' base class transaction. Insert writes the record and reads back its generated key, and Remove
' deletes by key. ListKey and ListKey_Cliente load matching rows into _Data and copy the first one
' into _Cols through Record_Load, while List and Lista return all rows of one aseguradora. Callers
' set the relevant fields on Col before each call, because every filter reads its values from
' _Cols (except Lista, which uses Param). Each query or write method logs failures with Save_Msg,
' stores the text in _MsgError and returns False or Nothing instead of rethrowing.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TAseguradoraXCadenaAdmSeguro
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: it supplies values for inserts and filters and receives loaded data; Col can
    ''' replace it wholesale.
    ''' </summary>
    Private _Cols As New TRegAseguradoraXCadenaAdmSeguro
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegAseguradoraXCadenaAdmSeguro
        Get
            Return _Cols
        End Get
        Set(value As TRegAseguradoraXCadenaAdmSeguro)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Id is not written because the database assigns it. Fec_Actualizacion is stamped with the
    ''' local Now at insert time rather than taken from _Cols.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _SqlInsert As New TInsert(_Transaccion.Conexion)
            _SqlInsert.Table = "Aseguradora_x_Cadena_AdmSeguro"

            _SqlInsert.Into("Aseguradora_Id", New TValue(_Cols.Aseg_Id))
            _SqlInsert.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            _SqlInsert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _SqlInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _SqlInsert.Into("Comision", New TValue(_Cols.Comision))
            _SqlInsert.Into("Fec_Actualizacion", New TValue(Now))

            ' A failed Execute is turned into an exception so it goes through the same logging
            ' path as any other error.
            If _SqlInsert.Execute Then
                Dim _SqlQuery As New TQuery(_Transaccion.Conexion)
                ' Reads the last identity value produced on this connection's session to get
                ' the key of the row just inserted.
                _SqlQuery.Selected(New TField("@@IDENTITY"))
                If _SqlQuery.Open Then
                    ' The first column of the first row holds the identity value, which becomes
                    ' the new record's Id for later Remove or ListKey calls.
                    _Cols.Id = _SqlQuery.Data.Rows(0)(0)
                End If
                Return True
            Else
                Throw New Exception(_SqlInsert.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only _Cols.Id is used for the delete; every other field in _Cols is ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _SqlDelete As New TDelete(_Transaccion.Conexion)

            _SqlDelete.Table = "Aseguradora_x_Cadena_AdmSeguro"
            _SqlDelete.Where(New TField("Aseguradora_x_Cadena_AdmSeguro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _SqlDelete.Execute Then
                Return True
            Else
                Throw New Exception(_SqlDelete.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row whose key equals _Cols.Id. A missing row is not an error: _Eof is set, _Cols
    ''' is reset and False is returned without logging.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _SqlQuery As New TQuery(_Transaccion.Conexion)

            _SqlQuery.Selected(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id"))
            _SqlQuery.Selected(New TField("A", "Aseguradora_Id"))
            _SqlQuery.Selected(New TField("A", "Cadena_Id"))
            _SqlQuery.Selected(New TField("A", "Cliente_Id"))
            _SqlQuery.Selected(New TField("A", "Usuario_Id"))
            _SqlQuery.Selected(New TField("A", "Comision"))

            _SqlQuery.From(New TFrom("Aseguradora_x_Cadena_AdmSeguro", "A"))
            _SqlQuery.Where(New TField("Aseguradora_x_Cadena_AdmSeguro_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))

            If _SqlQuery.Open Then
                If _SqlQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so it must run only after the new result
                    ' table has been added.
                    Clear()
                    _Data.Tables.Add(_SqlQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(_SqlQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not read; the filter comes from _Cols.Aseg_Id. Columns are aliased (for example Id)
    ''' and Comision is not selected, so these rows do not match the names Record_Load expects, and
    ''' it is not called.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _SqlQuery As New TQuery(_Transaccion.Conexion)

            _SqlQuery.Selected(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id", "Id"))
            _SqlQuery.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            _SqlQuery.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            _SqlQuery.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _SqlQuery.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            _SqlQuery.From(New TFrom("Aseguradora_x_Cadena_AdmSeguro", "A"))
            _SqlQuery.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseg_Id))

            _SqlQuery.OrdenBy(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id"))

            If _SqlQuery.Open Then
                ' For example, RowCount 0 gives _Eof True, but the method still returns True
                ' because the query itself succeeded.
                _Eof = If(_SqlQuery.RowCount <= 0, True, False)
                Clear()

                _Data.Tables.Add(_SqlQuery.Data)
                _MsgError = ""
                ' _Cols is reset after listing, so callers read the results from _Data rather than
                ' from Col.
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(_SqlQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike List, this filters on Param.Id and leaves _Data, _Eof and _Cols untouched. No matches
    ''' gives an empty list, while a failure gives Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAseguradoraXCadenaAdmSeguro)
        Try
            Dim _SqlQuery As New TQuery(_Transaccion.Conexion)
            Dim _Lst As New List(Of TRegAseguradoraXCadenaAdmSeguro)

            _SqlQuery.Selected(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id", "Id"))
            _SqlQuery.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            _SqlQuery.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            _SqlQuery.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            _SqlQuery.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            _SqlQuery.Selected(New TField("A", "Comision"))
            _SqlQuery.From(New TFrom("Aseguradora_x_Cadena_AdmSeguro", "A"))
            _SqlQuery.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            _SqlQuery.OrdenBy(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id"))

            If _SqlQuery.Open Then
                ' Rows is a non-generic collection, so A is typed Object and each A("...") lookup
                ' and assignment is late-bound and converted at run time.
                _Lst = (From A In _SqlQuery.Data.Rows
                        Select New TRegAseguradoraXCadenaAdmSeguro With {
                .Id = A("Id"),
                .Aseg_Id = A("Aseguradora_Id"),
                .Cadena_Id = A("Cadena_Id"),
                .Usuario_Id = A("Usuario_Id"),
                .Cliente_Id = A("Cliente_Id"),
                .Comision = A("Comision")}).ToList
            Else
                Throw New Exception(_SqlQuery.MSG_Error)
            End If

            Return _Lst
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when a row matches the cadena, cliente and aseguradora in _Cols. An error also yields
    ''' False, so callers must check _MsgError to tell "not found" from "failed".
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean
        Try
            Dim _SqlQuery As New TQuery(_Transaccion.Conexion)

            _SqlQuery.Selected(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id"))
            _SqlQuery.From(New TFrom("Aseguradora_x_Cadena_AdmSeguro", "A"))
            _SqlQuery.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena_Id))
            _SqlQuery.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cliente_Id))
            _SqlQuery.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Aseg_Id))

            If _SqlQuery.Open Then
                If _SqlQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_SqlQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ExisteCadenaAsociada")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Despite its name, this filters by Aseg_Id and Cadena_Id, not Cliente_Id. With several
    ''' matches and no ordering, Record_Load copies whichever row comes first, and the rest stay in
    ''' _Data.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean
        Try
            Dim _SqlQuery As New TQuery(_Transaccion.Conexion)

            _SqlQuery.Selected(New TField("A", "Aseguradora_x_Cadena_AdmSeguro_Id"))
            _SqlQuery.Selected(New TField("A", "Aseguradora_Id"))
            _SqlQuery.Selected(New TField("A", "Cadena_Id"))
            _SqlQuery.Selected(New TField("A", "Cliente_Id"))
            _SqlQuery.Selected(New TField("A", "Usuario_Id"))
            _SqlQuery.Selected(New TField("A", "Comision"))

            _SqlQuery.From(New TFrom("Aseguradora_x_Cadena_AdmSeguro", "A"))
            _SqlQuery.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseg_Id))
            _SqlQuery.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If _SqlQuery.Open Then
                If _SqlQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_SqlQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(_SqlQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keys come from the database identity read back in Insert, so no client-side key is generated
    ''' here.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) has at least one row, which both callers check through
    ''' RowCount before calling this. Column names must be the unaliased ones from ListKey and
    ''' ListKey_Cliente.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Aseguradora_x_Cadena_AdmSeguro_Id")
            _Cols.Aseg_Id = .Item("Aseguradora_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' A null Usuario_Id becomes 0. The other columns are assigned directly, so they are
            ' expected to be non-null.
            _Cols.Usuario_Id = IIf(Not IsDBNull(.Item("Usuario_Id")), .Item("Usuario_Id"), 0)
            _Cols.Comision = .Item("Comision")
        End With
    End Sub

End Class
