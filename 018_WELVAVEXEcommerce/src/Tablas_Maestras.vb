' Provides two table managers built on TManagerTable that read e-commerce data through the
' connection handed to the base constructor. TEcoZona loads the zones of one company and call
' center from Eco_Zona into a list of TRegEcoZona records. TVentaEstadoHistorico loads the state
' history of the sale whose Venta value is held in Col, turning each stored two-letter state code
' into a Spanish label. Both list methods return Nothing when the query fails to open, finds no
' rows or throws, so callers must test for Nothing rather than for an empty list. Any exception is
' logged through Save_Msg and its message is kept in _MsgError.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos


Public Class TEcoZona
    Inherits TManagerTable

    ''' <summary>
    ''' Current record for this manager; Insert, ListKey and Record_Load reset it through
    ''' Initialize, and Col lets a caller read it or replace it with another instance.
    ''' </summary>
    Private _Cols As New TRegEcoZona


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEcoZona
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoZona)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Only resets the fields of the current record and reports success; if Initialize throws, the
    ''' error is logged, _MsgError holds its message and False is returned.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Cols.Initialize()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Modify() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Remove() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            _Cols.Initialize()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects Zona_id and Zona_Descripcion from Eco_Zona, aliased A, with one equality filter per
    ''' argument, for example Emp_id = 3 and CC_id = 7 when called with (3, 7).
    ''' </summary>
    Public Function ListaPorCallCenter(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer) As List(Of TRegEcoZona)
        Dim _Qry As TQuery
        Dim _ResultList As List(Of TRegEcoZona)
        Dim _RegZona As TRegEcoZona
        Try
            _ResultList = New List(Of TRegEcoZona)
            _Qry = New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_id"))
            _Qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Descripcion"))


            _Qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Zona", "A", True))
            _Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            _Qry.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pCC_Id))
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' Each row becomes a new record, so the list holds exactly one entry per
                    ' returned row, in the order of the query's DataTable.
                    For Each _rowReader As DataRow In _Qry.Data.Rows
                        _RegZona = New TRegEcoZona()
                        _RegZona.Zona_Id = _rowReader("Zona_id")
                        _RegZona.Descripcion = _rowReader("Zona_Descripcion")
                        _ResultList.Add(_RegZona)

                    Next
                Else
                    ' No matching zones gives Nothing, not an empty list, the same value as a
                    ' failed open or an exception.
                    _ResultList = Nothing
                End If
            Else
                _ResultList = Nothing
            End If


            Return _ResultList
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Returns the constant 1 without querying the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class


Public Class TVentaEstadoHistorico
    Inherits TManagerTable

    ''' <summary>
    ''' Record whose Venta value filters Lista, so Col.Venta must be set before Lista is called.
    ''' </summary>
    Private _Cols As New TRegEcoVentaEstadoHistorico

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEcoVentaEstadoHistorico
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoVentaEstadoHistorico)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads the state, date and comment rows of Eco_Venta_Historial_Estado for the Venta_Id taken
    ''' from _Cols.Venta, using unqualified fields because only one table is involved.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoVentaEstadoHistorico)

        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("Venta_Estado"))
            qry.Selected(New TField("Estado_Fecha"))
            qry.Selected(New TField("Estado_Comentario"))

            qry.From(New TFrom("Eco_Venta_Historial_Estado", True))
            qry.Where(New TField("Venta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Venta))

            Dim resultado As New List(Of TRegEcoVentaEstadoHistorico)
            If (qry.Open) Then
                If qry.RowCount > 0 Then
                    For Each _rowReader As DataRow In qry.Data.Rows
                        Dim registro As New TRegEcoVentaEstadoHistorico

                        ' The raw code passes through Traducir_Estado_Venta, so Estado holds the
                        ' readable label rather than the stored code; the date and comment are
                        ' copied as they come.
                        registro.Estado = Traducir_Estado_Venta(_rowReader("Venta_Estado"))
                        registro.Fecha = _rowReader("Estado_Fecha")
                        registro.Comentario = _rowReader("Estado_Comentario")

                        resultado.Add(registro)
                    Next
                Else
                    ' An empty history also returns Nothing, so it cannot be told apart from a
                    ' failed query.
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

            Return resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps the stored code to its label, for example "FA" gives "Facturada" and "RU" gives "En
    ''' Ruta de Entrega"; any code not listed falls to Case Else and gets the generic in-process
    ''' label instead of raising an error.
    ''' </summary>
    Private Function Traducir_Estado_Venta(ByVal pEstado As String) As String
        Select Case pEstado
            Case "OR"
                Return "Pedido Creado"
            Case "IM"
                Return "En Revisión de Existencia"
            Case "DE"
                Return "En Proceso de Despacho"
            Case "FA"
                Return "Facturada"
            Case "RU"
                Return "En Ruta de Entrega"
            Case "TE"
                Return "Entregada al Cliente"
            Case "BO"
                Return "Eliminada"
            Case Else
                Return "En proceso . . . "
        End Select
    End Function

    ''' <summary>
    ''' Resets the current record; indexing Tables(0).Rows(0) throws if _Data holds no table or no
    ''' row, and this method has no handler of its own.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim rowReader As DataRow = _Data.Tables(0).Rows(0)
        rowReader = Nothing
    End Sub

    ''' <summary>
    ''' Returns the constant -1 without querying the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return -1
    End Function

End Class
