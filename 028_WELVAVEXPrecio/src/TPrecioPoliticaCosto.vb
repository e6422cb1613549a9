' Reads and writes the rows of Precio_Politica_x_Costo. Each row is a cost range from
' Costo_Inicial to Costo_Final, with an amount to apply under a company's price policy. Consulta
' builds the shared five-column select. ListKey narrows it to the full key and loads the one row
' into Col through Record_Load, while List narrows it to a company, and optionally a policy, and
' leaves the rows in _Data. Modify and ListKey filter on all three key parts in Col, but Remove
' uses only two. Every failure is logged through Save_Msg, stored in _MsgError and returned as
' False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros

''' <summary>
''' The cost bands of a price policy (Precio_Politica_x_Costo, which TPrecioPolitica.Remove clears
''' with the policy). A row is keyed by company, policy and initial cost; Col holds the current one.
''' </summary>
Public Class TPrecioPoliticaCosto
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The key fields Emp_Id, Politica_Id and CostoInicial drive Modify, Remove and ListKey.
    ''' CostoFinal and Monto_Aplicar are written only by Insert and Modify.
    ''' </summary>
    Private _Cols As New TRegPrecioPoliticaCosto

    Public Property Col() As TRegPrecioPoliticaCosto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPrecioPoliticaCosto)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim InsertT As New TInsert(_Transaccion.Conexion)
            InsertT.Table = "Precio_Politica_x_Costo"
            InsertT.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            InsertT.Into("Politica_Id", New TValue(_Cols.Politica_Id))
            ' Costo_Inicial is part of the key and Modify never sets it. Moving a band's start
            ' therefore needs a delete and a new insert, and Remove deletes every band of the
            ' policy.
            InsertT.Into("Costo_Inicial", New TValue(_Cols.CostoInicial))
            InsertT.Into("Costo_Final", New TValue(_Cols.CostoFinal))
            InsertT.Into("Politica_Costo_Monto_Aplicar", New TValue(_Cols.Monto_Aplicar))
            If InsertT.Execute() Then Return True
            Call Save_Msg(Me, InsertT.MSG_Error, "Insert")
            _MsgError = InsertT.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the final cost and the amount of the band keyed by Col.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim UpdateT As New TUpdate(_Transaccion.Conexion)
            UpdateT.Table = "Precio_Politica_x_Costo"
            UpdateT.SetValue("Costo_Final", New TValue(_Cols.CostoFinal))
            UpdateT.SetValue("Politica_Costo_Monto_Aplicar", New TValue(_Cols.Monto_Aplicar))
            UpdateT.Where(New TField("Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            UpdateT.Where(New TField("Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            ' The initial cost picks the row; the update doesn't change it.
            UpdateT.Where(New TField("Costo_Inicial"), Filtros.Igual, New TValue(_Cols.CostoInicial))
            If UpdateT.Execute Then Return True
            ' This logs under "Update", not "Modify", so searches of the log must use that tag.
            Call Save_Msg(Me, UpdateT.MSG_Error, "Update")
            _MsgError = UpdateT.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every cost band of the policy in Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim RemoveT As New TDelete(_Transaccion.Conexion)
            RemoveT.Table = "Precio_Politica_x_Costo"
            RemoveT.Where(New TField("Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            ' There is no Costo_Inicial filter. For example, a policy with bands starting at 0,
            ' 100 and 500 loses all three rows.
            RemoveT.Where(New TField("Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            If RemoveT.Execute Then Return True
            Call Save_Msg(Me, RemoveT.MSG_Error, "Remove")
            _MsgError = RemoveT.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ' Each call gets a fresh query from Consulta, so the filters added below never carry
            ' over to the next call.
            Dim SelectT As TQuery = Consulta()
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            SelectT.Where(New TField("A", "Costo_Inicial"), Filtros.Igual, New TValue(_Cols.CostoInicial))
            If SelectT.Open = True Then
                ' Only a found row is loaded into Col. The no-row branch clears Col and sets _Eof,
                ' while a failed Open reaches the log below with _Eof unchanged.
                If SelectT.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SelectT.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            Call Save_Msg(Me, SelectT.MSG_Error, "ListKey")
            _MsgError = SelectT.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The bands of the company (Param.Empresa), of one policy when Param.Id is given. True even
    ''' with no rows: callers check Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim SelectT As TQuery = Consulta()
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(Param.Empresa))
            ' Param.Id of 0 or less adds no policy filter, so the company's bands for every policy
            ' come back.
            If Param.Id > 0 Then
                SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(Param.Id))
            End If
            If SelectT.Open = True Then
                _Eof = SelectT.RowCount <= 0
                Clear()
                _Data.Tables.Add(SelectT.Data)
                _MsgError = ""
                ' Col is cleared, not loaded. The rows stay in _Data under their plain column
                ' names, the same ones Record_Load reads.
                _Cols.Initialize()
                Return True
            End If
            Call Save_Msg(Me, SelectT.MSG_Error, "List")
            _MsgError = SelectT.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Consulta() As TQuery
        Dim SelectT As New TQuery(_Transaccion.Conexion)
        ' The columns keep their table names, with no alias, which Record_Load depends on when
        ' ListKey calls it.
        For Each vCampo As String In {"Emp_Id", "Politica_Id", "Costo_Inicial", "Costo_Final", "Politica_Costo_Monto_Aplicar"}
            SelectT.Selected(New TField("A", vCampo))
        Next
        SelectT.From(New TFrom("Precio_Politica_x_Costo", "A", True))
        Return SelectT
    End Function

    ''' <summary>
    ''' Reads only row 0, so it must run after ListKey has found at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Politica_Id = .Item("Politica_Id")
            _Cols.CostoInicial = .Item("Costo_Inicial")
            _Cols.CostoFinal = .Item("Costo_Final")
            _Cols.Monto_Aplicar = .Item("Politica_Costo_Monto_Aplicar")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' The key is taken entirely from Col, so no number is generated.
        Return 0
    End Function

End Class
