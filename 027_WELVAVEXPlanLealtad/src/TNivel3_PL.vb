' Reads and writes rows of table Nivel3 through the query builders of TManagerTable, and keeps one
' record in _Cols. Every filter takes its key values from _Cols, and ListKey and Record_Load write
' the loaded row back into it. Insert asks GetNext_Identity for the next Nivel3_id under the same
' Emp_id, Nivel1_id and Nivel2_id, so those three must be set in Col before Insert is called.
' Lista is different: it returns a separate list for one parent, optionally filtered by name or
' id. Failures are logged with Metodos.Save_Msg and stored in _MsgError instead of being thrown.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' Table Nivel3 is keyed by Emp_id, Nivel1_id, Nivel2_id and Nivel3_id. Written after TNivel2_PL.
    ''' </summary>
    Public Class TNivel3_PL
        Inherits TManagerTable

        ''' <summary>
        ''' The one record every method reads keys from and ListKey overwrites; assigning Col
        ''' replaces the object later calls work on.
        ''' </summary>
        Private _Cols As New TRegNivel3_PL

        Public Property Col() As TRegNivel3_PL
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegNivel3_PL)
                _Cols = Value
            End Set
        End Property

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Overrides Function Insert() As Boolean
            Try
                Dim MQuery As New TInsert(_Transaccion.Conexion)
                MQuery.Table = "Nivel3"
                ' The key is assigned before the insert and stays in _Cols, so after success Col
                ' holds the new Nivel3_id. For example, with siblings 1, 2 and 5 under the same
                ' parents the new row gets 6. If GetNext_Identity throws, the Catch below returns
                ' False with its message.
                _Cols.Nivel3_id = GetNext_Identity()
                MQuery.Into("Emp_id", New TValue(_Cols.Emp_id))
                MQuery.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
                MQuery.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
                MQuery.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
                MQuery.Into("Nivel3_Nombre", New TValue(_Cols.Nombre))
                MQuery.Into("Nivel3_Fec_Actualizacion", New TValue(Now))
                If MQuery.Execute() Then Return True
                ' A failed insert is logged under "Insert" and its message is copied to _MsgError;
                ' nothing is thrown to the caller.
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "Insert")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only the name and the update date change; the four key columns appear only in the
        ''' filter, so a row's key cannot be changed here.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                Dim MQuery As New TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Nivel3"
                MQuery.SetValue("Nivel3_Nombre", New TValue(_Cols.Nombre))
                MQuery.SetValue("Nivel3_Fec_Actualizacion", New TValue(Now))
                MQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
                MQuery.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "Modify")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes only rows whose four key columns all match the values currently in _Cols.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim MQuery As New TDelete(_Transaccion.Conexion)
                MQuery.Table = "Nivel3"
                MQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
                MQuery.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "Remove")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads one Nivel3 row by its full key into _Cols and returns True; with no match it
        ''' returns False with "No hay datos".
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim MQuery As New TQuery(_Transaccion.Conexion)
                MQuery.Selected(New TField("A", "Emp_id"))
                MQuery.Selected(New TField("A", "Nivel1_id"))
                MQuery.Selected(New TField("A", "Nivel2_id"))
                MQuery.Selected(New TField("A", "Nivel3_id"))
                MQuery.Selected(New TField("A", "Nivel3_Nombre"))
                MQuery.From(New TFrom("Nivel3", "A", True))
                MQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
                MQuery.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
                If MQuery.Open Then
                    If MQuery.RowCount > 0 Then
                        _Eof = False
                        ' The old tables are cleared before the result is added, so Record_Load's
                        ' _Data.Tables(0) is this query's result.
                        Clear()
                        _Data.Tables.Add(MQuery.Data)
                        Record_Load()
                        Dim MParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                        ' Titulo_Nivel1 comes from the general parameters' Nivel1_Name. When those
                        ' cannot be loaded it falls back to the literal "Nivel3", and ListKey
                        ' still returns True.
                        _Cols.Titulo_Nivel1 = If(MParam.Load, MParam.Param.Nivel1_Name, "Nivel3")
                        Return True
                    End If
                    ' With no rows _Eof is set and _Cols is reinitialized, so the keys the caller
                    ' set are lost and must be set again before another call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "ListKey")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Param.Empresa, Nivel1 and Nivel2 fix the parent. TipoFiltro Cadena adds a Parecido match
        ''' on the name, Codigo adds an exact id match, and any other value lists all children. The
        ''' result is Nothing on query failure or exception, and an empty list when nothing matches.
        ''' </summary>
        Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel3_PL)
            Try
                Dim MReturn As New List(Of TRegNivel3_PL)
                Dim MQuery As New TQuery(_Transaccion.Conexion)
                ' Columns are aliased Id and Nombre so the loop below reads them by those names.
                MQuery.Selected(New TField("A", "Nivel3_id", "Id"))
                MQuery.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))
                MQuery.From(New TFrom("Nivel3", "A", True))
                MQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                MQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
                MQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
                If Param.TipoFiltro = TParam.Cadena Then
                    MQuery.Where(New TField("A", "Nivel3_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    MQuery.Where(New TField("A", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                ' Sorts the results by name, not by id.
                MQuery.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)
                If Not MQuery.Open Then Return Nothing
                For Each MRow As DataRow In MQuery.Data.Rows
                    Dim row_new As New TRegNivel3_PL
                    ' The parent keys are not selected, so each record takes them from Param.
                    row_new.Emp_id = Param.Empresa
                    row_new.Nivel1_id = Param.Nivel1
                    row_new.Nivel2_id = Param.Nivel2
                    row_new.Nivel3_id = MRow("Id")
                    ' A DBNull name becomes an empty string.
                    row_new.Nombre = IIf(IsDBNull(MRow("Nombre")), "", MRow("Nombre"))
                    MReturn.Add(row_new)
                Next
                Return MReturn
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads only the first row of _Data.Tables(0), so the caller must have checked that there
        ''' is at least one row (ListKey does). Initialize runs first so that fields not read here
        ''' start from their defaults.
        ''' </summary>
        Protected Overloads Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Emp_id = .Item("Emp_id")
                _Cols.Nivel1_id = .Item("Nivel1_id")
                _Cols.Nivel2_id = .Item("Nivel2_id")
                _Cols.Nivel3_id = .Item("Nivel3_id")
                _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel3_Nombre")), .Item("Nivel3_Nombre"), "")
            End With
        End Sub

        ''' <summary>
        ''' Numbering is per parent: MAX is taken only over rows with the same Emp_id, Nivel1_id and
        ''' Nivel2_id. For example, a parent with no children gives a DBNull Maximo and returns 1. A
        ''' failed query throws, which Insert catches.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TMax(New TField("A", "Nivel3_id"), "Maximo"))
            MQuery.From(New TFrom("Nivel3", "A", True))
            MQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            MQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            If Not MQuery.Open Then Throw New Exception(MQuery.MSG_Error)
            If Not IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then Return MQuery.Data.Rows(0)("Maximo") + 1
            Return 1
        End Function
    End Class
End Namespace
