' Reads and writes rows of the Precio_Politica_X_Tipo_Articulo table, each linking a company and a
' price policy to an article type. The caller fills the keys in Col, then calls Insert, Modify,
' Remove, ListKey or List. Each of these builds a query object on the shared transaction
' connection and reads its values from _Cols at call time. ListKey loads the single matched row
' back into _Cols through Record_Load, while List leaves its rows in _Data and resets _Cols. Each
' of these methods reports failure by returning False, logging through Save_Msg and keeping the
' text in _MsgError instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' -----------------------------------------------------------------------------
''' Class	  : TPrecioPoliticaTipoArticulo
''' 
''' -----------------------------------------------------------------------------
''' <summary>
'''     Maneja la lista de precios.
'''     Se usa de la siguiente manera:
'''     [ 1 ] - Inicializamos las variables via new().
'''     [ 2 ] - Ejecutamos la acción que necesitemos. Consultar la llave, listar, insertar, actualizar y/o
'''     eliminar un objeto de acuerdo con las propiedades.
''' 
''' </summary>
''' -----------------------------------------------------------------------------
Public Class TPrecioPoliticaTipoArticulo
    Inherits TManagerTable


    ''' <summary>
    ''' Current record: the queries take their keys from it, and ListKey writes the found row back
    ''' into it.
    ''' </summary>
    Private _Cols As New TRegPrecioPoliticaTipoArticulo

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Replacing the record here changes what every later call reads, because the methods use _Cols
    ''' directly and never copy it.
    ''' </summary>
    Public Property Col() As TRegPrecioPoliticaTipoArticulo
        Get
            Return _Cols
        End Get

        Set(ByVal Value As TRegPrecioPoliticaTipoArticulo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim insQuery As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            insQuery.Table = "Precio_Politica_X_Tipo_Articulo"
            insQuery.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            insQuery.Into("Politica_Id", New TValue(_Cols.Politica_Id))
            insQuery.Into("Tipo_Articulo_Id", New TValue(_Cols.Tipo_Articulo_Id))

            ' The modification date comes from the local clock at insert time, not from the
            ' record.
            insQuery.Into("Politica_Tipo_Articulo_Fecha_Modificacion", New TValue(Now))

            ' A False from Execute and a thrown exception end the same way: the message is logged
            ' under "Insert", stored in _MsgError, and False is returned.
            If insQuery.Execute() Then
                Return True
            Else
                Save_Msg(Me, insQuery.MSG_Error, "Insert")
                _MsgError = insQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean

        Try

            Dim insQuery As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            insQuery.Table = "Precio_Politica_X_Tipo_Articulo"
            insQuery.SetValue("Tipo_Articulo_Id", New TValue(_Cols.Tipo_Articulo_Id))
            ' The row is matched on all three key columns of the current record.
            insQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            insQuery.Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
            insQuery.Where(New TField("Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Articulo_Id))

            If insQuery.Execute() Then
                Return True
            Else
                Save_Msg(Me, insQuery.MSG_Error, "Update")
                _MsgError = insQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean

        Try

            Dim delQuery As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            delQuery.Table = "Precio_Politica_X_Tipo_Articulo"
            ' Only company and policy are filtered, so one call deletes every article type row of
            ' that policy, whatever _Cols.Tipo_Articulo_Id holds.
            delQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            delQuery.Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))

            If delQuery.Execute() Then
                Return True
            Else
                Save_Msg(Me, delQuery.MSG_Error, "Remove")
                _MsgError = delQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim selQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            selQuery.Selected(New TField("A", "Emp_Id"))
            selQuery.Selected(New TField("A", "Politica_Id"))
            selQuery.Selected(New TField("A", "Tipo_Articulo_Id"))

            selQuery.From(New TFrom("Precio_Politica_X_Tipo_Articulo", "A", True))

            ' All three keys must be set before calling, since each one is an equality filter.
            selQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            selQuery.Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
            selQuery.Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Articulo_Id))

            If selQuery.Open() Then
                ' An empty result is not a query error: _Eof becomes True, _MsgError gets "No hay
                ' datos", _Cols is reset and False is returned, so callers must check _Eof or the
                ' message to tell the two cases apart.
                If selQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), so the result must be the first table
                    ' in _Data when it runs.
                    _Data.Tables.Add(selQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, selQuery.MSG_Error, "ListKey")
                _MsgError = selQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the article types of one policy, taking the company from Param.Empresa and the policy
    ''' from Param.Id rather than from _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            Dim selQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            selQuery.Selected(New TField("A", "Politica_Id", "Politica_Id"))
            selQuery.Selected(New TField("A", "Tipo_Articulo_Id", "Tipo_Articulo_Id"))

            selQuery.From(New TFrom("Precio_Politica_X_Tipo_Articulo", "A", True))

            selQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            selQuery.Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' With TParam.ConFiltro the rows are further limited to article types in the set built
            ' from Param.Nombre; any other TipoFiltro lists every type of the policy.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.ConFiltro Then

                selQuery.Where(New TField("Tipo_Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.Nombre))

            End If

            If selQuery.Open() Then
                ' Unlike ListKey, zero rows still return True, with _Eof set to True to mark the
                ' empty result.
                _Eof = selQuery.RowCount <= 0

                Clear()

                _Data.Tables.Add(selQuery.Data)

                _MsgError = ""

                ' The record is reset because a list has no single current row; callers read the
                ' table in _Data instead.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, selQuery.MSG_Error, "List")
                _MsgError = selQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets _Cols and copies the first row of the first table in _Data into it; in this class it
    ''' is called only from ListKey after at least one row was found.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = .Item("Emp_Id")

            _Cols.Politica_Id = .Item("Politica_Id")

            _Cols.Tipo_Articulo_Id = .Item("Tipo_Articulo_Id")

        End With

    End Sub

    ''' <summary>
    ''' Proposes the next policy id for the company in _Cols.Emp_Id as the highest Politica_Id in
    ''' this table plus one.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim selQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        selQuery.Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
        selQuery.From(New TFrom("Precio_Politica_X_Tipo_Articulo", "A", True))

        selQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If selQuery.Open() Then
            ' MAX over no rows gives NULL, so a company with no rows starts at 1; if its highest
            ' id is 7 the result is 8.
            If IsDBNull(selQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(selQuery.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' A failed query also yields 1, and nothing is logged or stored in _MsgError.
            Return 1
        End If

    End Function

End Class
