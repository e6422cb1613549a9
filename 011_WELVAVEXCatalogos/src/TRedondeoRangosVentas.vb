' Keeps a company's sales price ranges in table Rangos_Venta_Bajo_Costo, where each row is keyed
' by Emp_Id, Rango_Desde and Rango_Hasta and carries a Porcentaje_Utilidad. Insert, Modify, Remove
' and ListKey all read their key and values from the shared _Cols record and run on the base
' class's transaction connection. Remove calls ListKey first, so it has the row's Consecutivo when
' it writes a deletion-log entry. A failure sets _MsgError and returns False or Nothing instead of
' throwing, and rollback is left to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad

Public Class TRedondeoRangosVentas
    Inherits TManagerTable

    ''' <summary>
    ''' Current row buffer shared by every method. Set Emp_Id, Desde and Hasta before calling
    ''' Modify, Remove or ListKey, because Record_Load and ListKey overwrite it.
    ''' </summary>
    Private _Cols As TRegRedondeoRangosVentas

#Region "Getters/Setters"
    Public Property Col() As TRegRedondeoRangosVentas
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegRedondeoRangosVentas)
            _Cols = value
        End Set
    End Property
#End Region
#Region "Operaciones Generales"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty record so Col is never Nothing before the first load.
        _Cols = New TRegRedondeoRangosVentas
    End Sub

    ''' <summary>
    ''' Writes the five columns taken from _Cols. Consecutivo is not sent here. On failure the
    ''' message is logged with Save_Msg, copied to _MsgError, and False is returned without
    ''' rollback.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim _SqlIns As TInsert
        Try

            _SqlIns = New TInsert(_Transaccion.Conexion)
            _SqlIns.Table = "Rangos_Venta_Bajo_Costo"
            '---
            _SqlIns.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _SqlIns.Into("Rango_Desde", New TValue(_Cols.Desde))
            _SqlIns.Into("Rango_Hasta", New TValue(_Cols.Hasta))
            _SqlIns.Into("Porcentaje_Utilidad", New TValue(_Cols.Utilidad))
            ' The update stamp is the local clock at the moment of the call, not a value from
            ' _Cols.
            _SqlIns.Into("Rango_Fec_Actualizacion", New TValue(Now))
            '---
            If _SqlIns.Execute Then
                Insert = True
            Else
                Save_Msg(Me, _SqlIns.MSG_Error, "Insert")
                _MsgError = _SqlIns.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Only the percentage and the timestamp change. The range bounds are part of the filter, so
    ''' Modify cannot move a range; to change Desde or Hasta, remove the row and insert a new one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _SqlUpd As TUpdate
        Try
            _SqlUpd = New TUpdate(_Transaccion.Conexion)
            _SqlUpd.Table = "Rangos_Venta_Bajo_Costo"
            '----
            _SqlUpd.SetValue("Porcentaje_Utilidad", New TValue(_Cols.Utilidad))
            _SqlUpd.SetValue("Rango_Fec_Actualizacion", New TValue(Now))
            '----
            _SqlUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SqlUpd.Where(New TField("Rango_Desde"), OperadoresFiltros.Igual, New TValue(_Cols.Desde))
            _SqlUpd.Where(New TField("Rango_Hasta"), OperadoresFiltros.Igual, New TValue(_Cols.Hasta))
            '---
            If _SqlUpd.Execute Then
                Modify = True
            Else
                Save_Msg(Me, _SqlUpd.MSG_Error, "Modify")
                _MsgError = _SqlUpd.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Dim _SqlDlt As TDelete
        Dim _BitTable As TBitTablaBorrar
        Try
            ' Reloads the stored row so _Cols.Consecutivo is filled in for the log entry written
            ' after the delete. The result of this call is not checked.
            ListKey()
            '-----
            _SqlDlt = New TDelete(_Transaccion.Conexion)
            _SqlDlt.Table = "Rangos_Venta_Bajo_Costo"
            '----
            '----
            _SqlDlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SqlDlt.Where(New TField("Rango_Desde"), OperadoresFiltros.Igual, New TValue(_Cols.Desde))
            _SqlDlt.Where(New TField("Rango_Hasta"), OperadoresFiltros.Igual, New TValue(_Cols.Hasta))
            '---
            If _SqlDlt.Execute Then
                ' The log entry is written only when a row was actually deleted. A key matching 0
                ' rows still returns True, with nothing logged.
                If _SqlDlt.RowAfected > 0 Then
                    _BitTable = New TBitTablaBorrar(_Transaccion.Conexion)
                    _BitTable.Col.Tabla_Nombre = "Rangos_Venta_Bajo_Costo"
                    _BitTable.Col.Consecutivo = _Cols.Consecutivo
                    ' If the log insert fails, the exception goes to the Catch below, and Remove
                    ' returns False even though the delete has already run. The caller must decide
                    ' whether to roll back.
                    If Not _BitTable.Insert() Then
                        Throw New Exception(_BitTable.MSG_Error)
                    End If
                End If
                Return True
            Else
                'aqui no va Transaction.rollBack. El llamador es el que decide
                Save_Msg(Me, _SqlDlt.MSG_Error, "Remove")
                _MsgError = _SqlDlt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            'aqui no va rollBack. El llamador es el que decide
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carga los datos de un solo registro por su clave primaria
    ''' </summary>
    ''' <returns>Retorna verdadero si logro cargar el registro, en caso contrario falso.
    ''' Ejemplo. Si se retorna falso, revise la descripcion del error en la propiedad MsgError.</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 14-Nov-2010. Adaptacion a Nueva Version.
    ''' </history>
    Public Overrides Function ListKey() As Boolean
        Dim _SqlQry As TQuery
        Try
            _SqlQry = New TQuery(_Transaccion.Conexion)
            '---
            _SqlQry.Selected(New TField("A", "Emp_Id"))
            _SqlQry.Selected(New TField("A", "Rango_Desde"))
            _SqlQry.Selected(New TField("A", "Rango_Hasta"))
            _SqlQry.Selected(New TField("A", "Porcentaje_Utilidad"))
            _SqlQry.Selected(New TField("A", "Consecutivo"))
            _SqlQry.From(New TFrom("Rangos_Venta_Bajo_Costo", "A", True))
            '---
            _SqlQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SqlQry.Where(New TField("A", "Rango_Desde"), OperadoresFiltros.Igual, New TValue(_Cols.Desde))
            _SqlQry.Where(New TField("A", "Rango_Hasta"), OperadoresFiltros.Igual, New TValue(_Cols.Hasta))
            '----
            If _SqlQry.Open Then
                ' A hit clears _Data and adds this result as its table, then Record_Load copies
                ' the first row into _Cols.
                If _SqlQry.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the old contents must be cleared
                    ' before this result is added.
                    Clear()
                    _Data.Tables.Add(_SqlQry.Data)
                    Record_Load()
                    ListKey = True
                Else
                    ' When no row is found, the whole record is reset, key fields included.
                    ' Callers must set the key again before the next keyed call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, _SqlQry.MSG_Error, "ListKey")
                _MsgError = _SqlQry.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            List = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Returns every range of the company in Param.Empresa, using aliased columns. The records it
    ''' builds carry only Desde, Hasta and Utilidad, not Emp_Id or Consecutivo. Zero rows give an
    ''' empty list, and an error gives Nothing with _MsgError set.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegRedondeoRangosVentas)
        Dim _SqlQry As TQuery
        Try
            _SqlQry = New TQuery(_Transaccion.Conexion)

            Dim pLista As New List(Of TRegRedondeoRangosVentas)
            '-Parametros-
            _SqlQry.Selected(New TField("A", "Rango_Desde", "Desde"))
            _SqlQry.Selected(New TField("A", "Rango_Hasta", "Hasta"))
            _SqlQry.Selected(New TField("A", "Porcentaje_Utilidad", "Porcentaje"))
            _SqlQry.From(New TFrom("Rangos_Venta_Bajo_Costo", "A", True))
            '---
            _SqlQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If _SqlQry.Open Then
                ' Each row is read through late binding by its alias name, so the alias strings
                ' here must match those given to Selected above.
                pLista = (From A In _SqlQry.Data.Rows.Cast(Of Object)() _
                                Select New TRegRedondeoRangosVentas With {.Desde = A("Desde"), .Hasta = A("Hasta"), .Utilidad = A("Porcentaje")}).ToList
            Else
                Throw New Exception(_SqlQry.MSG_Error)
            End If
            Lista = pLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like Lista, but the company comes from _Cols.Emp_Id, so Col.Emp_Id must be set first. On
    ''' error it only sets _MsgError and returns Nothing, with no Save_Msg log entry.
    ''' </summary>
    Public Function Lista_Para_Redondeo() As List(Of TRegRedondeoRangosVentas)
        Dim _SqlQry As TQuery
        Try
            Dim pListaRangos = New List(Of TRegRedondeoRangosVentas)
            _SqlQry = New TQuery(_Transaccion.Conexion)
            '--Parametros--
            _SqlQry.Selected(New TField("A", "Rango_Desde"))
            _SqlQry.Selected(New TField("A", "Rango_Hasta"))
            _SqlQry.Selected(New TField("A", "Porcentaje_Utilidad"))
            _SqlQry.From(New TFrom("Rangos_Venta_Bajo_Costo", "A", True))
            '----
            _SqlQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            '---
            If _SqlQry.Open Then
                ' Here rows are read by their real column names, because no aliases were given in
                ' the select list.
                pListaRangos = (From A In _SqlQry.Data.Rows.Cast(Of Object)() _
                                Select New TRegRedondeoRangosVentas With {.Desde = A("Rango_Desde"), .Hasta = A("Rango_Hasta"), .Utilidad = A("Porcentaje_Utilidad")}).ToList
            Else
                Throw New Exception(_SqlQry.MSG_Error)
            End If
            Lista_Para_Redondeo = pListaRangos
        Catch ex As Exception
            _MsgError = ex.Message
            Lista_Para_Redondeo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assumes ListKey has just placed at least one row in the first table of _Data. Initialize
    ''' runs first so the record holds no values from the previous row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Desde = .Item("Rango_Desde")
            _Cols.Hasta = .Item("Rango_Hasta")
            _Cols.Utilidad = .Item("Porcentaje_Utilidad")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub

    ''' <summary>
    ''' Always returns the constant 1; the key here is the composite range, not a generated number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function

    ''' <summary>
    ''' Deletes every range of the company in _Cols.Emp_Id in one statement. Unlike Remove, it
    ''' writes no deletion-log entry and no Save_Msg message. Success depends only on Execute, not
    ''' on how many rows were affected.
    ''' </summary>
    Protected Function EliminarRangos() As Boolean
        Dim _SqlDlt As TDelete
        Try
            _SqlDlt = New TDelete(_Transaccion.Conexion)
            _SqlDlt.Table = "Rangos_Venta_Bajo_Costo"
            '----
            _SqlDlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            '---
            If _SqlDlt.Execute Then
                EliminarRangos = True
            Else
                _MsgError = _SqlDlt.MSG_Error
                EliminarRangos = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            EliminarRangos = False
        End Try
    End Function
    '---
#End Region
End Class
