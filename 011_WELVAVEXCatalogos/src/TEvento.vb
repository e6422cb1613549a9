' Maps the Evento_Encabezado table onto a single-record buffer, _Cols, keyed by Emp_id plus
' Evento_id. Callers fill Col, then insert, update or delete through statements built on the
' inherited _Transaccion connection. ListKey reads one row back into the buffer through
' Record_Load. The listing queries instead leave a result table in the inherited _Data set and
' reset the buffer, with _Eof telling whether any rows came back. Failures return False with the
' text in _MsgError, except in GetNext_Identity, which throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' Table manager for event headers: it holds the current record in _Cols and relies on the base
''' class for _Transaccion, _Data, _Eof, _MsgError and Clear.
''' </summary>
Public Class TEvento
    Inherits TManagerTable

#Region " Constructors & Destructors "
    ''' <summary>
    ''' The connection is only handed to the base class; every statement below reaches it through
    ''' _Transaccion.Conexion, so that must be usable before any method runs.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region " Public Properties "
    ''' <summary>
    ''' The record buffer shared by every method: the write methods read their values from it,
    ''' ListKey fills it, and the listing methods reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegEvento
    ''' <summary>
    ''' Replacing the buffer through this setter changes what every later Insert, Modify, Remove or
    ''' query filter uses, since they all read _Cols directly.
    ''' </summary>
    Public Property Col() As TRegEvento
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEvento)
            _Cols = Value
        End Set
    End Property
    Private _Usuario As TRegSegUsuario
    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As TRegSegUsuario)
            _Usuario = Value
        End Set
    End Property
#End Region

#Region "Metodos tablas "
    Public Overrides Function Insert() As Boolean
        ' Builds one INSERT from the buffer as it stands, including Evento_id and the audit
        ' columns, so the caller must set every field, the key included, before calling.
        Try
            ' Proceso de insercion de un registro            
            Dim Stm As New TInsert(_Transaccion.Conexion)
            ' Nombre de la tabla
            Stm.Table = "Evento_Encabezado"

            ' Campos y valores para insertar
            Stm.Into("Emp_id", New TValue(_Cols.Emp_id))
            ' Evento_id is written as given; this method does not call GetNext_Identity, so any
            ' new number has to be in _Cols already.
            Stm.Into("Evento_id", New TValue(_Cols.Evento_id))
            Stm.Into("Evento_Tipo_id", New TValue(_Cols.Evento_Tipo_id))
            Stm.Into("Cliente_id", New TValue(_Cols.Cliente_id))
            Stm.Into("Evento_Cliente_Nombre", New TValue(_Cols.Cliente_Nombre))
            Stm.Into("Evento_Cliente_Identificacion", New TValue(_Cols.Evento_Cliente_Identificacion))
            Stm.Into("Evento_Descripcion", New TValue(_Cols.Descripcion))
            Stm.Into("Evento_Cliente_Email", New TValue(_Cols.Cliente_Email))
            Stm.Into("Evento_Cliente_Telefono_Movil", New TValue(_Cols.Cliente_Telefono_Movil))
            Stm.Into("Evento_Cliente_Telefono_Casa", New TValue(_Cols.Cliente_Telefono_Casa))
            Stm.Into("Evento_Cliente_Telefono_Fax", New TValue(_Cols.Cliente_Telefono_Fax))
            Stm.Into("Evento_Cliente_Telefono_Trabajo", New TValue(_Cols.Cliente_Telefono_Trabajo))
            Stm.Into("Evento_Cliente_Telefono_Trabajo_Ext", New TValue(_Cols.Cliente_Telefono_Trabajo_Ext))
            Stm.Into("Evento_Fecha", New TValue(_Cols.Fecha))
            Stm.Into("Evento_Estado", New TValue(_Cols.Estado))
            Stm.Into("Suc_id_Crea", New TValue(_Cols.Suc_id_Crea))
            Stm.Into("Usuario_id_Crea", New TValue(_Cols.Usuario_id_Crea))
            Stm.Into("Evento_Fecha_Creacion", New TValue(_Cols.Fecha_Creacion))
            Stm.Into("Suc_id_Actualiza", New TValue(_Cols.Suc_id_Actualiza))
            Stm.Into("Usuario_id_Actualiza", New TValue(_Cols.Usuario_id_Actualiza))
            Stm.Into("Evento_Fecha_Actualizacion", New TValue(_Cols.Fecha_Actualizacion))

            ' Se ejecuta el insert dentro de una transaccion
            If Stm.Execute() Then
                Return True
            Else
                ' A statement that fails to run does not throw: its message is logged and kept in
                ' _MsgError, and the caller only sees False.
                Save_Msg(Me, Stm.MSG_Error, "Insert")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        ' Overwrites every non-key column of the matching row with the buffer's values, so fields
        ' the caller did not fill are written as whatever Initialize or the last ListKey left
        ' there.
        Try
            ' Proceso de modificacion de un registro 
            Dim Stm As New TUpdate(_Transaccion.Conexion)
            ' Nombre de la tabla
            Stm.Table = "Evento_Encabezado"

            ' Campos y valores para actualizar
            Stm.SetValue("Evento_Tipo_id", New TValue(_Cols.Evento_Tipo_id))
            Stm.SetValue("Cliente_id", New TValue(_Cols.Cliente_id))
            Stm.SetValue("Evento_Cliente_Nombre", New TValue(_Cols.Cliente_Nombre))
            Stm.SetValue("Evento_Cliente_Identificacion", New TValue(_Cols.Evento_Cliente_Identificacion))
            Stm.SetValue("Evento_Descripcion", New TValue(_Cols.Descripcion))
            Stm.SetValue("Evento_Cliente_Email", New TValue(_Cols.Cliente_Email))
            Stm.SetValue("Evento_Cliente_Telefono_Movil", New TValue(_Cols.Cliente_Telefono_Movil))
            Stm.SetValue("Evento_Cliente_Telefono_Casa", New TValue(_Cols.Cliente_Telefono_Casa))
            Stm.SetValue("Evento_Cliente_Telefono_Fax", New TValue(_Cols.Cliente_Telefono_Fax))
            Stm.SetValue("Evento_Cliente_Telefono_Trabajo", New TValue(_Cols.Cliente_Telefono_Trabajo))
            Stm.SetValue("Evento_Cliente_Telefono_Trabajo_Ext", New TValue(_Cols.Cliente_Telefono_Trabajo_Ext))
            Stm.SetValue("Evento_Fecha", New TValue(_Cols.Fecha))
            Stm.SetValue("Evento_Estado", New TValue(_Cols.Estado))
            ' The creation columns are rewritten too, so they must still hold the loaded values
            ' (for example from ListKey) or the stored creation data changes.
            Stm.SetValue("Suc_id_Crea", New TValue(_Cols.Suc_id_Crea))
            Stm.SetValue("Usuario_id_Crea", New TValue(_Cols.Usuario_id_Crea))
            Stm.SetValue("Evento_Fecha_Creacion", New TValue(_Cols.Fecha_Creacion))
            Stm.SetValue("Suc_id_Actualiza", New TValue(_Cols.Suc_id_Actualiza))
            Stm.SetValue("Usuario_id_Actualiza", New TValue(_Cols.Usuario_id_Actualiza))
            Stm.SetValue("Evento_Fecha_Actualizacion", New TValue(_Cols.Fecha_Actualizacion))
            ' Emp_id and Evento_id form the row key here and are only used as filters, never set,
            ' so an update cannot move a row to another key.
            Stm.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Stm.Where(New TField("Evento_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_id))
            ' Se ejecuta el update dentro de una transaccion
            If Stm.Execute() Then
                Return True
            Else
                Save_Msg(Me, Stm.MSG_Error, "Update")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        ' Deletes by the same two-column key as Modify; no other field of the buffer matters.
        Try
            ' Proceso de eliminacion de un registro 
            Dim Stm As New TDelete(_Transaccion.Conexion)
            ' Nombre de la tabla
            Stm.Table = "Evento_Encabezado"

            ' Both filters are applied, so a buffer with only Evento_id set still matches only the
            ' row of the company in Emp_id.
            Stm.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Stm.Where(New TField("Evento_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_id))
            ' Se ejecuta el delete dentro de una transaccion
            If Stm.Execute() Then
                Return True
            Else
                Save_Msg(Me, Stm.MSG_Error, "Remove")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        ' Reads the full row for the key in _Cols and loads it back into the buffer; it returns
        ' False both when no row matches and when the query fails, and _Eof is set to True only in
        ' the first case.
        Try
            ' Proceso de carga de datos de la tabla
            Dim Stm As New TQuery(_Transaccion.Conexion)
            ' Campos a seleccionar
            Stm.Selected(New TField("A", "Emp_id"))
            Stm.Selected(New TField("A", "Evento_id"))
            Stm.Selected(New TField("A", "Evento_Tipo_id"))
            Stm.Selected(New TField("A", "Cliente_id"))
            Stm.Selected(New TField("A", "Evento_Cliente_Nombre"))
            Stm.Selected(New TField("A", "Evento_Cliente_Identificacion"))
            Stm.Selected(New TField("A", "Evento_Descripcion"))
            Stm.Selected(New TField("A", "Evento_Cliente_Email"))
            Stm.Selected(New TField("A", "Evento_Cliente_Telefono_Movil"))
            Stm.Selected(New TField("A", "Evento_Cliente_Telefono_Casa"))
            Stm.Selected(New TField("A", "Evento_Cliente_Telefono_Fax"))
            Stm.Selected(New TField("A", "Evento_Cliente_Telefono_Trabajo"))
            Stm.Selected(New TField("A", "Evento_Cliente_Telefono_Trabajo_Ext"))
            Stm.Selected(New TField("A", "Evento_Fecha"))
            Stm.Selected(New TField("A", "Evento_Estado"))
            Stm.Selected(New TField("A", "Suc_id_Crea"))
            Stm.Selected(New TField("A", "Usuario_id_Crea"))
            Stm.Selected(New TField("A", "Evento_Fecha_Creacion"))
            Stm.Selected(New TField("A", "Suc_id_Actualiza"))
            Stm.Selected(New TField("A", "Usuario_id_Actualiza"))
            Stm.Selected(New TField("A", "Evento_Fecha_Actualizacion"))
            ' Nombre de la tabla
            Stm.From(New TFrom("Evento_Encabezado", "A", True))

            Stm.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Stm.Where(New TField("A", "Evento_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_id))
            ' Se ejecuta el select
            If Stm.Open Then
                ' On a match the old result set is cleared before the new table is added, so
                ' Record_Load finds the fetched row at table 0, row 0.
                If Stm.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Stm.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no match the buffer is reset rather than left holding the previous
                    ' record, so a failed lookup never leaves stale values to be saved later.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Stm.MSG_Error, "ListKey")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists id and description for the company in Param.Empresa only; unlike the other queries it
    ''' ignores _Cols for filtering.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Proceso de carga de una lista de datos de la tabla
            Dim Stm As New TQuery(_Transaccion.Conexion)

            ' Campos a seleccionar 
            Stm.Selected(New TField("A", "Evento_id"))
            Stm.Selected(New TField("A", "Evento_Descripcion"))
            ' Nombre de la tabla
            Stm.From(New TFrom("Evento_Encabezado", "A", True))

            Stm.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Se ejecuta el select 
            If Stm.Open Then
                ' An empty result still returns True; _Eof is what tells the caller there were no
                ' rows.
                _Eof = (Stm.RowCount <= 0)
                ' Se limpia la informacion de la pantalla
                Clear()
                _Data.Tables.Add(Stm.Data)
                _MsgError = ""
                ' The buffer is reset after a listing, so a following Modify or Remove would act
                ' on an empty record unless the caller reloads it.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Stm.MSG_Error, "List")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct id and description pairs under the column names Id and Nombre, sorted by
    ''' description, for the company already set in _Cols.Emp_id.
    ''' </summary>
    Public Function ListCombo() As Boolean

        Try
            ' Proceso de carga de una lista de datos de la tabla
            Dim Stm As New TQuery(_Transaccion.Conexion)
            Stm.Distinct = True
            ' Campos a seleccionar 
            Stm.Selected(New TField("A", "Evento_Id", "Id"))
            Stm.Selected(New TField("A", "Evento_Descripcion", "Nombre"))
            ' Nombre de la tabla
            Stm.From(New TFrom("Evento_Encabezado", "A", True))

            'FILTROS
            Stm.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            ' Sorting ascending by description means, for example, rows described "Boda" and
            ' "Aniversario" come back as Aniversario then Boda.
            Stm.OrdenBy("A", "Evento_Descripcion", TipoOrden.Ascendente)

            ' Se ejecuta el select

            If Stm.Open Then
                _Eof = (Stm.RowCount <= 0)
                ' Se limpia la informacion de la pantalla
                Clear()
                _Data.Tables.Add(Stm.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True

            Else
                Save_Msg(Me, Stm.MSG_Error, "ListCombo")
                _MsgError = Stm.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Unlike the other methods, the location passed to Save_Msg here is the exception's
            ' Source rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Same key filter as ListKey but returns only id and description as a table in _Data, without
    ''' loading the buffer; zero or one row is expected for a full key.
    ''' </summary>
    Public Function Lista_x_Evento() As Boolean
        Try
            Dim Stm As New TQuery(_Transaccion.Conexion)
            Stm.Selected(New TField("A", "Evento_id"))
            Stm.Selected(New TField("A", "Evento_Descripcion"))
            Stm.From(New TFrom("Evento_Encabezado", "A", True))

            Stm.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Stm.Where(New TField("A", "Evento_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_id))
            If Stm.Open Then
                _Eof = (Stm.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Stm.Data)
                _MsgError = ""
                ' Resetting the buffer also clears the Emp_id and Evento_id just used as filters,
                ' so they must be set again before another keyed call.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Stm.MSG_Error, "Lista por Evento")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista por Evento")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Searches the company's events by description using the Parecido filter on the text in
    ''' _Cols.Descripcion, wrapped in a TConjunto.
    ''' </summary>
    Public Function Lista_Evento_x_Descripcion() As Boolean
        Try
            Dim Stm As New TQuery(_Transaccion.Conexion)
            Stm.Selected(New TField("A", "Evento_id"))
            Stm.Selected(New TField("A", "Evento_Descripcion"))
            Stm.From(New TFrom("Evento_Encabezado", "A", True))

            Stm.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Stm.Where(New TField("A", "Evento_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Descripcion))
            If Stm.Open Then
                _Eof = (Stm.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Stm.Data)
                _MsgError = ""
                ' The search text is wiped along with the rest of the buffer, so repeating the
                ' search needs Descripcion and Emp_id set again.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Stm.MSG_Error, "Lista por Descripción")
                _MsgError = Stm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista por Descripción")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of table 0 into the buffer; ListKey calls it only after checking RowCount &gt;
    ''' 0, so the row exists when called from there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' Each CInt, CLng, CStr or CDate throws if the column holds DBNull, and inside ListKey
            ' that exception lands in its Catch and turns the load into a False result.
            _Cols.Emp_id = CInt(.Item("Emp_id"))
            _Cols.Evento_id = CLng(.Item("Evento_id"))
            _Cols.Evento_Tipo_id = CInt(.Item("Evento_Tipo_id"))
            _Cols.Cliente_id = CLng(.Item("Cliente_id"))
            _Cols.Cliente_Nombre = CStr(.Item("Evento_Cliente_Nombre"))
            _Cols.Evento_Cliente_Identificacion = CStr(.Item("Evento_Cliente_Identificacion"))
            _Cols.Descripcion = CStr(.Item("Evento_Descripcion"))
            _Cols.Cliente_Email = CStr(.Item("Evento_Cliente_Email"))
            _Cols.Cliente_Telefono_Movil = CStr(.Item("Evento_Cliente_Telefono_Movil"))
            _Cols.Cliente_Telefono_Casa = CStr(.Item("Evento_Cliente_Telefono_Casa"))
            _Cols.Cliente_Telefono_Fax = CStr(.Item("Evento_Cliente_Telefono_Fax"))
            _Cols.Cliente_Telefono_Trabajo = CStr(.Item("Evento_Cliente_Telefono_Trabajo"))
            _Cols.Cliente_Telefono_Trabajo_Ext = CStr(.Item("Evento_Cliente_Telefono_Trabajo_Ext"))
            _Cols.Fecha = CDate(.Item("Evento_Fecha"))
            _Cols.Estado = CStr(.Item("Evento_Estado"))
            _Cols.Suc_id_Crea = CInt(.Item("Suc_id_Crea"))
            _Cols.Usuario_id_Crea = CInt(.Item("Usuario_id_Crea"))
            _Cols.Fecha_Creacion = CDate(.Item("Evento_Fecha_Creacion"))
            _Cols.Suc_id_Actualiza = CInt(.Item("Suc_id_Actualiza"))
            _Cols.Usuario_id_Actualiza = CInt(.Item("Usuario_id_Actualiza"))
            _Cols.Fecha_Actualizacion = CDate(.Item("Evento_Fecha_Actualizacion"))
        End With
    End Sub

    ''' <summary>
    ''' Computes the next event number per company as the column maximum plus one; nothing here
    ''' locks the table, so the number is only as reliable as the surrounding transaction makes it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Stm As New TQuery(_Transaccion.Conexion)
        ' The maximum is aliased Maximo so the result can be read by name below.
        _Stm.Selected(New TMax(New TField("A", "Evento_Id"), "Maximo"))
        _Stm.From(New TFrom("Evento_Encabezado", "A", True))
        _Stm.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If _Stm.Open Then
            ' MAX over no rows gives NULL, so a company without events starts at 1.
            If IsDBNull(_Stm.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Otherwise the stored maximum is incremented, for example a highest Evento_Id of
                ' 41 yields 42.
                Return CLng(_Stm.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' A query that fails to open records its message and raises it to the caller.
            Save_Msg(Me, _Stm.MSG_Error, "GetNext_Identity")
            _MsgError = _Stm.MSG_Error
            Throw New Exception(_Stm.MSG_Error)
        End If
    End Function

#End Region

End Class
