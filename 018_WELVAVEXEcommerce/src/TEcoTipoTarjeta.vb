' Reads and writes rows of the Eco_Tipo_Tarjeta table, one row per card type and company, keyed by
' Emp_Id plus Tipo_Id. The record in _Cols is the state every method shares: Insert, Modify and
' Remove read their values and keys from it, and ListKey refills it through Record_Load. Insert
' numbers the row through GetNext_Identity, which counts per company, so Emp_Id must be set before
' Insert is called. ListFiltro, Lista and Lista_Activas build new records instead of touching
' _Cols. On failure the text goes to Save_Msg and _MsgError, and the method returns False or
' Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Public Class TEcoTipoTarjeta
    Inherits TManagerTable

    ''' <summary>
    ''' Current record; starts empty and is replaced as a whole when Col is set.
    ''' </summary>
    Private _Cols As New TRegEcoTipoTarjeta
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col swaps the object that Insert, Modify, Remove and ListKey work on, so changes
    ''' made through the old reference no longer reach the table.
    ''' </summary>
    Public Property Col() As TRegEcoTipoTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEcoTipoTarjeta)
            _Cols = Value
        End Set
    End Property
	
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Query As New TInsert(_Transaccion.Conexion)
            ' The new key is written into _Cols before the insert runs, so after success the
            ' caller reads it from Col.Tipo_Id; on failure _Cols keeps the unused number.
            _Cols.Tipo_Id = CInt(GetNext_Identity())
            _Query.Table = "Eco_Tipo_Tarjeta"
            _Query.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Query.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            _Query.Into("Tipo_Nombre", New TValue(_Cols.Nombre))
            _Query.Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            _Query.Into("Tipo_Estado", New TValue(_Cols.Estado))
            _Query.Into("Tipo_CodigoSeguridad_Descripcion", New TValue(_Cols.CodigoSeguridad_Descripcion))
            _Query.Into("Tipo_CodigoSeguridad_Imagen", New TValue(_Cols.CodigoSeguridad_Imagen))
			' The update date takes the application's clock through Now, not a value from _Cols.
			_Query.Into("Tipo_Fec_Actualizacion", New TValue(Now))

            ' A failed Execute is logged under the name "Insert" and its message copied to
            ' _MsgError, so callers read the reason after a False result.
            If _Query.Execute() Then Return True
            Save_Msg(Me, _Query.MSG_Error, "Insert")
            _MsgError = _Query.MSG_Error
            Return False
        Catch ex As Exception
            ' Exceptions, including a failed key lookup or value conversion, end the same way as a
            ' failed query: logged, message stored, False returned.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
	

    Public Overrides Function Modify() As Boolean
        Try
            Dim _Query As New TUpdate(_Transaccion.Conexion)
            _Query.Table = "Eco_Tipo_Tarjeta"
            ' Emp_Id and Tipo_Id are not set here because they form the WHERE clause that picks
            ' the row to change.
            _Query.SetValue("Tipo_Nombre", New TValue(_Cols.Nombre))
            _Query.SetValue("Tipo_Estado", New TValue(_Cols.Estado))
            _Query.SetValue("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            _Query.SetValue("Tipo_CodigoSeguridad_Descripcion", New TValue(_Cols.CodigoSeguridad_Descripcion))
            _Query.SetValue("Tipo_CodigoSeguridad_Imagen", New TValue(_Cols.CodigoSeguridad_Imagen))
			_Query.SetValue("Tipo_Fec_Actualizacion", New TValue(Now))
            ' Both conditions are needed because Tipo_Id numbers restart for each company;
            ' filtering on Tipo_Id alone could touch rows of other companies.
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))

            If _Query.Execute() Then Return True
            Save_Msg(Me, _Query.MSG_Error, "Modify")
            _MsgError = _Query.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Remove() As Boolean
        Try
            ' Deletes only the row matching the key in _Cols; every other field of _Cols is
            ' ignored.
            Dim _Query As New TDelete(_Transaccion.Conexion)
            _Query.Table = "Eco_Tipo_Tarjeta"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))

            If _Query.Execute() Then Return True
            Save_Msg(Me, _Query.MSG_Error, "Remove")
            _MsgError = _Query.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads one row by the key in _Cols into _Data and copies it back into _Cols; True means a row
    ''' was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Tipo_Id"))
            _Query.Selected(New TField("A", "Tipo_Nombre"))
            _Query.Selected(New TField("A", "Tipo_Estado"))
            _Query.Selected(New TField("A", "Tarjeta_Id"))
            _Query.Selected(New TField("A", "Tipo_CodigoSeguridad_Descripcion"))
            _Query.Selected(New TField("A", "Tipo_CodigoSeguridad_Imagen"))
            _Query.From(New TFrom("Eco_Tipo_Tarjeta", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))

            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0).Rows(0), so it relies on this query's
                    ' table being the first one after Clear.
                    Me.Clear()
                    _Data.Tables.Add(_Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' A missing row is not logged; _Eof is set, _MsgError gets a fixed text and
                    ' _Cols is reset, so stale values from an earlier load do not survive.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Id, Nombre and Estado of a company's card types sorted by name, or Nothing when
    ''' there are no rows, the query fails or an exception occurs; callers must check for Nothing
    ''' rather than an empty list.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoTipoTarjeta)
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegEcoTipoTarjeta)

            _Query.Selected(New TField("A", "Tipo_Id", "Id"))
            _Query.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Tipo_Estado", "Estado"))
            _Query.From(New TFrom("Eco_Tipo_Tarjeta", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A name filter adds a Parecido match on Tipo_Nombre; any other TipoFiltro value than
            ' Nombre or Id adds no condition beyond the company.
            If Param.TipoFiltro = TParam.Nombre Then
                _Query.Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                ' For the Id filter the value compared with Tipo_Id comes from Param.Nombre.
                _Query.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            _Query.OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Row As DataRow In _Query.Data.Rows
                        Dim _EcoTipoTarjeta As New TRegEcoTipoTarjeta
                        ' Columns are read through the aliases given in Selected, not the table's
                        ' column names.
                        _EcoTipoTarjeta.Tipo_Id = CInt(Row("Id"))
                        _EcoTipoTarjeta.Nombre = CStr(Row("Nombre"))
                        _EcoTipoTarjeta.Estado = CStr(Row("Estado"))
                        _Lista.Add(_EcoTipoTarjeta)
                    Next
                Else
                    _Lista = Nothing
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape as ListFiltro with only the company filter and no ORDER BY, so row order is
    ''' whatever the query returns.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer) As List(Of TRegEcoTipoTarjeta)
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegEcoTipoTarjeta)

            _Query.Selected(New TField("A", "Tipo_Id", "Id"))
            _Query.Selected(New TField("A", "Tipo_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Tipo_Estado", "Estado"))
            _Query.From(New TFrom("Eco_Tipo_Tarjeta", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Row As DataRow In _Query.Data.Rows
                        Dim _EcoTipoTarjeta As New TRegEcoTipoTarjeta
                        _EcoTipoTarjeta.Tipo_Id = CInt(Row("Id"))
                        _EcoTipoTarjeta.Nombre = CStr(Row("Nombre"))
                        _EcoTipoTarjeta.Estado = CStr(Row("Estado"))
                        _Lista.Add(_EcoTipoTarjeta)
                    Next
                Else
                    ' No rows gives Nothing, not an empty list.
                    _Lista = Nothing
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only the types whose Tipo_Estado is "A", with the security code fields included and
    ''' Estado left unset on each record.
    ''' </summary>
    Public Function Lista_Activas(ByVal pEmp_Id As Integer) As List(Of TRegEcoTipoTarjeta)
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegEcoTipoTarjeta)

            ' These fields have no alias, so the loop reads rows by the column names themselves.
            _Query.Selected(New TField("A", "Tipo_Id"))
            _Query.Selected(New TField("A", "Tipo_Nombre"))
            _Query.Selected(New TField("A", "Tipo_Estado"))
            _Query.Selected(New TField("A", "Tipo_CodigoSeguridad_Descripcion"))
            _Query.Selected(New TField("A", "Tipo_CodigoSeguridad_Imagen"))
            _Query.From(New TFrom("Eco_Tipo_Tarjeta", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Query.Where(New TField("A", "Tipo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Row As DataRow In _Query.Data.Rows
                        Dim _EcoTipoTarjeta As New TRegEcoTipoTarjeta
                        _EcoTipoTarjeta.Tipo_Id = CInt(Row("Tipo_Id"))
                        _EcoTipoTarjeta.Nombre = CStr(Row("Tipo_Nombre"))
                        ' The description is converted with CStr directly; a null value there
                        ' throws, and the catch then returns Nothing for the whole list.
                        _EcoTipoTarjeta.CodigoSeguridad_Descripcion = CStr(Row("Tipo_CodigoSeguridad_Descripcion"))
                        ' A null image becomes an empty string, so callers always get a String.
                        _EcoTipoTarjeta.CodigoSeguridad_Imagen = CStr(IIf(Not IsDBNull(Row("Tipo_CodigoSeguridad_Imagen")), Row("Tipo_CodigoSeguridad_Imagen"), ""))
                        _Lista.Add(_EcoTipoTarjeta)
                    Next
                Else
                    _Lista = Nothing
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols after resetting it; ListKey ensures that
    ''' row exists before calling.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Tipo_Id = CInt(.Item("Tipo_Id"))
            ' Nombre and the image are the nullable-safe columns, mapped to an empty string; the
            ' other columns are converted directly and a null among them raises an exception that
            ' ListKey catches.
            _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Tipo_Nombre")), .Item("Tipo_Nombre"), ""))
            _Cols.Tarjeta_Id = CInt(.Item("Tarjeta_Id"))
            _Cols.Estado = CStr(.Item("Tipo_Estado"))
            _Cols.CodigoSeguridad_Descripcion = CStr(.Item("Tipo_CodigoSeguridad_Descripcion"))
            _Cols.CodigoSeguridad_Imagen = CStr(IIf(Not IsDBNull(.Item("Tipo_CodigoSeguridad_Imagen")), .Item("Tipo_CodigoSeguridad_Imagen"), ""))
            _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Tipo_Nombre")), .Item("Tipo_Nombre"), ""))
        End With
    End Sub

    ''' <summary>
    ''' Gives the next Tipo_Id as the company's current maximum plus one, for example existing ids
    ''' 1, 2 and 5 give 6.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Tipo_Id"), "Maximo"))
        _Query.From(New TFrom("Eco_Tipo_Tarjeta", "A", True))
        _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _Query.Open Then
            ' With no rows for the company, MAX returns null, so numbering starts at 1.
            If IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(_Query.Data.Rows(0).Item("Maximo") + 1)
            End If
        End If
        ' A failed Open also yields 1, without logging or setting _MsgError.
        Return 1
    End Function

End Class
