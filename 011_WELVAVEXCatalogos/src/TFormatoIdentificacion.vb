' Manages the identification-format records of the formato_identificacion table for one company,
' on the connection of the inherited transaction. Each operation reads its keys and values from
' the shared _Cols record. Insert and Modify write that record after checking that no other format
' of the same company uses its interface code, Remove deletes it unless a tax identification row
' points at its Id, and ListKey fills it back from the database through Record_Load. List and
' Lista run the same filtered search: List leaves the rows in the inherited _Data set, and Lista
' returns typed objects. Failures are not thrown to callers but stored in _MsgError, logged
' through Save_Msg, and reported as False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos


Public Class TFormatoIdentificacion
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. It is the input for every write and key lookup and the output of ListKey, so
    ''' replacing it through Col changes what the next operation acts on.
    ''' </summary>
    Private _Cols As New TRegFormatoIdentificacion
    ''' <summary>
    ''' Receives the tables produced by Lista and is kept apart from the inherited _Data.
    ''' </summary>
    Private _Datos As New DataSet

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegFormatoIdentificacion
        Get
            Return _Cols
        End Get
        Set(value As TRegFormatoIdentificacion)
            _Cols = value
        End Set
    End Property

    Public Property Datos As DataSet
        Get
            Return _Datos
        End Get
        Set(value As DataSet)
            _Datos = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the row is written. The Id comes from GetNext_Identity, so a caller
    ''' sets Emp_Id and the data fields, and after success _Cols.Id holds the new key. For example,
    ''' with Ids 1 to 4 already stored for the company, the new row gets 5.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The Id is assigned before the duplicate check, so an Id left from a loaded record does
            ' not exclude that record from the check. Any Id already set on _Cols is overwritten here.
            _Cols.Id = GetNext_Identity()
            ' Because the new Id is above every stored Id of the company, the Id exclusion in the
            ' check removes nothing, and any row with the same interface code causes the
            ' rejection.
            If Me.ListKey_Existe_Codigo_Interfaz() Then
                Throw New Exception("El código de interfaz ya está registrado, verifique este dato.")
            End If
            Dim m_Insert As New TInsert(_Transaccion.Conexion)

            m_Insert.Table = "formato_identificacion"
            m_Insert.Into("Emp_id", New TValue(_Cols.Emp_Id))
            m_Insert.Into("Formato_id", New TValue(_Cols.Id))
            m_Insert.Into("Formato_Nombre", New TValue(_Cols.Nombre))
            m_Insert.Into("Formato_Codigo_Interfaz", New TValue(_Cols.CodigoInterfaz))
            m_Insert.Into("Formato_Dato", New TValue(_Cols.Dato))
            m_Insert.Into("Formato_Extranjero", New TValue(_Cols.Extranjero))
            ' The update timestamp is taken from TGetDate, not from _Cols.Fec_Actualiza, so that
            ' field is ignored on writes.
            m_Insert.Into("Formato_Fec_Actualiza", New TGetDate)
            m_Insert.Into("Formato_Validar_API", New TValue(_Cols.ValidarAPI))
            ' A failed execute is reported the same way as an exception: it is logged, copied to
            ' _MsgError, and answered with False.
            If m_Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, m_Insert.MSG_Error, "Insert")
                _MsgError = m_Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row keyed by _Cols.Emp_Id and _Cols.Id. Those two keys
    ''' are only used to find the row and are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Here the Id exclusion matters: the row being edited keeps its own interface code
            ' without counting as a duplicate, while another format with that code blocks the
            ' update.
            If Me.ListKey_Existe_Codigo_Interfaz() Then
                Throw New Exception("El código de interfaz ya está registrado, verifique este dato.")
            End If
            Dim m_Update = New TUpdate(_Transaccion.Conexion)
            m_Update.Table = "Formato_Identificacion"
            m_Update.SetValue("Formato_Nombre", New TValue(_Cols.Nombre))
            m_Update.SetValue("Formato_Dato", New TValue(_Cols.Dato))
            m_Update.SetValue("Formato_Codigo_Interfaz", New TValue(_Cols.CodigoInterfaz))
            m_Update.SetValue("Formato_Extranjero", New TValue(_Cols.Extranjero))
            m_Update.SetValue("Formato_Fec_Actualiza", New TGetDate)
            m_Update.SetValue("Formato_Validar_API", New TValue(_Cols.ValidarAPI))
            m_Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            m_Update.Where(New TField("Formato_id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If m_Update.Execute Then
                Return True
            Else
                Save_Msg(Me, m_Update.MSG_Error, "Update")
                _MsgError = m_Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row keyed by _Cols.Emp_Id and _Cols.Id and refuses when the format is
    ''' referenced. The refusal message reaches the caller through _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete = New TDelete(_Transaccion.Conexion)
            ' The usage check runs before any delete is attempted, so a referenced format is left
            ' untouched.
            If Me.Formato_En_Uso Then
                Throw New Exception("Formato de identificación ya está siendo utilizado en un dato tributario, no es posible eliminarlo.")
            End If
            Delete.Table = "Formato_Identificacion"
            Delete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Delete.Where(New TField("Formato_id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads one format by the company and Id already set in _Cols and copies it into _Cols. When
    ''' no row matches, it returns False with "No hay datos" and an initialized _Cols, so callers
    ''' tell a missing record from a loaded one by the result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim m_Sql As New TQuery(_Transaccion.Conexion)
            m_Sql.Selected(New TField("A", "Emp_id"))
            m_Sql.Selected(New TField("A", "Formato_id"))
            m_Sql.Selected(New TField("A", "Formato_Nombre"))
            m_Sql.Selected(New TField("A", "Formato_Fec_Actualiza"))
            m_Sql.Selected(New TField("A", "Formato_Dato"))
            m_Sql.Selected(New TField("A", "Formato_Codigo_Interfaz"))
            m_Sql.Selected(New TField("A", "Formato_Extranjero"))
            m_Sql.Selected(New TField("A", "Formato_Validar_API"))
            m_Sql.From(New TFrom("Formato_Identificacion", "A"))
            m_Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            m_Sql.Where(New TField("A", "Formato_id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If m_Sql.Open Then
                If m_Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added because Record_Load reads the first
                    ' table of _Data, and an earlier result left there would be read instead.
                    Me.Clear()
                    _Data.Tables.Add(m_Sql.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, m_Sql.MSG_Error, "ListKey")
                _MsgError = m_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the matching formats of Param.Empresa, ordered by name, with columns
    ''' renamed Id, Nombre and ValidarAPI. TipoFiltro chooses an exact Id match or a Parecido match
    ''' on the name; any other value returns every format of the company.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim m_Sql As New TQuery(_Transaccion.Conexion)
            m_Sql.Selected(New TField("A", "Formato_id", "Id"))
            m_Sql.Selected(New TField("A", "Formato_Nombre", "Nombre"))
            m_Sql.Selected(New TField("A", "Formato_Validar_API", "ValidarAPI"))
            m_Sql.From(New TFrom("Formato_Identificacion", "A"))
            m_Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                m_Sql.Where(New TField("A", "Formato_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                m_Sql.Where(New TField("A", "Formato_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            m_Sql.OrdenBy(New TField("A", "Formato_Nombre"))
            If m_Sql.Open Then
                ' An empty result still returns True; _Eof is what signals that no rows came back.
                _Eof = If(m_Sql.RowCount > 0, False, True)
                Me.Clear()
                _Data.Tables.Add(m_Sql.Data)
                _MsgError = ""
                ' _Cols is reset because this result is a list that Record_Load could not read:
                ' its columns carry the aliases, not the table column names.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, m_Sql.MSG_Error, "List")
                _MsgError = m_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same search as List but returns typed records built from the rows. On failure it
    ''' returns Nothing, which differs from the empty list given when nothing matches.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegFormatoIdentificacion)
        Try
            Dim _Lista As New List(Of TRegFormatoIdentificacion)
            Dim m_Sql As New TQuery(_Transaccion.Conexion)
            m_Sql.Selected(New TField("A", "Formato_id", "Id"))
            m_Sql.Selected(New TField("A", "Formato_Nombre", "Nombre"))
            m_Sql.Selected(New TField("A", "Formato_Extranjero", "Extranjero"))
            m_Sql.Selected(New TField("A", "Formato_Validar_API", "ValidarAPI"))
            m_Sql.From(New TFrom("Formato_Identificacion", "A"))
            m_Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                m_Sql.Where(New TField("A", "Formato_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                m_Sql.Where(New TField("A", "Formato_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            m_Sql.OrdenBy(New TField("A", "Formato_Nombre"))
            If m_Sql.Open Then
                ' Only Id, Nombre and Extranjero are copied into each object; ValidarAPI stays
                ' available in the table added to Datos below.
                _Lista = (From A In m_Sql.Data.Rows
                          Select New TRegFormatoIdentificacion With {
                              .Id = A("Id"),
                              .Nombre = A("Nombre"),
                              .Extranjero = A("Extranjero")
                          }).ToList
                ' The table is appended to _Datos, not to the inherited _Data, so List results and
                ' the record loaded by ListKey are not disturbed.
                _Datos.Tables.Add(m_Sql.Data)
            Else
                Throw New Exception(m_Sql.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols. It expects the unaliased
    ''' columns that ListKey selects and at least one row, which ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_id")
            _Cols.Id = .Item("Formato_id")
            _Cols.Nombre = .Item("Formato_Nombre")
            _Cols.Dato = .Item("Formato_Dato")
            _Cols.Extranjero = .Item("Formato_Extranjero")
            _Cols.Fec_Actualiza = .Item("Formato_Fec_Actualiza")
            _Cols.CodigoInterfaz = .Item("Formato_Codigo_Interfaz")
            _Cols.ValidarAPI = .Item("Formato_Validar_API")
        End With
    End Sub

    ''' <summary>
    ''' Gives the next Id within the company as the largest stored Formato_id plus one. MAX returns
    ''' DBNull when the company has no formats, which gives 1. A query failure is thrown, so Insert
    ''' reports it through its own Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim NextID As New TQuery(_Transaccion.Conexion)
        NextID.Selected(New TMax(New TField("A", "Formato_id"), "Maximo"))
        NextID.From(New TFrom("Formato_Identificacion", "A"))
        NextID.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If NextID.Open Then
            If IsDBNull(NextID.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return NextID.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(NextID.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Returns True when another format of the same company, one whose Id differs from _Cols.Id,
    ''' already has _Cols.CodigoInterfaz. Errors are rethrown so the calling Insert or Modify
    ''' records them.
    ''' </summary>
    Private Function ListKey_Existe_Codigo_Interfaz() As Boolean
        Try
            Dim Sql_Select As New TQuery(_Transaccion.Conexion)
            Sql_Select.Selected(New TField("A", "Formato_Codigo_Interfaz"))
            Sql_Select.From(New TFrom("formato_identificacion", "A"))
            Sql_Select.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql_Select.Where(New TField("Formato_id"), OperadoresFiltros.Diferente, New TValue(_Cols.Id))
            Sql_Select.Where(New TField("Formato_Codigo_Interfaz"), OperadoresFiltros.Igual, New TValue(_Cols.CodigoInterfaz))
            If Sql_Select.Open Then
                If Sql_Select.RowCount > 0 Then
                    'Datos existe
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(Sql_Select.MSG_Error)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any row of FE_Identificacion_Tributaria has _Cols.Id in
    ''' Identificacion_Formato. Errors propagate to the Catch in Remove.
    ''' </summary>
    Private Function Formato_En_Uso() As Boolean
        Try
            Dim Sql_Select As New TQuery(_Transaccion.Conexion)
            Sql_Select.Selected(New TField("A", "Identificacion_Id"))
            Sql_Select.From(New TFrom("FE_Identificacion_Tributaria", "A"))
            Sql_Select.Where(New TField("A", "Identificacion_Formato"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Sql_Select.Open Then
                If Sql_Select.RowCount > 0 Then
                    'Datos existe
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(Sql_Select.MSG_Error)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
