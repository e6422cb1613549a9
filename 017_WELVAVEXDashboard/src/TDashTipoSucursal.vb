' Manages the Tipo_Sucursal table of branch types, each keyed by company and type id and carrying
' a name. TipoSucursal_Inserta calls Remove and then writes each incoming record through the
' shared _Cols buffer and Insert. ListKey reads one type by the Emp_Id and TipoSucursal_Id
' currently in _Cols and stores the result in the base class's _Data. Record_Load then copies the
' first row back into _Cols, so a caller sets the key on Col, calls ListKey and reads the name
' from Col. GetNext_Identity proposes the next type id from the table's maximum.
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TDashTipoSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Declaraciones"
    ''' <summary>
    ''' Serves three roles: the key ListKey filters on, the record ListKey fills in, and the buffer
    ''' Insert writes from.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegTipoSucursalDash
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario
#End Region


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


#Region "Propiedades"
    Public Property Col() As WELVAVEX.AccesoTablas.TRegTipoSucursalDash
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegTipoSucursalDash)
            _Cols = Value
        End Set
    End Property

    Public Property Usuario() As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = Value
        End Set
    End Property
#End Region


#Region "Metodos"
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Tipo_Sucursal"
            Sql.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Sql.Into("TipoSucursal_Id", New TValue(_Cols.TipoSucursal_Id))
            ' The buffer's Nombre maps to the TipoSucursal_Nombre column, the same column
            ' Record_Load reads back.
            Sql.Into("TipoSucursal_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("TipoSucursal_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)

            ' Only the table is set; no Where condition is added before Execute.
            Sql.Table = "Tipo_Sucursal"

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "TipoSucursal_Id"))
            Sql.Selected(New TField("A", "TipoSucursal_Nombre"))

            Sql.From(New TFrom("Tipo_Sucursal", "A", True))

            ' Both filters come from _Cols, so the key must be set on Col before the call. The
            ' selected columns are exactly the ones Record_Load reads.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("TipoSucursal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoSucursal_Id))

            If Sql.Open Then
                ' Record_Load reads Tables(0).Rows(0), so it runs only once a row exists and after
                ' the query's table has been added to _Data.
                If Sql.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(Sql.Data)

                    Record_Load()

                    Return True
                Else
                    ' No match returns False with _Eof set and _Cols reset. A failed query also
                    ' returns False but leaves _Eof untouched, so _Eof tells the two cases apart.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region


#Region "Operaciones"

    ''' <summary>
    ''' An empty list still runs Remove and returns True. The first failed Insert throws and skips
    ''' the rest, and neither the delete nor the earlier inserts are undone here.
    ''' </summary>
    Function TipoSucursal_Inserta(ByVal pListaTipoSucursal As Generic.List(Of TRegTipoSucursalDash)) As Boolean
        Try
            If Remove() Then
                For Each fila As TRegTipoSucursalDash In pListaTipoSucursal
                    _Cols.TipoSucursal_Id = fila.TipoSucursal_Id
                    _Cols.Emp_Id = fila.Emp_Id
                    _Cols.Nombre = fila.Nombre

                    If Not Insert() Then Throw New Exception(Me.MSG_Error)
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Carga Datos "
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Emp_Id and TipoSucursal_Id are assigned without a DBNull check; only the name falls back
        ' to an empty string when its column is null.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.TipoSucursal_Id = .Item("TipoSucursal_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("TipoSucursal_Nombre")), .Item("TipoSucursal_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' The next type id is the table's highest TipoSucursal_Id plus one, so 3 gives 4. An empty
    ''' table, where MAX is NULL, or a failed query gives 1. No Where is added, so the maximum is
    ''' taken over all companies rather than per Emp_Id.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pData As New TQuery(_Transaccion.Conexion)

        pData.Selected(New TMax(New TField("A", "TipoSucursal_Id"), "Maximo"))
        pData.From(New TFrom("Tipo_Sucursal", "A", True))

        If pData.Open Then
            If IsDBNull(pData.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return ((pData.Data.Rows(0)("Maximo") + 1))
            End If
        Else
            Return 1
        End If
    End Function
#End Region

End Class
