' Reads and writes rows of the Descuento_Venta_Departamento table, which links a company, a
' discount and a department. Every statement takes its values from the record held in Col, so
' callers fill Col before calling Insert, Modify, Remove or a query. ListKey copies the first
' matching row back into Col through Record_Load. List leaves the raw rows in the inherited data
' set and resets Col, while Lista and Lista_Descuento return typed record lists instead. Each
' method catches its own errors, logs them with Save_Msg, keeps the text in _MsgError and reports
' failure through False or Nothing rather than throwing.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TDescuentoVentaDepartamento
    Inherits TManagerTable


    ''' <summary>
    ''' Current record. Its three ids are the filter for every statement, and ListKey overwrites
    ''' them with the row it reads. The Col setter replaces the whole record object.
    ''' </summary>
    Dim _Cols As New TRegDescuentoVentaDepto
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegDescuentoVentaDepto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescuentoVentaDepto)
            _Cols = value
        End Set
    End Property

#Region "Metodos"

    ''' <summary>
    ''' Adds one link row from Col's three ids. The timestamp is the application's local clock time,
    ''' not a value taken from Col. On a failed Execute the builder's message is logged and also
    ''' kept in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim AInsert As New TInsert(_Transaccion.Conexion)
            With AInsert
                .Table = "Descuento_Venta_Departamento"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
                .Into("Depto_Id", New TValue(_Cols.Depto_Id))
                .Into("Descuento_Fec_Actualizacion", New TValue(Now))

                If .Execute Then
                    Return True
                Else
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

    Public Overrides Function Modify() As Boolean
        Try
            Dim AUpdate As New TUpdate(_Transaccion.Conexion)
            With AUpdate

                .Table = "Descuento_Venta_Departamento"

                ' All three columns are the key, so only the update timestamp changes.
                .SetValue("Descuento_Fec_Actualizacion", New TValue(Now))

                ' The filter uses all three ids of Col, the same columns Insert writes, so Col
                ' must hold the full key before calling.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))

                If .Execute Then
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
    ''' Deletes by the same three-id filter as Modify. Col itself is left unchanged, so it still
    ''' holds the removed key afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim ADelete As New TDelete(_Transaccion.Conexion)
            With ADelete

                .Table = "Descuento_Venta_Departamento"

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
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
    ''' Looks up one link by its full key and returns True only when a row exists. With no row it
    ''' sets _Eof, puts "No hay datos" in _MsgError, resets Col and returns False. A missing link
    ''' and a failed query both give False, and callers tell them apart by _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim AQuery As New TQuery(_Transaccion.Conexion)
            With AQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Depto_Id"))

                .From(New TFrom("Descuento_Venta_Departamento", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                .Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result is added because Record_Load reads table 0,
                        ' row 0.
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
    ''' Uses the same full-key filter as ListKey, but an empty result still returns True. _Eof tells
    ''' whether rows came back, the rows stay in the inherited data set, and Col is reset rather
    ''' than loaded. Example: with no matching link it returns True, sets _Eof = True and adds an
    ''' empty table.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim AQuery As New TQuery(_Transaccion.Conexion)
            With AQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Depto_Id"))

                .From(New TFrom("Descuento_Venta_Departamento", "A", True))

                .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                .Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                .Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                    Else
                        _Eof = True
                    End If
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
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
    ''' Filters on company and discount only, so it returns every department linked to that discount
    ''' in that company. No rows gives an empty list, while a failed query gives Nothing, so callers
    ''' must check for Nothing before iterating.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaDepto)
        Try

            ' define query
            Dim AQuery As New TQuery(_Transaccion.Conexion)
            Dim ListaDatos = New List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaDepto)()

            With AQuery

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Depto_Id"))

                .From(New TFrom("Descuento_Venta_Departamento", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Rows are late-bound Objects, so A!Emp_ID is a by-name column lookup at
                        ' run time. DataTable column names are matched without regard to case, so
                        ' Emp_ID and Descuento_ID find the selected Emp_Id and Descuento_Id.
                        ListaDatos = (From A In .Data.Rows.Cast(Of Object)()
                                Select New TRegDescuentoVentaDepto With {.Emp_Id = A!Emp_ID, .Descuento_Id = A!Descuento_ID, .Depto_Id = A!Depto_Id}).ToList()
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    ListaDatos = Nothing
                End If
                Return ListaDatos
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Filters on the discount alone, so it returns links for every company and department using
    ''' that discount. A failed Open is turned into an exception so that the single Catch logs it
    ''' under "Lista" and returns Nothing.
    ''' </summary>
    Public Function Lista_Descuento(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaDepto)
        Try

            Dim _list As New List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaDepto)
            Dim AQuery As New TQuery(_Transaccion.Conexion)
            With AQuery
                .Selected(New TField("A", "Descuento_Id"))
                .Selected(New TField("A", "Depto_Id"))
                .Selected(New TField("A", "Emp_Id"))


                .From(New TFrom("Descuento_Venta_Departamento", "A", True))


                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

                If .Open Then
                    ' No RowCount check is needed here: zero rows simply give an empty list.
                    _list = (From A In .Data.Rows.Cast(Of Object)()
                            Select New TRegDescuentoVentaDepto With {.Emp_Id = A!Emp_ID, .Descuento_Id = A!Descuento_ID, .Depto_Id = A!Depto_Id}).ToList()
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return _list
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Resets Col, then copies row 0 of table 0 into it. It assumes at least one row, which ListKey
    ''' checks before calling it. Only the three ids are read because the queries select nothing
    ''' else.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = !Emp_Id
            _Cols.Descuento_Id = !Descuento_Id
            _Cols.Depto_Id = !Depto_Id

        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 without reading the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region

End Class
