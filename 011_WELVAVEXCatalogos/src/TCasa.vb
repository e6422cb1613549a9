' Reads and writes one company's rows in the Casa table through the TInsert, TUpdate, TDelete and
' TQuery builders on the inherited transaction's connection. Insert, Modify, Remove and ListKey
' share the _Cols record: the caller fills Col first, and reads Col back after ListKey or Insert.
' Lista and Casa_ListaEcommerce build new TRegCasa records through Filas and leave Col untouched.
' Failures are logged with Save_Msg and kept in _MsgError, and the method returns False or Nothing
' instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
''' <summary>
''' Casa rows (the houses/brands an item belongs to) of one company, keyed by Emp_Id plus Casa_Id.
''' Insert, Modify, Remove and ListKey read their keys and values from Col.
''' </summary>
Public Class TCasa
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The one record that every single-row method reads its keys from; ListKey, Record_Load and
    ''' Insert overwrite its fields, and assigning Col replaces the record itself.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegCasa
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegCasa
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegCasa)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Casa_Id is the company's next number; it is left in Col for the caller.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Cmd As New TInsert(_Transaccion.Conexion)
            ' The next number is taken from Col.Emp_Id, so Emp_Id must be set before Insert.
            ' Casa_Id stays in Col even when the insert then fails, and GetNext_Identity throws
            ' when its query fails, which the Catch turns into False.
            _Cols.Casa_Id = CInt(GetNext_Identity())
            With Cmd
                .Table = "Casa"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Casa_Id", New TValue(_Cols.Casa_Id))
                .Into("Casa_Nombre", New TValue(_Cols.Nombre))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Casa_Nombre changes; Emp_Id and Casa_Id pick the row and are never rewritten.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            With Cmd
                .Table = "Casa"
                .SetValue("Casa_Nombre", New TValue(_Cols.Nombre))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Casa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Casa_Id))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As New TDelete(_Transaccion.Conexion)
            With Cmd
                .Table = "Casa"
                ' Both conditions are needed; with Emp_Id alone the delete would reach every Casa
                ' of the company.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Casa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Casa_Id))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Remove")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one Casa into Col. False when nothing matches (Eof set) or on error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Casa_Id"))
                .Selected(New TField("A", "Casa_Nombre"))
                .From(New TFrom("Casa", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Casa_Id))
            End With
            If Consulta.Open Then
                ' An empty result is not a query error: Eof is set, Col is reset and "No hay
                ' datos" is stored without logging. A caller tells "not found" from "failed" by
                ' Eof.
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so Tables(0), which Record_Load
                    ' reads, is this query's result and not an earlier one.
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The company's Casas by name; TParam.Filtro matches the name with Like and TParam.Id one id.
    ''' An empty list when nothing matches, Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegCasa)
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            Dim ListaResultado As New List(Of WELVAVEX.AccesoTablas.TRegCasa)
            With Resultado
                ' The aliases EmpId, Id and Nombre are the names Filas reads, so they must change
                ' together.
                .Selected(New TField("A", "Emp_Id", "EmpId"))
                .Selected(New TField("A", "Casa_Id", "Id"))
                .Selected(New TField("A", "Casa_Nombre", "Nombre"))
                .From(New TFrom("Casa", "A", True))
                ' Param is read with no Nothing check; a Nothing Param fails here, and the Catch
                ' returns Nothing. The company filter always applies, and any other TipoFiltro
                ' lists all of the company's Casas.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Filtro Then
                    .Where(New TField("A", "Casa_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("A", "Casa_Nombre"), TipoOrden.Ascendente)
            End With
            If Resultado.Open Then
                ListaResultado = Filas(Resultado)
            Else
                Save_Msg(Me, Resultado.MSG_Error, "Lista")
                _MsgError = Resultado.MSG_Error
                ListaResultado = Nothing
            End If
            Return ListaResultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every Casa of pEmp_Id, for the online shop.
    ''' </summary>
    Public Function Casa_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegCasa)
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            With Resultado
                .Selected(New TField("A", "Emp_Id", "EmpId"))
                .Selected(New TField("A", "Casa_Id", "Id"))
                .Selected(New TField("A", "Casa_Nombre", "Nombre"))
                .From(New TFrom("Casa", "A", True))
                ' Unlike Lista, there is no name or id filter and no ORDER BY, so the row order is
                ' whatever the database returns.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            End With
            If Resultado.Open Then
                Return Filas(Resultado)
            Else
                Save_Msg(Me, Resultado.MSG_Error, "Casa_ListaEcommerce")
                _MsgError = Resultado.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Private Function Filas(ByVal pConsulta As TQuery) As List(Of WELVAVEX.AccesoTablas.TRegCasa)
        ' Each row becomes a new TRegCasa, and no rows give an empty list. A null name becomes "",
        ' but EmpId and Id go through CInt unchecked.
        Return (From A In pConsulta.Data.Rows
                Select New WELVAVEX.AccesoTablas.TRegCasa With {
                    .Emp_Id = CInt(A("EmpId")),
                    .Casa_Id = CInt(A("Id")),
                    .Nombre = IIf(IsDBNull(A("Nombre")), "", A("Nombre"))}).ToList
    End Function

    ''' <summary>
    ''' Only the first row is read; ListKey calls this after RowCount &gt; 0, so Rows(0) exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Casa_Id = CInt(.Item("Casa_Id"))
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Casa_Nombre")), .Item("Casa_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' MAX(Casa_Id) + 1 within the company; 1 for the first one.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Resultado As New TQuery(_Transaccion.Conexion)
        With Resultado
            .Selected(New TMax(New TField("A", "Casa_Id"), "Maximo"))
            .From(New TFrom("Casa", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        End With
        If Not Resultado.Open Then Throw New Exception(Resultado.MSG_Error)
        ' MAX over no rows yields one DBNull row, hence the check. For ids 1, 2 and 5 the result
        ' is 6, gaps are not reused, and a company with no Casa gets 1.
        If Not IsDBNull(Resultado.Data.Rows(0).Item("Maximo")) Then
            Return Resultado.Data.Rows(0).Item("Maximo") + 1
        End If
        Return 1
    End Function

End Class
