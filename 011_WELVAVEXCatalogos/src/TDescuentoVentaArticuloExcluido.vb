' Maps rows of Descuento_Venta_Articulo_Excluido, each linking a company, a discount and an
' article, to and from one TRegDescuentoVentaArticuloExcluido held in _Cols. Callers set the key
' fields through Col and then call Insert, Modify, Remove or ListKey. Each method builds a query
' object on the inherited _Transaccion connection. On failure it logs through Save_Msg, puts the
' text in _MsgError and returns False. ListKey loads the matching row into _Data and then into
' _Cols via Record_Load, and Remove uses it to get Consecutivo. List and Lista read every excluded
' article for one company and discount.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TDescuentoVentaArticuloExcluido
    Inherits TManagerTable

    ''' <summary>
    ''' The single record shared by all methods: its keys feed every WHERE clause, Record_Load fills
    ''' it, and List and an empty ListKey reset it with Initialize, so the keys set before those
    ''' calls do not survive them.
    ''' </summary>
    Private _Cols As New TRegDescuentoVentaArticuloExcluido
    ''' <summary>The table this class writes, as the deletion log names it.</summary>
    Private ReadOnly TableName As String = "Descuento_Venta_Articulo_Excluido"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole instance, so later calls filter on the new object's keys.
    ''' </summary>
    Public Property Col() As TRegDescuentoVentaArticuloExcluido
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaArticuloExcluido)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three keys from _Cols. The timestamp comes from the server's GetDate(), not from
    ''' Fec_Actualizacion, and Consecutivo is not written. A failed Execute is rethrown so the catch
    ''' logs it and sets _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            With oInsert
                .Table = "Descuento_Venta_Articulo_Excluido"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                ' GetDate() is wrapped in TField, the type used here for column names, rather than
                ' TValue, the type used for values taken from _Cols.
                .Into("Descuento_Fec_Actualizacion", New TField("GetDate()"))
                If Not .Execute Then
                    Throw New Exception("Insert: " + .MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the timestamp changes. The row is found by all three keys, so this cannot change a key;
    ''' it only refreshes Descuento_Fec_Actualizacion.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            With Update
                .Table = "Descuento_Venta_Articulo_Excluido"
                .SetValue("Descuento_Fec_Actualizacion", New TField("GetDate()"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the delete executes, even when it matched no row. The deletion log is
    ''' written only when a row was actually removed.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Consecutivo must be read into _Cols before the row is deleted, because the deletion
            ' log below needs it and the row is gone afterwards. When no row is found, the keys
            ' ListKey cleared are put back for the delete.
            Dim vEmp_Id = _Cols.Emp_Id
            Dim vDescuento_Id = _Cols.Descuento_Id
            Dim vArticulo_Id = _Cols.Articulo_Id
            ' ListKey returns False both when no row matches and when the query fails, so the keys
            ' are restored in either case. Consecutivo then keeps whatever Initialize left in it.
            If Not ListKey() Then
                _Cols.Emp_Id = vEmp_Id
                _Cols.Descuento_Id = vDescuento_Id
                _Cols.Articulo_Id = vArticulo_Id
            End If
            Dim Delete As New TDelete(_Transaccion.Conexion)
            With Delete
                .Table = "Descuento_Venta_Articulo_Excluido"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                If .Execute Then
                    ' For example, deleting an existing row gives RowAfected = 1 and one
                    ' TBitTablaBorrar entry with this table's name and the row's Consecutivo. With
                    ' 0 rows nothing is logged.
                    If .RowAfected > 0 Then
                        Dim BitTabla As New TBitTablaBorrar(_Transaccion.Conexion)
                        With BitTabla
                            .Col.Tabla_Nombre = Me.TableName
                            .Col.Consecutivo = _Cols.Consecutivo
                            ' A failed log insert makes Remove return False even though the DELETE
                            ' has already executed on the connection.
                            If Not .Insert Then
                                Throw New Exception("BitTablaBorrar: " & .MSG_Error)
                            End If
                        End With
                    End If
                    Return True
                Else
                    Throw New Exception("Remove: " + .MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by all three keys. It returns True and loads _Cols when the row is found.
    ''' When nothing is found it sets _Eof, sets _MsgError to "No hay datos", clears _Cols and
    ''' returns False. A query error also returns False with _Eof unchanged, so callers tell the two
    ''' cases apart by _Eof.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Descuento_Fec_Actualizacion"))
                .Selected(New TField("A", "Consecutivo"))

                .From(New TFrom("Descuento_Venta_Articulo_Excluido", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result table is added because Record_Load reads
                        ' _Data.Tables(0).
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception("ListKey: " + .MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' pParam is not used. The filter is Emp_Id and Descuento_Id from _Cols, and the rows are left
    ''' in _Data for the caller. An empty result still returns True, with _Eof set to True.
    ''' Afterwards _Cols is reset, so callers must set the keys again before another call.
    ''' </summary>
    Public Overrides Function List(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Articulo_Id"))

                .From(New TFrom("Descuento_Venta_Articulo_Excluido", "A", True))
                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "List")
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
    ''' Uses the same filter as List but returns typed records. Emp_Id and Consecutivo are left
    ''' unset on each item. An empty result gives an empty list, while an error gives Nothing, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function Lista() As List(Of TRegDescuentoVentaArticuloExcluido)
        Try
            Dim ListaDescuentos As New List(Of TRegDescuentoVentaArticuloExcluido)
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Descuento_Fec_Actualizacion"))

                .From(New TFrom("Descuento_Venta_Articulo_Excluido", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                If .Open Then
                    ' Rows are cast to Object, so Fila("...") indexes each DataRow late-bound, and
                    ' each value is converted when it is assigned to the typed property.
                    ListaDescuentos = (From Fila In .Data.Rows.Cast(Of Object)() _
                                Select New TRegDescuentoVentaArticuloExcluido With { _
                                    .Descuento_Id = Fila("Descuento_Id"), _
                                    .Articulo_Id = Fila("Articulo_Id"), _
                                    .Fec_Actualizacion = Fila("Descuento_Fec_Actualizacion")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
                Return ListaDescuentos
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Precondition: _Data.Tables(0) has at least one row. ListKey only calls this after RowCount
    ''' &gt; 0. Only the first row is read. Initialize runs first so the record starts from its
    ''' reset state before the row's values are copied in.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim rowTable As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = rowTable("Emp_Id")
        _Cols.Descuento_Id = rowTable("Descuento_Id")
        _Cols.Articulo_Id = rowTable("Articulo_Id")
        _Cols.Fec_Actualizacion = rowTable("Descuento_Fec_Actualizacion")
        _Cols.Consecutivo = rowTable("Consecutivo")
        rowTable = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1. No method in this class calls it, and rows take the keys supplied by the
    ''' caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function
End Class
