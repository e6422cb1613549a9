' Reads and writes the Sucursal_Min_Max table, which holds rows per company and branch with a
' range (PV_Min, PV_Max), a rotation flag (Rotacion_Dias) and Minimo and Maximo values, through
' the TManagerTable base. Insert, Modify, Remove and ListKey build their SQL from the single
' record in _Cols and run it on the shared transaction connection. List loads all of a branch's
' rows into _Data under display column names, with rotation as text. SalvarRangos reads those same
' display-named columns back, deletes the branch's rows and inserts one row per table row, so List
' (or a table with the same columns) must fill _Data first. Failures are logged through Save_Msg,
' kept in _MsgError and reported as False or Nothing instead of being thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TSucursalMinMax
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, with three roles: it supplies the values and keys for Insert, Modify, Remove
    ''' and ListKey, Record_Load fills it after ListKey, and SalvarRangos reuses it as a scratch
    ''' record for each row.
    ''' </summary>
    Private _Cols As New TRegSucursalMinMax

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the whole record object lets a caller fill a new TRegSucursalMinMax and hand it
    ''' over before calling Insert, Modify or Remove.
    ''' </summary>
    Public Property Col() As TRegSucursalMinMax
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegSucursalMinMax)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column from _Cols plus the current time as the update stamp; Emp_Id and Suc_Id
    ''' are taken as given, with no generated identity.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Sucursal_Min_Max"
            Sql.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Into("Suc_Id", New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Into("PV_Min", New AccesoDatos.TValue(_Cols.PV_Min))
            Sql.Into("PV_Max", New AccesoDatos.TValue(_Cols.PV_Max))
            Sql.Into("Rotacion_Dias", New AccesoDatos.TValue(_Cols.Rotacion_Dias))
            Sql.Into("Minimo", New AccesoDatos.TValue(_Cols.Minimo))
            Sql.Into("Maximo", New AccesoDatos.TValue(_Cols.Maximo))
            Sql.Into("SMM_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Minimo, Maximo and the stamp are updated. The row is found by Emp_Id, Suc_Id, PV_Min,
    ''' PV_Max and Rotacion_Dias, so those values in _Cols must equal the stored ones, and changing
    ''' any of them takes Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Sucursal_Min_Max"
            Sql.SetValue("Minimo", New AccesoDatos.TValue(_Cols.Minimo))
            Sql.SetValue("Maximo", New AccesoDatos.TValue(_Cols.Maximo))
            Sql.SetValue("SMM_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            Sql.Where(New AccesoDatos.TField("Emp_Id"), , New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("Suc_Id"), , New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("PV_Min"), , New AccesoDatos.TValue(_Cols.PV_Min))
            Sql.Where(New AccesoDatos.TField("PV_Max"), , New AccesoDatos.TValue(_Cols.PV_Max))
            Sql.Where(New AccesoDatos.TField("Rotacion_Dias"), , New AccesoDatos.TValue(_Cols.Rotacion_Dias))
            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Modify")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the row that matches all five key values in _Cols, unlike RemoveSucursal, which
    ''' clears the whole branch.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Sucursal_Min_Max"
            Sql.Where(New AccesoDatos.TField("Emp_Id"), , New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("Suc_Id"), , New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("PV_Min"), , New AccesoDatos.TValue(_Cols.PV_Min))
            Sql.Where(New AccesoDatos.TField("PV_Max"), , New AccesoDatos.TValue(_Cols.PV_Max))
            Sql.Where(New AccesoDatos.TField("Rotacion_Dias"), , New AccesoDatos.TValue(_Cols.Rotacion_Dias))
            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by the five key values. A result with no rows is not a database error: it
    ''' sets _Eof, stores "No hay datos", resets _Cols and returns False, so a caller can tell the
    ''' two cases apart only through _Eof.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Sql.Selected(New AccesoDatos.TField("A", "PV_Min"))
            Sql.Selected(New AccesoDatos.TField("A", "PV_Max"))
            Sql.Selected(New AccesoDatos.TField("A", "Rotacion_Dias"))
            Sql.Selected(New AccesoDatos.TField("A", "Minimo"))
            Sql.Selected(New AccesoDatos.TField("A", "Maximo"))

            Sql.From(New AccesoDatos.TFrom("Sucursal_Min_Max", "A", True))
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), , New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("A", "Suc_Id"), , New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("A", "PV_Min"), , New AccesoDatos.TValue(_Cols.PV_Min))
            Sql.Where(New AccesoDatos.TField("A", "PV_Max"), , New AccesoDatos.TValue(_Cols.PV_Max))
            Sql.Where(New AccesoDatos.TField("Rotacion_Dias"), , New AccesoDatos.TValue(_Cols.Rotacion_Dias))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so it runs only after the table is
                    ' added and after RowCount has been checked to be above zero.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when the branch has no rows, with _Eof set; the result uses accented
    ''' aliases and a text rotation column for display, and it is the shape that SalvarRangos later
    ''' reads.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)

            ' The CASE turns Rotacion_Dias into a column named "Rotación": 1 gives "Días" and any
            ' other value falls to "Cantidad". For example, a stored 1 shows as "Días" and a
            ' stored 0 shows as "Cantidad".
            Dim CaseRota As New AccesoDatos.TCase(New AccesoDatos.TField("A", "Rotacion_Dias"),
                                                  New AccesoDatos.TValue("Cantidad"),
                                                  "Rotación")
            CaseRota.AddWhen(New AccesoDatos.TValue(1), New AccesoDatos.TValue("Días"))
            Sql.Selected(New AccesoDatos.TField("A", "PV_Min", "PV_Mín"))
            Sql.Selected(New AccesoDatos.TField("A", "PV_Max", "PV_Máx"))
            Sql.Selected(CaseRota)
            Sql.Selected(New AccesoDatos.TField("A", "Minimo", "Mínimo"))
            Sql.Selected(New AccesoDatos.TField("A", "Maximo", "Máximo"))

            Sql.From(New AccesoDatos.TFrom("Sucursal_Min_Max", "A", True))
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), , New AccesoDatos.TValue(Param.Empresa))
            Sql.Where(New AccesoDatos.TField("A", "Suc_Id"), , New AccesoDatos.TValue(Param.Sucursal))
            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' List leaves no current record, so _Cols keeps only the listed company and branch,
                ' not range values from an earlier ListKey.
                _Cols.Initialize()
                _Cols.Emp_Id = Param.Empresa
                _Cols.Suc_Id = Param.Sucursal
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same branch query as List but keeps Rotacion_Dias raw and maps each row to a new
    ''' record; Emp_Id and Suc_Id are left unset on those records. It gives an empty list when there
    ''' are no rows and Nothing on any failure.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegSucursalMinMax)
        Try
            Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _Dts As New List(Of TRegSucursalMinMax)
            Sql.Selected(New AccesoDatos.TField("A", "PV_Min", "PV_Mín"))
            Sql.Selected(New AccesoDatos.TField("A", "PV_Max", "PV_Máx"))
            Sql.Selected(New AccesoDatos.TField("A", "Rotacion_Dias", "Rotacion_Dias"))
            Sql.Selected(New AccesoDatos.TField("A", "Minimo", "Mínimo"))
            Sql.Selected(New AccesoDatos.TField("A", "Maximo", "Máximo"))

            Sql.From(New AccesoDatos.TFrom("Sucursal_Min_Max", "A", True))
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), , New AccesoDatos.TValue(Param.Empresa))
            Sql.Where(New AccesoDatos.TField("A", "Suc_Id"), , New AccesoDatos.TValue(Param.Sucursal))
            If Sql.Open Then
                ' The row lookups use the aliases selected above, including the accented ones, so
                ' renaming an alias needs the same change here.
                Dim _lista = From row In Sql.Data.Rows
                             Select New TRegSucursalMinMax With {.PV_Min = row("PV_Mín"),
                                                                  .PV_Max = row("PV_Máx"),
                                                                  .Rotacion_Dias = row("Rotacion_Dias"),
                                                                  .Minimo = row("Mínimo"),
                                                                  .Maximo = row("Máximo")}
                _Dts = _lista.ToList
            Else
                ' Throwing here sends a query failure through the same Catch as other errors, so
                ' it is logged once and the result is Nothing.
                Throw New Exception(Sql.MSG_Error)
            End If
            Return _Dts
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces all of the branch's ranges with the rows in _Data.Tables(0). It stops at the first
    ''' failed Insert and returns False; the delete and any rows already inserted are not undone
    ''' here.
    ''' </summary>
    Public Function SalvarRangos() As Boolean
        Try
            ' The delete matches the company and branch currently in _Cols, so they must be set
            ' before saving. If the delete fails, nothing is inserted and the function ends returning
            ' its default False.
            If RemoveSucursal() Then
                ' Each row overwrites only the range fields of _Cols, while Emp_Id and Suc_Id keep
                ' their preset values, so every insert goes to the same company and branch.
                For Each row As DataRow In _Data.Tables(0).Rows
                    _Cols.PV_Min = row("PV_Mín")
                    _Cols.PV_Max = row("PV_Máx")
                    _Cols.Minimo = row("Mínimo")
                    _Cols.Maximo = row("Máximo")
                    ' Reverses the CASE from List by case-insensitive comparison: "Días" becomes
                    ' "DÍAS", which is not "CANTIDAD", so the result is True; "cantidad" becomes
                    ' "CANTIDAD", so the result is False.
                    _Cols.Rotacion_Dias = (row("Rotación").ToString.ToUpper <> "CANTIDAD")
                    If Not Insert() Then Return False
                Next
                Return True
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes every row of the company and branch in _Cols, whatever its ranges. Its failures are
    ''' logged under the name "Remove", the same name Remove uses.
    ''' </summary>
    Private Function RemoveSucursal() As Boolean
        Try
            Dim Sql As New AccesoDatos.TDelete(_Transaccion.Conexion)
            Sql.Table = "Sucursal_Min_Max"
            Sql.Where(New AccesoDatos.TField("Emp_Id"), , New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("Suc_Id"), , New AccesoDatos.TValue(_Cols.Suc_Id))
            If Sql.Execute Then Return True
            Call Save_Msg(Me, Sql.MSG_Error, "Remove")
            Me._MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data into _Cols using the raw column names, so it fits the result
    ''' of ListKey and not the aliased result of List.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.PV_Min = .Item("PV_Min")
            Me._Cols.PV_Max = .Item("PV_Max")
            Me._Cols.Minimo = .Item("Minimo")
            Me._Cols.Maximo = .Item("Maximo")
            Me._Cols.Rotacion_Dias = .Item("Rotacion_Dias")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. Insert here takes every key column from _Cols and never calls it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
