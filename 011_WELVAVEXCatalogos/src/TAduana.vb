' Reads and writes rows of the Aduana table, keyed by company id plus aduana id, by building SQL
' statements with TInsert, TUpdate, TDelete and TQuery over the inherited transaction's
' connection. The current record lives in _Cols. Insert, Modify, Remove and ListKey take their key
' values from it, and ListKey refills it through Record_Load from the one matching row. List and
' Lista return filtered sets ordered by name. Failures are logged through Save_Msg and copied to
' _MsgError, and the methods return False or Nothing instead of throwing.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio

Public Class TAduana : Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method here; the Col property below shadows the base class
    ''' member, so callers reach this typed record through a TAduana reference.
    ''' </summary>
    Private _Cols As New TRegAduana

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Shadows Property Col() As WELVAVEX.AccesoTablas.TRegAduana
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegAduana)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

        Try
            Dim _Y As New TInsert(_Transaccion.Conexion)
            _Y.Table = "Aduana"
            ' Emp_Id must already be set, because GetNext_Identity filters its MAX by company. The
            ' new id is written back into _Cols so the caller can read the key afterwards; for
            ' example, a company whose highest id is 7 gets 8.
            _Cols.Aduana_Id = GetNext_Identity()

            _Y.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Y.Into("Aduana_Id", New TValue(_Cols.Aduana_Id))
            _Y.Into("Aduana_Nombre", New TValue(_Cols.Nombre))
            _Y.Into("Aduana_Direccion", New TValue(_Cols.Direccion))

            _Y.Into("Aduana_Telefono", New TValue(_Cols.Telefono))
            _Y.Into("Aduana_Fax", New TValue(_Cols.Fax))
            _Y.Into("Aduana_Email", New TValue(_Cols.Email))
            ' The update timestamp comes from the local clock via Now, not from the record.
            _Y.Into("Aduana_Fec_Actualizacion", New TValue(Now))
            If _Y.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Y.MSG_Error, "Insert")
                _MsgError = _Y.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

        ' Emp_Id and Aduana_Id are never changed here; they only pick the row, so the key must be
        ' loaded or set before calling.
        Try
            Dim _U As New TUpdate(_Transaccion.Conexion)
            _U.Table = "Aduana"

            _U.SetValue("Aduana_Nombre", New TValue(_Cols.Nombre))
            _U.SetValue("Aduana_Direccion", New TValue(_Cols.Direccion))
            _U.SetValue("Aduana_Telefono", New TValue(_Cols.Telefono))
            _U.SetValue("Aduana_Fax", New TValue(_Cols.Fax))
            _U.SetValue("Aduana_Email", New TValue(_Cols.Email))
            _U.SetValue("Aduana_Fec_Actualizacion", New TValue(Now))

            ' Both key parts are required in the filter, because Aduana_Id numbering restarts per
            ' company and the id alone can match rows of several companies.
            _U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _U.Where(New TField("Aduana_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aduana_Id))
            If _U.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _U.MSG_Error, "Modify")
                _MsgError = _U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try
            Dim _D As New TDelete(_Transaccion.Conexion)
            _D.Table = "Aduana"

            ' Same two-part key as Modify, so only the one row of this company is deleted.
            _D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _D.Where(New TField("Aduana_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aduana_Id))
            If _D.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _D.MSG_Error, "Remove")
                _MsgError = _D.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single record named by _Cols.Emp_Id and _Cols.Aduana_Id into _Data and _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            _Q.Selected(New TField("A", "Emp_Id"))
            _Q.Selected(New TField("A", "Aduana_Id"))
            _Q.Selected(New TField("A", "Aduana_Nombre"))
            _Q.Selected(New TField("A", "Aduana_Direccion"))
            _Q.Selected(New TField("A", "Aduana_Telefono"))
            _Q.Selected(New TField("A", "Aduana_Fax"))
            _Q.Selected(New TField("A", "Aduana_Email"))

            _Q.From(New TFrom("Aduana", "A", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q.Where(New TField("Aduana_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aduana_Id))

            If _Q.Open Then
                ' With zero rows, _Eof is set, _Cols is reset and False is returned with the
                ' message "No hay datos", so a caller cannot tell "not found" from a failed query
                ' by the return value alone.
                If _Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so the new result becomes Tables(0), the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_Q.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Q.MSG_Error, "ListKey")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when nothing matches; _Eof tells whether rows came back. Columns are
    ''' aliased Id, Nombre and Teléfono, and _Cols is reset so no single record stays current after
    ''' a listing.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            _Q.Selected(New TField("A", "Aduana_Id", "Id"))
            _Q.Selected(New TField("A", "Aduana_Nombre", "Nombre"))
            _Q.Selected(New TField("A", "Aduana_Telefono", "Teléfono"))
            _Q.From(New TFrom("Aduana", "A", True))
            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A Nombre filter adds a Parecido match on the name and an Id filter adds an equality
            ' on the id; any other TipoFiltro leaves only the company filter, listing every aduana
            ' of the company.
            If Param.TipoFiltro = TParam.Nombre Then
                _Q.Where(New TField("A", "Aduana_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Q.Where(New TField("A", "Aduana_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            _Q.OrdenBy(New TField("A", "Aduana_Nombre"), TipoOrden.Ascendente)
            If _Q.Open Then

                _Eof = Not _Q.RowCount > 0

                Clear()
                _Data.Tables.Add(_Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Q.MSG_Error, "List")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns typed records and leaves _Data and _Eof untouched.
    ''' On failure it returns Nothing rather than an empty list, so callers must check for it.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAduana)
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegAduana)
            _Q.Selected(New TField("A", "Aduana_Id", "Id"))
            _Q.Selected(New TField("A", "Aduana_Nombre", "Nombre"))
            _Q.Selected(New TField("A", "Aduana_Telefono", "Teléfono"))
            _Q.From(New TFrom("Aduana", "A", True))
            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _Q.Where(New TField("A", "Aduana_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Q.Where(New TField("A", "Aduana_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            _Q.OrdenBy(New TField("A", "Aduana_Nombre"), TipoOrden.Ascendente)
            If _Q.Open Then
                ' Only Aduana_Id, Nombre and Telefono are filled; Emp_Id, Direccion, Fax and Email
                ' keep whatever a new TRegAduana holds. Indexing the late-bound row by its alias
                ' compiles because Option Strict is off.
                _Lista = (From A As Object In _Q.Data.Rows
                        Select New TRegAduana With {
                              .Aduana_Id = A("Id"),
                              .Nombre = A("Nombre"),
                              .Telefono = A("Teléfono")
                        }).ToList()
            Else
                Throw New Exception(_Q.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of Tables(0), so it needs at least one row there; ListKey calls it
    ''' only after checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Aduana_Id = .Item("Aduana_Id")
            ' Null text columns become empty strings, while Emp_Id and Aduana_Id are copied as
            ' they are.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Aduana_Nombre")), .Item("Aduana_Nombre"), "")
            _Cols.Direccion = IIf(Not IsDBNull(.Item("Aduana_Direccion")), .Item("Aduana_Direccion"), "")
            _Cols.Telefono = IIf(Not IsDBNull(.Item("Aduana_Telefono")), .Item("Aduana_Telefono"), "")
            _Cols.Fax = IIf(Not IsDBNull(.Item("Aduana_Fax")), .Item("Aduana_Fax"), "")
            _Cols.Email = IIf(Not IsDBNull(.Item("Aduana_Email")), .Item("Aduana_Email"), "")
        End With
    End Sub

    ''' <summary>
    ''' Returns the company's highest Aduana_Id plus one. MAX gives DBNull when the company has no
    ''' rows yet, so the first id is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Q As New TQuery(_Transaccion.Conexion)
        _Q.Selected(New TMax(New TField("A", "Aduana_id"), "Maximo"))
        _Q.From(New TFrom("Aduana", "A", True))
        _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _Q.Open Then
            If IsDBNull(_Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the other methods this one throws; inside Insert the exception lands in
            ' Insert's Catch, which logs it and returns False.
            Throw New Exception(_Q.MSG_Error)
        End If
    End Function
End Class
