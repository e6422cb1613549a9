' Saves and loads one row of Socio_Frecuente_Filtro5, an Id and a Nombre, through the TRegFiltro
' in _Cols. The write methods each build a single insert, update or delete on the base class
' connection and take their values from _Cols, while Record_Load fills _Cols from the first row of
' _Data. The Id for a new row is generated by GetNext_Identity as the highest Filtro5_Id plus one.
' A failed write reports through Save_Msg and _MsgError and returns False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.PlanLealtad
    Public Class TFiltro5 : Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Estructura de la Tupla"
        'Declaracion para la columnas de la fila
        Private _Cols As New TRegFiltro
        Const Valor_Llave As String = "12345678"
        Const Valor_Vector As String = "1234567890123456"
        Const Hash As String = "HASH_PLACEHOLDER"
        'Constructor de la clase Heredando de la clase Maestro
        Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
            MyBase.New(pConexion)
        End Sub
        ''' <summary>
        ''' Reading and writing Col works on the one _Cols object that Insert, Modify, Remove and
        ''' Record_Load all share.
        ''' </summary>
        Public Property Col() As TRegFiltro
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegFiltro)
                _Cols = value
            End Set
        End Property
#End Region
#Region "Insert, Modify, Remove"
        Public Overrides Function Insert() As Boolean
            Try
                Dim SQL As New TInsert(_Transaccion.Conexion)
                ' The caller's Id is overwritten: a table whose highest Filtro5_Id is 20 gives 21,
                ' and that value remains in _Cols after the insert. CInt throws above the Integer
                ' range, and the Catch turns that into False.
                _Cols.Id = CInt(GetNext_Identity)
                SQL.Table = "Socio_Frecuente_Filtro5"
                SQL.Into("Filtro5_Id", New TValue(_Cols.Id))
                SQL.Into("Filtro5_Nombre", New TValue(_Cols.Nombre))
                If SQL.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Insert")
                    _MsgError = SQL.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        Public Overrides Function Modify() As Boolean
            Try
                Dim SQL As New TUpdate(_Transaccion.Conexion)
                SQL.Table = "Socio_Frecuente_Filtro5"
                SQL.SetValue("Filtro5_Nombre", New TValue(_Cols.Nombre))
                ' Matches on _Cols.Id only and sets only Filtro5_Nombre, so the Id must come from
                ' an earlier Record_Load or Insert.
                SQL.Where(New TField("Filtro5_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If SQL.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Modify")
                    _MsgError = SQL.MSG_Error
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
                Dim SQL As New TDelete(_Transaccion.Conexion)
                SQL.Table = "Socio_Frecuente_Filtro5"
                ' The delete filter uses the Id alone, and any Nombre in _Cols is ignored.
                SQL.Where(New TField("Filtro5_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If SQL.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Remove")
                    _MsgError = SQL.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
#End Region
#Region "List"
        Public Overrides Function ListKey() As Boolean
            Return True
        End Function

        Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
            Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region
#Region "Funciones Auxiliares"
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            ' Only the first row of _Data's first table is read, so an empty result would fail
            ' here; Initialize above makes sure no field from an earlier record remains.
            With _Data.Tables(0).Rows(0)
                _Cols.Id = .Item("Filtro5_Id")
                _Cols.Nombre = .Item("Filtro5_Nombre")
            End With
        End Sub
        Protected Overrides Function GetNext_Identity() As Long
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TMax(New TField("A", "Filtro5_Id"), "Maximo"))
            SQL.From(New TFrom("Socio_Frecuente_Filtro5", "A", True))
            If SQL.Open Then
                ' An empty table gives a null maximum, so numbering starts at 1.
                If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then Return 1
                Return SQL.Data.Rows(0).Item("Maximo") + 1
            Else
                ' The thrown message is the query's own error text, which Insert's Catch then
                ' saves to _MsgError.
                Throw New Exception(SQL.MSG_Error)
            End If
        End Function
#End Region
    End Class
End Namespace
