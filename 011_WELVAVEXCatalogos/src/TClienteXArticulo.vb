' Keeps the client-to-article link table, keyed by company, client and article, and tracks each
' link through a status column. Insert adds a row as "A"; Modify and Remove both set it to "I"
' instead of deleting it. A bulk load must call CargaArchivoInicio first, which marks a client's
' active rows "T", and then CargaArchivoFinal, which turns the rows still marked "T" into "I".
' Every method reads its key values from the shared _Cols record and uses the connection of the
' inherited _Transaccion. Failures are reported through _MsgError and Save_Msg, not by throwing,
' except in GetNext_Identity.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TClienteXArticulo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. It is the key input for Insert, Modify, Remove, the two CargaArchivo
    ''' methods, ListKey and GetNext_Identity, and ListKey also fills it with the row it finds.
    ''' </summary>
    Private _Cols As TRegClienteXArticulo = New TRegClienteXArticulo
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record object, so later calls use the new instance's key
    ''' values.
    ''' </summary>
    Public Property Col As TRegClienteXArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegClienteXArticulo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one link for the company, client and article in _Cols. It always starts as active, with
    ''' the current time as its update stamp, and returns False with _MsgError set when the insert
    ''' fails or throws.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim I As TInsert = New TInsert(_Transaccion.Conexion)
            I.Table = "Cliente_X_Articulo"
            I.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            I.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            I.Into("Articulo_Id", New TValue(_Cols.Articulo_id))
            ' "A" is the active status that List, Lista, List_Cliente and CargaArchivoInicio
            ' filter on, so a new link is visible to them at once.
            I.Into("CxA_Estado", New TValue("A"))
            ' Now is the local clock of the machine running this code, not the database server's
            ' clock.
            I.Into("CxA_Fec_Actualizacion", New TValue(Now))
            If I.Execute Then
                Return True
            Else
                ' A failed execute is not an exception, so the driver's own message is logged and
                ' stored here, and False is returned.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, I.MSG_Error, "Insert")
                _MsgError = I.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes no key or data column. Like Remove, it sets the matching link to "I" and refreshes
    ''' its timestamp, matching on all three key fields in _Cols.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim U As TUpdate = New TUpdate(_Transaccion.Conexion)
            U.Table = "Cliente_X_Articulo"
            U.SetValue("CxA_Estado", New TValue("I"))
            U.SetValue("CxA_Fec_Actualizacion", New TValue(Now))
            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            U.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            U.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            If U.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "Modify")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Soft delete: the row stays in the table with status "I", and the list methods stop returning
    ''' it because they only read "A" rows.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim U As TUpdate = New TUpdate(_Transaccion.Conexion)
            U.Table = "Cliente_X_Articulo"
            U.SetValue("CxA_Estado", New TValue("I"))
            U.SetValue("CxA_Fec_Actualizacion", New TValue(Now))
            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            U.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            U.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            If U.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "Remove")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' First step of a bulk load. It marks every active link of the company and client in _Cols as
    ''' "T" without touching the timestamp, so the links for all of that client's articles are
    ''' affected, not one.
    ''' </summary>
    Public Function CargaArchivoInicio() As Boolean
        Try
            Dim U As TUpdate = New TUpdate(_Transaccion.Conexion)
            U.Table = "Cliente_X_Articulo"
            U.SetValue("CxA_Estado", New TValue("T"))
            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            U.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            ' Only "A" rows change, so rows that are already "I" stay out of the later
            ' CargaArchivoFinal step.
            U.Where(New TField("CxA_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If U.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "CargaArchivoInicio")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Only a thrown exception rolls back the shared transaction. When Execute merely
            ' returns False, nothing is rolled back and the caller decides what to do.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Second step of a bulk load. Every row of the company and client still marked "T" becomes "I"
    ''' with a new timestamp. Without a prior CargaArchivoInicio there are no "T" rows, and the
    ''' update matches nothing.
    ''' </summary>
    Public Function CargaArchivoFinal() As Boolean
        Try
            Dim U As TUpdate = New TUpdate(_Transaccion.Conexion)
            U.Table = "Cliente_X_Articulo"
            U.SetValue("CxA_Estado", New TValue("I"))
            U.SetValue("CxA_Fec_Actualizacion", New TValue(Now))
            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            U.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            U.Where(New TField("CxA_Estado"), OperadoresFiltros.Igual, New TValue("T"))
            If U.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "CargaArchivoFinal")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one link by its full key, whatever its status, so an inactive "I" row is found too.
    ''' On a hit, _Data holds the result and _Cols is loaded from its first row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Cliente_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.From(New TFrom("Cliente_X_Articulo", "A", True))
            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so that Record_Load, which reads table 0, sees
                    ' this query's rows and not an older result.
                    Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match is reported as False with _Eof set and _Cols reset, the same return
                    ' value as a query failure, so callers must check _MsgError to tell the two
                    ' apart.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists a client's active links with each article's name, leaving the rows in _Data. It
    ''' returns True even when nothing matches; _Eof then tells that the result is empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Q.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Q.Selected(New TField("A", "Articulo_Id", "Id"))
            Q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Q.From(New TFrom("Cliente_X_Articulo", "A", True))
            Q.From(New TFrom("Articulo", "B", True))
            ' Inner join on company and article id, so a link whose article has no row in Articulo
            ' is left out.
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Q.Where(New TField("A", "CxA_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            ' A non-empty Identificacion narrows the list to that one article. Otherwise a
            ' Parecido condition with the literal value "''" is added instead.
            If Param.Identificacion <> "" Then
                Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Identificacion))
            Else
                Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue("''"))
            End If

            If Q.Open Then
                _Eof = Q.RowCount <= 0
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                ' _Cols is reset because a list result does not load a current record, unlike
                ' ListKey.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same query as List but returns the rows as new records instead of filling _Data. No
    ''' rows gives an empty list, and a failure gives Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegClienteXArticulo)
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
            Dim R As List(Of TRegClienteXArticulo) = New List(Of TRegClienteXArticulo)
            Q.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Q.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Q.Selected(New TField("A", "Articulo_Id", "Id"))
            Q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Q.From(New TFrom("Cliente_X_Articulo", "A", True))
            Q.From(New TFrom("Articulo", "B", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Q.Where(New TField("A", "CxA_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If Param.Identificacion <> "" Then
                Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Identificacion))
            Else
                Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue("''"))
            End If

            If Q.Open Then
                ' The aliases Id and Nombre from the select list are read here. The article name
                ' column, Nombre, is stored in the record's Cliente_Nombre.
                R = (From A In Q.Data.Rows Select New TRegClienteXArticulo With {
                .Emp_Id = A("Emp_Id"),
                .Cliente_Id = A("Cliente_Id"),
                .Articulo_id = A("Id"),
                .Cliente_Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(Q.MSG_Error)
            End If
            Return R
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the active link for one exact company, client and article (Param.Articulo), with no
    ''' join to Articulo. An empty list means there is no active link; Nothing means the query
    ''' failed.
    ''' </summary>
    Public Function List_Cliente(ByVal Param As ParamFilter) As List(Of TRegClienteXArticulo)
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
            Dim R As List(Of TRegClienteXArticulo) = New List(Of TRegClienteXArticulo)
            Q.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Q.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Q.Selected(New TField("A", "Articulo_Id", "Id"))
            Q.From(New TFrom("Cliente_X_Articulo", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Q.Where(New TField("A", "CxA_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If Q.Open Then
                R = (From A In Q.Data.Rows Select New TRegClienteXArticulo With {
                .Emp_Id = A("Emp_Id"),
                .Cliente_Id = A("Cliente_Id"),
                .Articulo_id = A("Id")}).ToList
            Else
                Throw New Exception(Q.MSG_Error)
            End If
            Return R
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requires _Data to hold at least one table with one row. ListKey only calls it after a
    ''' non-empty result has been added, and any further rows are ignored.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim R As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = R("Emp_Id")
        _Cols.Cliente_Id = R("Cliente_Id")
        _Cols.Articulo_id = R("Articulo_Id")
        R = Nothing
    End Sub

    ''' <summary>
    ''' Next article id for the company and client in _Cols. For example, if that client's highest
    ''' Articulo_Id is 41, the result is 42. The maximum is taken over rows of every status, so ids
    ''' of inactive links are not reused.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "Articulo_Id"), "Maximo"))
        Q.From(New TFrom("Cliente_X_Articulo", "A", True))

        Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Q.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))

        If Q.Open Then
            ' MAX over no rows comes back as NULL, so the first id is 1.
            If IsDBNull(Q.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Unlike the other methods, there is no catch here, so a failed query reaches the
            ' caller as an exception.
            Throw New Exception(Q.MSG_Error)
        End If
    End Function

End Class
