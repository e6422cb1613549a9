' Stores and reads rows of the CEDI_Tipo_Interfaz table through the TManagerTable base class, with
' _Cols holding the current record. Callers set the key fields in Col and then call Insert or
' ListKey, or pass a ParamFilter to List. ListKey puts the result in _Data and copies its first
' row into _Cols through Record_Load, while List only fills _Data. ListCediTipoInterfaz instead
' returns a standalone list of records for one company. Failures go to Metodos.Save_Msg and
' _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TCediTipoInterfaz
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, shared by every method here: Insert and ListKey read their values from it,
    ''' and ListKey, List and Record_Load overwrite or reset it.
    ''' </summary>
    Private _Cols As TRegCediTipoInterfaz = New TRegCediTipoInterfaz
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegCediTipoInterfaz
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCediTipoInterfaz)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean

        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            Sql.Table = "CEDI_Tipo_Interfaz"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Interfaz_Nombre", New TValue(_Cols.Interfaz_Nombre))
            Sql.Into("Interfaz_Id", New TValue(_Cols.Interfaz_Id))
            ' The update stamp is taken from the local clock rather than from _Cols, and List
            ' sorts newest first by this column.
            Sql.Into("Interfaz_Fec_Actualizacion", New TValue(Now))
            If Sql.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Interfaz_Nombre"))
            Sql.Selected(New TField("A", "Interfaz_Id"))
            Sql.From(New TFrom("CEDI_Tipo_Interfaz", "A", True))
            ' Both key parts come from _Cols, so the caller must set Emp_Id and Interfaz_Id before
            ' calling ListKey.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Interfaz_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Interfaz_Id))
            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear must come before the add so that the new table sits at index 0, which
                    ' is where Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' With no match, _Cols is reset, so a failed lookup leaves no stale values
                    ' from an earlier record.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Consecutivo", "Id"))
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Interfaz_Nombre", "Interfaz_Nombre"))
            Sql.Selected(New TField("A", "Interfaz_Id", "Interfaz_Id"))

            Sql.From(New TFrom("CEDI_Tipo_Interfaz", "A", True))

            ' A zero Empresa means no company filter. For example, Empresa 0 and Id_String "0"
            ' list every row.
            If Param.Empresa <> 0 Then
                Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            End If
            ' An empty Id_String and "0" both mean no interface filter. Any other value, such as
            ' "5", limits the rows to Interfaz_Id = "5".
            If Param.Id_String <> "" AndAlso Param.Id_String <> "0" Then
                Sql.Where(New TField("A", "Interfaz_Id"), OperadoresFiltros.Igual, New TValue(Param.Id_String))
            End If
            Sql.OrdenBy(New TField("A", "Interfaz_Fec_Actualizacion"), TipoOrden.Descendente)
            If Sql.Open Then
                ' An empty result still returns True, and _Eof alone tells the caller there were
                ' no rows. _Cols is reset rather than loaded from the rows.
                _Eof = Sql.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListCediTipoInterfaz(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegCediTipoInterfaz)
        Try
            Dim Result As New List(Of TRegCediTipoInterfaz)
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Interfaz_Id", "ID"))
            Sql.Selected(New TField("A", "Interfaz_Nombre", "Nombre"))
            Sql.From(New TFrom("CEDI_Tipo_Interfaz", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' Only the company filter is applied here, and no row order is set.
            If Sql.Open() Then
                '** Comando para trasladar la tabla al .NET
                '** Query a la interface (IS)
                Result = (From F In Sql.Data.Rows
                          Select New TRegCediTipoInterfaz With {.Interfaz_Id = F("ID"), .Interfaz_Nombre = F("Nombre")}).ToList()
            Else
                Throw New Exception(Sql.MSG_Error)
            End If

            Return Result
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row is read, so it relies on the caller having checked that the table has
        ' rows, as ListKey does through RowCount.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Interfaz_Id = .Item("Interfaz_Id")
            _Cols.Interfaz_Nombre = .Item("Interfaz_Nombre")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
