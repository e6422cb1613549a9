' Maintains the Descuento_Venta_Tipo_Cliente rows that tie a discount to a customer type within a
' company. Insert, Modify, Remove, ListKey and List address a row by Emp_Id, Descuento_Id and
' Tipo_Cliente_Id, while Lista filters by company and discount only. The record in _Cols is the
' shared state: callers fill it through Col before calling a method, and ListKey writes the loaded
' row back into it. Every query runs on the connection of the inherited _Transaccion, and failures
' return False (or Nothing) with the text left in _MsgError for the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Data.SqlClient

Public Class TDescuentoVentaTipoCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. It supplies the key for every statement built from _Cols, and
    ''' ListKey/Record_Load refill it. Insertar_Lista_TipoCliente replaces it with each list item,
    ''' so the object a caller passed in becomes the live record.
    ''' </summary>
    Private _Cols As New TRegDescuentoVentaTipoCliente

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' The setter stores the given instance itself, so later loads or Initialize calls change the
    ''' caller's object too.
    ''' </summary>
    Public Property Col As TRegDescuentoVentaTipoCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaTipoCliente)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three key columns plus Descuento_Activo from _Cols. It stamps
    ''' Descuento_Fec_Actualizacion with the local clock, so callers cannot supply that date.
    ''' Consecutivo is not written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean


        Try
            '--------------------------------
            Dim mQuery As New TInsert(_Transaccion.Conexion)
            '--------------------------------
            mQuery.Table = "Descuento_Venta_Tipo_Cliente"
            '--------------------------------
            mQuery.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mQuery.Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
            mQuery.Into("Descuento_Activo", New TValue(_Cols.Activo))
            mQuery.Into("Tipo_Cliente_Id", New TValue(_Cols.Tipo_Cliente))
            mQuery.Into("Descuento_Fec_Actualizacion", New TValue(Now))

            If mQuery.Execute Then
                Return True
            Else
                ' Logs the failure and keeps the message in _MsgError, which
                ' Insertar_Lista_TipoCliente turns into an exception to stop its batch.
                Save_Msg(Me, mQuery.MSG_Error, "Insert")
                _MsgError = mQuery.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds an update restricted to the three-column key taken from _Cols.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            '--------------------------------
            Dim mQuery As New TUpdate(_Transaccion.Conexion)
            '--------------------------------
            mQuery.Table = "Descuento_Venta_Tipo_Cliente"
            '--------------------------------
            mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQuery.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            mQuery.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            If mQuery.Execute Then
                Return True
            Else
                Save_Msg(Me, mQuery.MSG_Error, "Modify")
                _MsgError = mQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row matching the key in _Cols. When a row is actually removed, it records the
    ''' table name and the row's Consecutivo in the deletion log through TBitTablaBorrar.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            ' Loads the stored row first, so _Cols.Consecutivo holds the value needed for the
            ' deletion log below. Its return value is not checked.
            ListKey()
            '--------------------------------
            Dim mQuery As New TDelete(_Transaccion.Conexion)
            '--------------------------------
            mQuery.Table = "Descuento_Venta_Tipo_Cliente"

            mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQuery.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            mQuery.Where(New TField("Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            If mQuery.Execute Then
                ' The log entry is written only when the delete touched at least one row. Deleting
                ' a key that is already gone still returns True without logging.
                If mQuery.RowAfected > 0 Then
                    Dim _Lg As New TBitTablaBorrar(_Transaccion.Conexion)
                    _Lg.Col.Tabla_Nombre = "Descuento_Venta_Tipo_Cliente"
                    _Lg.Col.Consecutivo = CLng(_Cols.Consecutivo)
                    '--------------------------------
                    If Not _Lg.Insert Then Throw New System.Exception(_Lg.MSG_Error)
                End If

                Return True
            Else
                Save_Msg(Me, mQuery.MSG_Error, "Remove")
                _MsgError = mQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Reads the single row for the key in _Cols. Consecutivo is selected because Record_Load and
    ''' Remove need it.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Emp_Id"))
            mQuery.Selected(New TField("A", "Descuento_Id"))
            mQuery.Selected(New TField("A", "Tipo_Cliente_Id"))
            mQuery.Selected(New TField("A", "Descuento_Activo"))
            mQuery.Selected(New TField("A", "Consecutivo"))

            mQuery.From(New TFrom("Descuento_Venta_Tipo_Cliente", "A", True))

            mQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQuery.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            mQuery.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))

            '--------------------------------
            If mQuery.Open Then
                If mQuery.RowCount > 0 Then
                    _Eof = False
                    ' Resets the held data before adding the new result, so Record_Load reads this
                    ' query's table as Tables(0).
                    Clear()
                    _Data.Tables.Add(mQuery.Data)
                    '--------------------------------
                    Record_Load()
                    '--------------------------------
                    Return True
                Else
                    ' With no match, _Eof is set, the message becomes "No hay datos" and _Cols is
                    ' reinitialised, so the key the caller set is lost.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, mQuery.MSG_Error, "ListKey")
                _MsgError = mQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Filters by the key held in _Cols and ignores Param. It returns True even when nothing
    ''' matches, with _Eof signalling the empty result, and then reinitialises _Cols.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean


        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Emp_Id"))
            mQuery.Selected(New TField("A", "Descuento_Id"))
            mQuery.Selected(New TField("A", "Tipo_Cliente_Id"))

            mQuery.From(New TFrom("Descuento_Venta_Tipo_Cliente", "A", True))

            mQuery.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQuery.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
            mQuery.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Cliente))
            '--------------------------------
            If mQuery.Open Then
                _Eof = mQuery.RowCount <= 0
                Clear()
                _Data.Tables.Add(mQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, mQuery.MSG_Error, "List")
                _MsgError = mQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one record per row for a company (Param.Empresa) and discount (Param.Id), covering
    ''' every customer type. No match gives an empty list, while a failed query or exception gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegDescuentoVentaTipoCliente)

        Try
            Dim mQuery As New TQuery(_Transaccion.Conexion)
            Dim pLista As New List(Of TRegDescuentoVentaTipoCliente)
            mQuery.Selected(New TField("A", "Emp_Id"))
            mQuery.Selected(New TField("A", "Descuento_Id"))
            mQuery.Selected(New TField("A", "Tipo_Cliente_Id"))
            mQuery.Selected(New TField("A", "Descuento_Activo"))

            mQuery.From(New TFrom("Descuento_Venta_Tipo_Cliente", "A", True))
            mQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mQuery.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))


            If mQuery.Open Then
                If mQuery.RowCount > 0 Then
                    pLista =
                        (From A In mQuery.Data.Rows.Cast(Of Object)()
                         Select New TRegDescuentoVentaTipoCliente With {.Emp_Id = A("Emp_ID"),
                         .Descuento_Id = A("Descuento_ID"), .Tipo_Cliente = A("Tipo_Cliente_Id"), .Activo = A("Descuento_Activo")}).ToList()
                End If
            Else
                Save_Msg(Me, mQuery.MSG_Error, "Lista")
                _MsgError = mQuery.MSG_Error
                pLista = Nothing
            End If


            Return pLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Existence check for one key. It returns True only when the query opens and finds a row; a
    ''' failed query or an exception also yields False, which the caller reads as "row absent".
    ''' </summary>
    Private Function ListDetalle_TipoCliente(ByVal pEmpresaId As Long, ByVal pDescuentoId As Long, ByVal pTipoCliente As Long) As Boolean
        Try


            Dim mQuery As New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Descuento_Id"))
            mQuery.Selected(New TField("A", "Tipo_Cliente_Id"))
            mQuery.Selected(New TField("A", "Descuento_Fec_Actualizacion"))
            mQuery.From(New TFrom("Descuento_Venta_Tipo_Cliente", "A", True))
            mQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            mQuery.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(pDescuentoId))
            mQuery.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pTipoCliente))

            '--------------------------------
            If mQuery.Open Then

                If mQuery.RowCount > 0 Then
                    Return True
                End If


            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Brings the table in line with the list by comparing each item's Activo flag with whether its
    ''' row exists. Example: an active item with no row is inserted, an inactive item whose row
    ''' exists is removed, and an active item with a row or an inactive item without one is left as
    ''' it is.
    ''' </summary>
    Public Function Insertar_Lista_TipoCliente(ByVal pListaTipo As List(Of TRegDescuentoVentaTipoCliente)) As Boolean
        Try
            For Each item As TRegDescuentoVentaTipoCliente In pListaTipo
                If Not ListDetalle_TipoCliente(item.Emp_Id, item.Descuento_Id, item.Tipo_Cliente) Then
                    If item.Activo Then
                        Me._Cols = item
                        ' The first failing item stops the loop; items processed before it keep
                        ' their inserts or deletes, and its message is returned through _MsgError.
                        If Not Me.Insert() Then Throw New Exception(_MsgError)
                    End If
                Else
                    If Not item.Activo Then
                        Me._Cols = item
                        If Not Me.Remove() Then Throw New Exception(_MsgError)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the held table into _Cols. Callers must already have confirmed at
    ''' least one row, as ListKey does, or Rows(0) will throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Descuento_Id = .Item("Descuento_Id")
            _Cols.Tipo_Cliente = .Item("Tipo_Cliente_Id")
            _Cols.Activo = .Item("Descuento_Activo")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With

    End Sub

    ''' <summary>
    ''' Supplies no generated identity for this table: rows are keyed by the values the caller
    ''' places in _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
