' Keeps a company's ranges in the Empresa_Min_Max table, each row pairing PV_Min, PV_Max and
' Rotacion_Dias with Minimo and Maximo values. Col holds the working record, and Insert, Modify,
' Remove and ListKey read it, using Emp_Id, PV_Min, PV_Max and Rotacion_Dias as the row key.
' ListKey loads one row into Col, while List and Lista return all of a company's rows, as a grid
' with accented aliases or as a list. SalvarRangos replaces a company's rows with the grid that
' List loaded, so List must run first. On failure, methods return False or Nothing after logging
' through Save_Msg and setting _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEmpresaMinMax
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The working record that every method reads keys from or writes into. It can be replaced
    ''' wholesale through Col.
    ''' </summary>
    Private _Cols As New TRegEmpresaMinMax

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEmpresaMinMax
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEmpresaMinMax)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' Every column comes from Col except EMM_Fec_Actualizacion, which is stamped with the
            ' local clock at call time, so each row that SalvarRangos inserts gets its own stamp.
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Empresa_Min_Max"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("PV_Min", New TValue(_Cols.PV_Min))
            Ins.Into("PV_Max", New TValue(_Cols.PV_Max))
            Ins.Into("Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            Ins.Into("Minimo", New TValue(_Cols.Minimo))
            Ins.Into("Maximo", New TValue(_Cols.Maximo))
            Ins.Into("EMM_Fec_Actualizacion", New TValue(Now))

            If Ins.Execute Then
                Return True
            Else
                ' The error is both logged and kept in _MsgError, so callers that only see False
                ' can still read the reason; the other methods repeat this pattern.
                Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only Minimo and Maximo change, while the other four Col fields pick the row.
            ' Altering PV_Min, PV_Max or Rotacion_Dias in Col therefore targets a different row
            ' instead of editing those columns.
            Dim MyUp As New TUpdate(_Transaccion.Conexion)
            MyUp.Table = "Empresa_Min_Max"
            MyUp.SetValue("Minimo", New TValue(_Cols.Minimo))
            MyUp.SetValue("Maximo", New TValue(_Cols.Maximo))
            MyUp.SetValue("EMM_Fec_Actualizacion", New TValue(Now))

            MyUp.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUp.Where(New TField("PV_Min"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Min))
            MyUp.Where(New TField("PV_Max"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Max))
            MyUp.Where(New TField("Rotacion_Dias"), OperadoresFiltros.Igual, New TValue(_Cols.Rotacion_Dias))

            If MyUp.Execute() Then
                Return True
            Else
                Save_Msg(Me, MyUp.MSG_Error, "Modify")
                _MsgError = MyUp.MSG_Error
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
            ' Removes only the range matching all four key fields of Col; RemoveEmpresa clears the
            ' whole company.
            Dim MyDel As New TDelete(_Transaccion.Conexion)
            MyDel.Table = "Empresa_Min_Max"
            MyDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDel.Where(New TField("PV_Min"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Min))
            MyDel.Where(New TField("PV_Max"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Max))
            MyDel.Where(New TField("Rotacion_Dias"), OperadoresFiltros.Igual, New TValue(_Cols.Rotacion_Dias))
            If MyDel.Execute() Then
                Return True
            Else
                Save_Msg(Me, MyDel.MSG_Error, "Remove")
                _MsgError = MyDel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim MyQry As New TQuery(_Transaccion.Conexion)
            MyQry.Selected(New TField("A", "Emp_Id"))
            MyQry.Selected(New TField("A", "PV_Min"))
            MyQry.Selected(New TField("A", "PV_Max"))
            MyQry.Selected(New TField("A", "Rotacion_Dias"))
            MyQry.Selected(New TField("A", "Minimo"))
            MyQry.Selected(New TField("A", "Maximo"))
            MyQry.From(New TFrom("Empresa_Min_Max", "A"))
            MyQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQry.Where(New TField("A", "PV_Min"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Min))
            MyQry.Where(New TField("A", "PV_Max"), OperadoresFiltros.Igual, New TValue(_Cols.PV_Max))
            MyQry.Where(New TField("Rotacion_Dias"), OperadoresFiltros.Igual, New TValue(_Cols.Rotacion_Dias))

            ' Only a non-empty result replaces _Data and copies its first row into Col through
            ' Record_Load. An empty result leaves _Data untouched, sets _Eof, resets Col and
            ' returns False.
            If MyQry.Open Then
                If MyQry.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(MyQry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, MyQry.MSG_Error, "ListKey")
                _MsgError = MyQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim MyQry As New TQuery(_Transaccion.Conexion)
            ' Rotacion_Dias comes back as a text label under the alias Rotación: "Días" when it
            ' equals 1, with "Cantidad" given as the case's other value. SalvarRangos turns these
            ' labels back into Rotacion_Dias.
            Dim C As New TCase(New TField("A", "Rotacion_Dias"), New TValue("Cantidad"), "Rotación")
            C.AddWhen(New TValue(1), New TValue("Días"))

            MyQry.Selected(New TField("A", "PV_Min", "PV_Mín"))
            MyQry.Selected(New TField("A", "PV_Max", "PV_Máx"))
            MyQry.Selected(C)
            MyQry.Selected(New TField("A", "Minimo", "Mínimo"))
            MyQry.Selected(New TField("A", "Maximo", "Máximo"))
            MyQry.From(New TFrom("Empresa_Min_Max", "A"))
            ' Emp_Id is only filtered on, not selected, so the grid rows do not carry their
            ' company.
            MyQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If MyQry.Open Then
                ' Unlike ListKey, an empty result is still success: _Data gets an empty table,
                ' _Eof turns True and True is returned. Col is reset rather than loaded, since
                ' these aliases are not the names Record_Load reads.
                _Eof = MyQry.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(MyQry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, MyQry.MSG_Error, "List")
                _MsgError = MyQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List, but turns the rows into TRegEmpresaMinMax objects with Emp_Id
    ''' left unset. No rows give an empty list, and a query or conversion failure gives Nothing
    ''' after logging.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegEmpresaMinMax)
        Try
            Dim Resultado As New List(Of TRegEmpresaMinMax)
            Dim MyQry As New TQuery(_Transaccion.Conexion)
            Dim C As New TCase(New TField("A", "Rotacion_Dias"), New TValue("Cantidad"), "Rotación")
            C.AddWhen(New TValue(1), New TValue("Días"))

            MyQry.Selected(New TField("A", "PV_Min", "PV_Mín"))
            MyQry.Selected(New TField("A", "PV_Max", "PV_Máx"))
            MyQry.Selected(C)
            MyQry.Selected(New TField("A", "Minimo", "Mínimo"))
            MyQry.Selected(New TField("A", "Maximo", "Máximo"))
            MyQry.From(New TFrom("Empresa_Min_Max", "A"))
            MyQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If MyQry.Open Then
                Resultado = (From A In MyQry.Data.Rows
                             Select New TRegEmpresaMinMax With {
                                .Rotacion_Dias = A("Rotación"),
                                .PV_Min = A("PV_Mín"),
                                .PV_Max = A("PV_Máx"),
                                .Minimo = A("Mínimo"),
                                .Maximo = A("Máximo")}).ToList
            Else
                Throw New Exception(MyQry.MSG_Error)
            End If

            Return Resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every range of Col.Emp_Id. Without a Try, any exception lands in the SalvarRangos
    ''' handler, and a failed delete is logged under the name SalvarRangos.
    ''' </summary>
    Private Function RemoveEmpresa() As Boolean
        Dim MyDel As New TDelete(_Transaccion.Conexion)
        MyDel.Table = "Empresa_Min_Max"
        MyDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If MyDel.Execute() Then Return True
        Save_Msg(Me, MyDel.MSG_Error, "SalvarRangos")
        _MsgError = MyDel.MSG_Error
        Return False
    End Function

    ''' <summary>
    ''' Deletes every row of the company now in Col.Emp_Id, then inserts every row of the
    ''' first loaded table. That table must come from List, because the accented aliases it reads
    ''' are only produced there. If that delete fails, control reaches End Function and the default False
    ''' is returned.
    ''' </summary>
    Public Function SalvarRangos() As Boolean
        Try
            If RemoveEmpresa() Then
                ' Emp_Id is never changed in the loop, so every row goes to the company just
                ' cleared. With no rows, True is returned and the company is left with no ranges.
                ' If _Data holds no table, the indexing throws and the handler returns False.
                For Each D As DataRow In _Data.Tables(0).Rows
                    _Cols.PV_Min = D("PV_Mín")
                    _Cols.PV_Max = D("PV_Máx")
                    _Cols.Minimo = D("Mínimo")
                    _Cols.Maximo = D("Máximo")
                    ' For example, "Días" upper-cases to "DÍAS", which differs from "CANTIDAD", so
                    ' the value is True, while "Cantidad" gives False. Any other text also counts
                    ' as True.
                    _Cols.Rotacion_Dias = D("Rotación").ToString.ToUpper <> "CANTIDAD"

                    ' The first failed insert ends the method, and nothing here undoes the delete
                    ' or the rows inserted before it.
                    If Insert() = False Then Return False
                Next

                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the unaccented column names from the first row of the first table, so it only fits
    ''' data loaded by ListKey; a grid from List lacks these columns.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.PV_Min = .Item("PV_Min")
            Me._Cols.PV_Max = .Item("PV_Max")
            Me._Cols.Minimo = .Item("Minimo")
            Me._Cols.Maximo = .Item("Maximo")
            Me._Cols.Rotacion_Dias = .Item("Rotacion_Dias")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. Nothing in this class calls it, since rows are found by the four key
    ''' columns.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
