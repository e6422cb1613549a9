' Manages the Tipo_Articulo table for one company at a time, using a one-row buffer (_Cols) and
' the DataSet inherited from TManagerTable. Insert assigns a new id as the company's highest id
' plus one. Modify and Remove locate the row by Emp_id plus Tipo_Articulo_Id, so callers must set
' both in Col first. Remove deletes the type's price rows and the type row inside one transaction.
' ListKey loads a single row into _Cols, List fills the DataSet for browsing, and Lista returns
' id/name records. Each public method catches exceptions, keeps the error text in _MsgError and
' signals failure through its return value.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Linq
Imports WELVAVEX.Precio
Imports Welvavex.Parametros
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BitacoraSql
Imports WELVAVEX.Torverix

Public Class TTipo_Articulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Variables Globales"
    ''' <summary>
    ''' Current record: Record_Load fills it, and Insert, Modify and Remove read their values and
    ''' key from it.
    ''' </summary>
    Private _Cols As TRegTipo_Articulo
#End Region

#Region "Constructores"
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New WELVAVEX.AccesoTablas.TRegTipo_Articulo
    End Sub
#End Region

#Region "Propiedades"

    Public Property Col() As WELVAVEX.AccesoTablas.TRegTipo_Articulo
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegTipo_Articulo)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Metodos de la Clase"
    Public Overrides Function Insert() As Boolean
        Try
            Dim Tabla As New TInsert(_Transaccion.Conexion)
            Tabla.Table = "Tipo_Articulo"

            ' The id is written back into _Cols so the caller can read it after a successful
            ' insert. For example, if the company's highest id is 7, the new row gets 8.
            _Cols.Tipo_Articulo_Id = GetNext_Identity()

            Tabla.Into("Emp_id", New TValue(_Cols.Emp_id))
            Tabla.Into("Tipo_Articulo_Id", New TValue(_Cols.Tipo_Articulo_Id))
            Tabla.Into("Tipo_Articulo_Nombre", New TValue(_Cols.Articulo_Nombre))
            ' The update timestamp comes from the local clock, not from the caller's record.
            Tabla.Into("Tipo_Articulo_Fec_Actualizacion", New TValue(Now))

            If Tabla.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Insert")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the timestamp change. Emp_id and Tipo_Articulo_Id only locate the row, so
    ''' they must already hold an existing key, for example from ListKey.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Tabla As New TUpdate(_Transaccion.Conexion)
            Tabla.Table = "Tipo_Articulo"

            Tabla.SetValue("Tipo_Articulo_Nombre", New TValue(_Cols.Articulo_Nombre))
            Tabla.SetValue("Tipo_Articulo_Fec_Actualizacion", New TValue(Now))

            Tabla.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Tabla.Where(New TField("Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Articulo_Id))

            If Tabla.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Update")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        ' The transaction starts before either delete so the price removal and the type removal
        ' commit or roll back together.
        _Transaccion.BeginTransaction()
        Try

            ' Price rows for this company and type are removed first, so none remain once the type
            ' row is gone. A failure here rolls back before the type row is touched.
            Dim TablaPrecio As New WELVAVEX.Precio.TPrecioTipoArticuloXProveedorOrden(_Transaccion.Conexion)
            TablaPrecio.Col.Emp_Id = _Cols.Emp_id
            TablaPrecio.Col.Tipo_Articulo_Id = _Cols.Tipo_Articulo_Id
            If Not TablaPrecio.Remove Then
                _Transaccion.RollBack()
                _MsgError = TablaPrecio.MSG_Error
                Return False
            End If

            Dim Tabla As New TDelete(_Transaccion.Conexion)
            Tabla.Table = "Tipo_Articulo"

            Tabla.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Tabla.Where(New TField("Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Articulo_Id))

            ' Turning a failed delete into an exception sends it to the catch block, which also
            ' rolls back the price deletion already done.
            If Not Tabla.Execute Then Throw New Exception(Tabla.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On a match, the query result replaces the DataSet and Record_Load copies it into _Cols. With
    ''' zero rows it returns False with _Eof set and _Cols reset, so only _MsgError tells "not
    ''' found" apart from a query error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Tabla As TQuery

        Try
            Tabla = New TQuery(_Transaccion.Conexion)

            Tabla.Selected(New TField("A", "Emp_id"))
            Tabla.Selected(New TField("A", "Tipo_Articulo_Id"))
            Tabla.Selected(New TField("A", "Tipo_Articulo_Nombre"))
            Tabla.Selected(New TField("A", "Tipo_Articulo_Fec_Actualizacion"))

            Tabla.From(New TFrom("Tipo_Articulo", "A", True))

            Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Tabla.Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Articulo_Id))

            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes this result Tables(0), which is the table Record_Load
                    ' reads.
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always restricted to Param.Empresa, with an optional name (Parecido) or id filter. Columns
    ''' are aliased "id" and "Nombre". An empty result still returns True with _Eof set, and _Cols
    ''' is reset rather than loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)

            Tabla.Selected(New TField("A", "Tipo_Articulo_Id", "id"))
            Tabla.Selected(New TField("A", "Tipo_Articulo_Nombre", "Nombre"))

            Tabla.From(New TFrom("Tipo_Articulo", "A", True))

            Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            'FILTROS
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("Tipo_Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("Tipo_Articulo_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            If Tabla.Open Then
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                ' Record_Load is not called here because the aliased columns would not match the
                ' names it reads.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "List")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but leaves _Data and _Eof untouched. Each row becomes a new
    ''' record with only id and name set. A failure returns Nothing, while no matches returns an
    ''' empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTipo_Articulo)
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Dim pResultado As New List(Of WELVAVEX.AccesoTablas.TRegTipo_Articulo)
            Tabla.Selected(New TField("A", "Tipo_Articulo_Id", "id"))
            Tabla.Selected(New TField("A", "Tipo_Articulo_Nombre", "Nombre"))
            Tabla.From(New TFrom("Tipo_Articulo", "A", True))
            Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("Tipo_Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("Tipo_Articulo_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            If Tabla.Open Then
                ' A("Id") finds the column aliased "id" because DataRow name lookup falls back to
                ' a case-insensitive match.
                pResultado = (From A In Tabla.Data.Rows
                              Select New TRegTipo_Articulo With {.Tipo_Articulo_Id = A("Id"), .Articulo_Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(Tabla.MSG_Error)
            End If
            Return pResultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes company, branch, date and type to Genera_Archivo_Texto by position in that order and
    ''' wraps the procedure's result table in a new DataSet. On failure the DataSet comes back empty
    ''' and the reason is in _MsgError.
    ''' </summary>
    Public Function GeneraArchivoTexto(pEmpresa As Integer, pSucursal As Integer, pFecha As Date,
                                      pTipoArticulo As Integer) As DataSet
        Dim Tabla As New DataSet
        Try
            Dim Sp As New TStoreProcedure(_Transaccion.Conexion)
            Sp.ResultData = True
            Sp.SpName = "Genera_Archivo_Texto"
            Sp.Param(New TValue(pEmpresa))
            Sp.Param(New TValue(pSucursal))
            Sp.Param(New TValue(pFecha))
            Sp.Param(New TValue(pTipoArticulo))

            If Sp.Execute = True Then
                Tabla.Tables.Add(Sp.Data)
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sp.MSG_Error, "GeneraArchivoTexto")
                _MsgError = Sp.MSG_Error
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Only the exception path rolls back the shared transaction; a failed Execute leaves
            ' it as it was.
            _Transaccion.RollBack()
        End Try
        Return Tabla
    End Function

#End Region

#Region "Metodos Protected"
    ''' <summary>
    ''' Copies the first row of the first table into _Cols after resetting it. It expects the
    ''' unaliased column names that ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Tipo_Articulo_Id = .Item("Tipo_Articulo_Id")
            _Cols.Articulo_Nombre = .Item("Tipo_Articulo_Nombre")
            _Cols.Articulo_Fec_Actualizacion = .Item("Tipo_Articulo_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' MAX(Tipo_Articulo_Id) is taken within _Cols.Emp_id, so Emp_id must be set before Insert. A
    ''' failed query throws, and Insert's catch block turns that into a False result.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As TQuery
        Tabla = New TQuery(_Transaccion.Conexion)

        Tabla.Selected(New TMax(New TField("A", "Tipo_Articulo_Id"), "Maximo"))

        Tabla.From(New TFrom("Tipo_Articulo", "A", True))
        Tabla.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If Tabla.Open Then
            ' MAX returns DBNull when the company has no rows yet, so numbering starts at 1.
            If IsDBNull(Tabla.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Tabla.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Tabla.MSG_Error)
        End If
    End Function
#End Region

End Class
