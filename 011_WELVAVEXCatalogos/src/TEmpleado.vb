' Maps the Empleado table to an employee record for inserts, updates, deletes and lookups, using
' the TQuery, TInsert, TUpdate and TDelete builders on the inherited transaction's connection.
' Insert, Modify and Remove take their values from the TRegEmpleado held in Col. ListKey and
' Valida_Empleado fill that same record through Record_Load, so a caller sets Col, calls a method,
' then reads Col back; Insert also stores the new Id there. The listing methods replace the
' inherited _Data with the query's table, set _Eof and leave Col reset. Failures return False or
' Nothing with the text in _MsgError, and most are also logged through MENSAJES.Metodos.Save_Msg.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Collections.Generic

''' <summary>
''' Employee catalog manager; it relies on the inherited _Transaccion, _Data, _Eof and _MsgError
''' members and on Clear, rather than declaring its own state beyond the record.
''' </summary>
Public Class TEmpleado
    Inherits TManagerTable

    ''' <summary>
    ''' Current employee record: the source of values for Insert, Modify and Remove, and the target
    ''' that Record_Load fills. Replacing it through Col swaps the whole record those methods will
    ''' use.
    ''' </summary>
    Private _Cols As TRegEmpleado = New TRegEmpleado()

    ''' <summary>
    ''' The connection is handed to the base class, and every method later reaches it through
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEmpleado
        Get
            Return Me._Cols
        End Get
        Set(ByVal Value As TRegEmpleado)
            Me._Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            'Validacion
            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            ' Duplicate check: a row with the same Empleado_Identificador stops the insert with a
            ' readable message before any Id is computed.
            Tbl.Selected(New TField("A", "Empleado_Id"))
            Tbl.From(New TFrom("Empleado", "A", True))
            Tbl.Where(New TField("A", "Empleado_Identificador"), OperadoresFiltros.Igual, New TValue(_Cols.Empleado_Identificador))
            If Tbl.Open Then
                If Tbl.RowCount > 0 Then
                    _MsgError = "Ya existe un empleado con el identificador " & _Cols.Empleado_Identificador
                    Return False
                End If
            End If

            Dim Tbl2 As TInsert = New TInsert(Me._Transaccion.Conexion)
            Tbl2.Table = "Empleado"

            ' The Id is computed as MAX(Empleado_Id)+1 and written back into Col, so after a
            ' successful insert the caller can read the new key from Col.Empleado_Id.
            _Cols.Empleado_Id = GetNext_Identity()

            Tbl2.Into("Empleado_Id", New TValue(_Cols.Empleado_Id))
            Tbl2.Into("Empleado_Identificador", New TValue(_Cols.Empleado_Identificador))
            Tbl2.Into("Empleado_Nombre", New TValue(_Cols.Nombre))
            Tbl2.Into("Empleado_Registro_Huella_Obligatorio", New TValue(_Cols.Registro_Huella_Obligatorio))

            If Tbl2.Execute() Then
                Return True
            Else
                ' The builder's message is logged with the method name and also copied to
                ' _MsgError for the caller.
                MENSAJES.Metodos.Save_Msg(Me, Tbl2.MSG_Error, "Insert")
                _MsgError = Tbl2.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception ends here and becomes False, including one thrown by GetNext_Identity
            ' when its MAX query fails.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose Empleado_Id matches Col and leaves the Id itself unchanged.
    ''' Emp_Fecha_Actualizacion gets the application clock (Now), while the fingerprint methods pass
    ''' GetDate() as a TField.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Tbl2 As TUpdate = New TUpdate(Me._Transaccion.Conexion)
            Tbl2.Table = "Empleado"

            Tbl2.SetValue("Empleado_Identificador", New TValue(_Cols.Empleado_Identificador))
            Tbl2.SetValue("Empleado_Nombre", New TValue(_Cols.Nombre))
            Tbl2.SetValue("Empleado_Registro_Huella_Obligatorio", New TValue(_Cols.Registro_Huella_Obligatorio))
            Tbl2.SetValue("Emp_Fecha_Actualizacion", New TValue(Now))

            Tbl2.Where(New TField("Empleado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empleado_Id))

            If Tbl2.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl2.MSG_Error, "Modify")
                _MsgError = Tbl2.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Col.Empleado_Id alone, so Col must already hold the key, for example after
    ''' ListKey or Valida_Empleado.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Tbl As TDelete = New TDelete(Me._Transaccion.Conexion)
            Tbl.Table = "Empleado"
            Tbl.Where(New TField("Empleado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empleado_Id))

            If Tbl.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Remove")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one employee by Col.Empleado_Id into both _Data and Col. When no row matches it
    ''' returns False with "No hay datos" and a reset Col, so False does not always mean a database
    ''' error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)

            Tbl.Selected(New TField("A", "Empleado_Id"))
            Tbl.Selected(New TField("A", "Empleado_Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Nombre"))
            ' Aliased to Huella_Obligatorio because Record_Load reads that name; the other three
            ' columns keep the real names that Record_Load also expects.
            Tbl.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio", "Huella_Obligatorio"))

            Tbl.From(New TFrom("Empleado", "A", True))
            Tbl.Where(New TField("A", "Empleado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empleado_Id))

            If Tbl.Open() Then
                If Tbl.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so Record_Load reads this result
                    ' as table 0.
                    Clear()
                    _Data.Tables.Add(Tbl.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()

                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "ListKey")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ListKey, an empty result still returns True, and callers tell it apart through _Eof.
    ''' Col is reset rather than loaded, and the columns are aliased Id, Nombre, Identificador and
    ''' Huella_Obligatorio.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            Tbl.Selected(New TField("A", "Empleado_Id", "Id"))
            Tbl.Selected(New TField("A", "Empleado_Nombre", "Nombre"))
            Tbl.Selected(New TField("A", "Empleado_Identificador", "Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio", "Huella_Obligatorio"))

            Tbl.From(New TFrom("Empleado", "A", True))

            ' Filter choice: TParam.Id matches one key exactly and TParam.Nombre applies Parecido
            ' to the name. Any other TipoFiltro adds no Where, so every employee is returned.
            If Param.TipoFiltro = TParam.Id Then
                Tbl.Where(New TField("A", "Empleado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Tbl.Where(New TField("A", "Empleado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Tbl.Open() Then
                _Eof = (Tbl.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tbl.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "List")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Lista de Empleados
    Public Function Lista(Param As ParamFilter) As List(Of TRegEmpleado)

        ' Runs the same query and filters as List, but maps the rows into new TRegEmpleado objects
        ' and leaves _Data, _Eof and Col unchanged. An empty result gives an empty list, while a
        ' failure gives Nothing, so callers must test for Nothing before using Count.
        Try

            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            Dim List As List(Of TRegEmpleado) = New List(Of TRegEmpleado)


            Tbl.Selected(New TField("A", "Empleado_Id", "Id"))
            Tbl.Selected(New TField("A", "Empleado_Nombre", "Nombre"))
            Tbl.Selected(New TField("A", "Empleado_Identificador", "Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio", "Huella_Obligatorio"))

            Tbl.From(New TFrom("Empleado", "A", True))

            If Param.TipoFiltro = TParam.Id Then
                Tbl.Where(New TField("A", "Empleado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Tbl.Where(New TField("A", "Empleado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Tbl.Open Then

                ' Each row's aliased columns are assigned directly into a new record, and ToList
                ' runs the query once over Tbl.Data.Rows.
                List = (From DataRowItem In Tbl.Data.Rows
                        Select New TRegEmpleado() With {
                            .Empleado_Id = DataRowItem("Id"),
                            .Nombre = DataRowItem("Nombre"),
                            .Empleado_Identificador = DataRowItem("Identificador"),
                            .Registro_Huella_Obligatorio = DataRowItem("Huella_Obligatorio")
                                   }).ToList


            Else
                ' Thrown so that the shared Catch logs the message and returns Nothing.
                Throw New Exception(Tbl.MSG_Error)
            End If

            Return List

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Name search that fills _Data without loading Col. It returns True only when at least one row
    ''' matches. An empty result returns False with an empty _MsgError, which tells it apart from a
    ''' query error that sets a message.
    ''' </summary>
    Public Function Lista_x_Nombre(ByVal pNombre As String) As Boolean
        Dim Lista As New List(Of TRegSegUsuario)
        Try
            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            Tbl.Selected(New TField("A", "Empleado_Id"))
            Tbl.Selected(New TField("A", "Empleado_Nombre"))
            Tbl.Selected(New TField("A", "Empleado_Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio"))
            Tbl.From(New TFrom("Empleado", "A", True))
            Tbl.Where(New TField("A", "Empleado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pNombre))

            If Tbl.Open Then
                If Tbl.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Tbl.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Lista_x_Nombre")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Eliminar Huellas del Empleado
    Public Function Eliminar_Empleado_Huellas(ByVal pEmpleado_Id As Integer) As Boolean
        ' Sets both fingerprint columns to empty strings for the employee given by the parameter,
        ' not by Col, and stamps Emp_Fecha_Actualizacion with GetDate() passed as a TField.
        Try


            Dim Tbl As New TUpdate(Me._Transaccion.Conexion)

            With Tbl

                .Table = "Empleado"
                .SetValue("Empleado_Huella1", New TValue(""))
                .SetValue("Empleado_Huella2", New TValue(""))
                .SetValue("Emp_Fecha_Actualizacion", New TField("", "GetDate()"))
                .Where(New TField("Empleado_Id"), OperadoresFiltros.Igual, New TValue(pEmpleado_Id))


                If .Execute() Then
                    Return True
                Else
                    ' Thrown with the method name as a prefix, so the Catch logs and stores a
                    ' message that names this method.
                    Throw New Exception("Eliminar_Empleado_Huellas: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    'Actualizar Huellas del Empleado
    Public Function Actualizar_Empleado_Huellas(ByVal pEmpleado_Id As Integer, ByVal pHuella1 As String, ByVal pHuella2 As String) As Boolean
        ' Writes both fingerprint strings for the employee given by the parameter. On failure it
        ' only sets _MsgError and makes no call to Save_Msg.
        Try


            Dim Tbl As New TUpdate(Me._Transaccion.Conexion)


            Tbl.Table = "Empleado"
            Tbl.SetValue("Empleado_Huella1", New TValue(pHuella1))
            Tbl.SetValue("Empleado_Huella2", New TValue(pHuella2))
            Tbl.SetValue("Emp_Fecha_Actualizacion", New TField("", "GetDate()"))
            Tbl.Where(New TField("Empleado_Id"), OperadoresFiltros.Igual, New TValue(pEmpleado_Id))

            If Tbl.Execute() Then
                Return True
            Else
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads every employee ordered by name ascending, with the fingerprint columns aliased Huella1
    ''' and Huella2 and no filter applied. It returns True even when the table is empty, sets _Eof
    ''' accordingly and resets Col.
    ''' </summary>
    Public Function Lista_Empleados_Huella() As Boolean
        Try
            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)

            Tbl.Selected(New TField("A", "Empleado_Id", "Id"))
            Tbl.Selected(New TField("A", "Empleado_Identificador", "Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Nombre", "Nombre"))
            Tbl.Selected(New TField("A", "Empleado_Huella1", "Huella1"))
            Tbl.Selected(New TField("A", "Empleado_Huella2", "Huella2"))


            Tbl.From(New TFrom("Empleado", "A", True))
            Tbl.OrdenBy(New TField("A", "Empleado_Nombre"), TipoOrden.Ascendente)

            If Tbl.Open() Then
                _Eof = (Tbl.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tbl.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Lista_Empleados_Huella")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up by Col.Empleado_Identificador rather than by Id. On a match it overwrites Col with
    ''' the stored row through Record_Load, which makes the Id known. Zero rows return False with
    ''' "No hay datos".
    ''' </summary>
    Public Function Valida_Empleado() As Boolean
        Try

            Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)
            Tbl.Selected(New TField("A", "Empleado_Id"))
            Tbl.Selected(New TField("A", "Empleado_Identificador"))
            Tbl.Selected(New TField("A", "Empleado_Nombre"))
            Tbl.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio", "Huella_Obligatorio"))

            Tbl.From(New TFrom("Empleado", "A", True))
            Tbl.Where(New TField("A", "Empleado_Identificador"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empleado_Identificador))

            If Tbl.Open() Then
                If Tbl.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Tbl.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Valida_Empleado")
                _MsgError = Tbl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data table 0 into Col. It needs a non-empty result with the columns
    ''' Empleado_Id, Empleado_Identificador, Empleado_Nombre and Huella_Obligatorio, which is why
    ''' ListKey and Valida_Empleado check RowCount before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Empleado_Id = .Item("Empleado_Id")
            _Cols.Empleado_Identificador = .Item("Empleado_Identificador")
            ' A null name becomes an empty string; the other three columns are assigned as stored.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Empleado_Nombre")), .Item("Empleado_Nombre"), "")
            _Cols.Registro_Huella_Obligatorio = .Item("Huella_Obligatorio")
        End With
    End Sub


    ''' <summary>
    ''' Returns one more than the current maximum Empleado_Id: with ids 3, 7 and 41, MAX gives 41
    ''' and the result is 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tbl As TQuery = New TQuery(_Transaccion.Conexion)

        Tbl.Selected(New TMax(New TField("A", "Empleado_Id"), "Maximo"))
        Tbl.From(New TFrom("Empleado", "A", True))
        If Tbl.Open Then
            ' MAX over an empty table yields one row holding DBNull, so the first employee gets Id
            ' 1.
            If IsDBNull(Tbl.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Tbl.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Not caught here; the exception reaches Insert's Catch, which logs and reports the
            ' message.
            Throw New Exception(Tbl.MSG_Error)
        End If
    End Function

End Class
