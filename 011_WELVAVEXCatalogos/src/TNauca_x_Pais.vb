' Manages rows of the Nauca_x_Pais table, each identified by company (Emp_Id), Nauca_Id and
' country (Pais_Id) and carrying a set of rate columns plus the last updating user. Callers fill
' Col before Insert, Modify or Remove, which write that record through the inherited transaction
' connection. ListKey and ListKeyCalculo read one record back into Col through Record_Load. List
' loads a captioned result into the inherited data set, and Lista and Lista_ConID return typed
' lists. Apart from Record_Load and GetNext_Identity, the methods catch failures, log them through
' Metodos.Save_Msg and leave the message in _MsgError instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
''' <summary>
''' Acts as the single-record gateway for this table: one record buffer is shared by the write
''' methods, which take their values from it, and the read methods, which refill or reset it.
''' </summary>
Public Class TNauca_x_Pais : Inherits TManagerTable

    ''' <summary>
    ''' Current record buffer; Insert, Modify and Remove read keys and values from it, ListKey and
    ''' ListKeyCalculo overwrite it, and List or an empty key lookup resets it with Initialize.
    ''' </summary>
    Private _Cols As New TRegNauca_x_Pais

    ''' <summary>
    ''' Every query below is built on _Transaccion.Conexion from the base class, not on pConexion
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter swaps the whole buffer, so later writes use the new object's values and later
    ''' reads fill that same object.
    ''' </summary>
    Public Property Col() As TRegNauca_x_Pais
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegNauca_x_Pais)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Writes every key and rate column from Col as a new row; Nauca_Fec_Actualizacion gets a
    ''' TGetDate value instead of a field of Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim SQl As New TInsert(_Transaccion.Conexion)
            SQl.Table = "Nauca_x_Pais"
            SQl.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQl.Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
            SQl.Into("Pais_Id", New TValue(_Cols.Pais_Id))
            SQl.Into("Nauca_DAI", New TValue(_Cols.DAI))
            SQl.Into("Nauca_Selectivo", New TValue(_Cols.Selectivo))
            SQl.Into("Nauca_Ley6946", New TValue(_Cols.Ley6946))
            SQl.Into("Nauca_IDA", New TValue(_Cols.IDA))
            SQl.Into("Nauca_IFAM", New TValue(_Cols.IFAM))
            SQl.Into("Nauca_Especifico", New TValue(_Cols.Especifico))
            SQl.Into("Nauca_Otro", New TValue(_Cols.Otro))
            SQl.Into("Nauca_Ganancia_Estimada", New TValue(_Cols.Ganancia_Estimada))
            SQl.Into("Nauca_Sobretasa", New TValue(_Cols.Sobretasa))
            SQl.Into("Nauca_Venta", New TValue(_Cols.Venta))
            SQl.Into("Nauca_Fec_Actualizacion", New TGetDate)
            SQl.Into("Usuario_id", New TValue(_Cols.Usuario_Id))
            ' A failed Execute is logged with the literal method name, while an exception in the
            ' Catch is logged with ex.Source; both paths return False with the text in _MsgError.
            If SQl.Execute Then Return True
            Metodos.Save_Msg(Me, SQl.MSG_Error, "Insert")
            _MsgError = SQl.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the rate columns, the user and the timestamp are set; the three key columns appear
    ''' solely in the Where, so a key cannot be changed here and needs Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim SQl As New TUpdate(_Transaccion.Conexion)
            SQl.Table = "Nauca_x_Pais"

            SQl.SetValue("Nauca_DAI", New TValue(_Cols.DAI))
            SQl.SetValue("Nauca_Selectivo", New TValue(_Cols.Selectivo))
            SQl.SetValue("Nauca_Ley6946", New TValue(_Cols.Ley6946))
            SQl.SetValue("Nauca_IDA", New TValue(_Cols.IDA))
            SQl.SetValue("Nauca_IFAM", New TValue(_Cols.IFAM))
            SQl.SetValue("Nauca_Especifico", New TValue(_Cols.Especifico))
            SQl.SetValue("Nauca_Otro", New TValue(_Cols.Otro))
            SQl.SetValue("Nauca_Ganancia_Estimada", New TValue(_Cols.Ganancia_Estimada))
            SQl.SetValue("Nauca_Sobretasa", New TValue(_Cols.Sobretasa))
            SQl.SetValue("Nauca_Venta", New TValue(_Cols.Venta))
            SQl.SetValue("Nauca_Fec_Actualizacion", New TGetDate)
            SQl.SetValue("Usuario_id", New TValue(_Cols.Usuario_Id))

            ' The row to update is selected by matching all three key values currently held in
            ' Col.
            SQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQl.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))
            SQl.Where(New TField("Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))
            If SQl.Execute Then Return True
            Metodos.Save_Msg(Me, SQl.MSG_Error, "Modify")
            _MsgError = SQl.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the three key values in Col; the rate fields in Col play no part.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim SQl As New TDelete(_Transaccion.Conexion)
            SQl.Table = "Nauca_x_Pais"
            SQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQl.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))
            SQl.Where(New TField("Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))
            If SQl.Execute Then Return True
            Metodos.Save_Msg(Me, SQl.MSG_Error, "Remove")
            _MsgError = SQl.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins Nauca_x_Pais (A) with Pais (P) on both Pais_Id and Emp_Id, then restricts to the three
    ''' key values in Col, so a row whose country is absent from Pais for that company is not found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQl As New TQuery(_Transaccion.Conexion)

            SQl.Selected(New TField("A", "Emp_Id"))
            SQl.Selected(New TField("A", "Nauca_Id"))
            SQl.Selected(New TField("A", "Pais_Id"))
            ' Pais_Nombre is returned in the table, but Record_Load does not copy it into Col.
            SQl.Selected(New TField("P", "Pais_Nombre"))
            SQl.Selected(New TField("A", "Nauca_DAI"))
            SQl.Selected(New TField("A", "Nauca_Selectivo"))
            SQl.Selected(New TField("A", "Nauca_Ley6946"))
            SQl.Selected(New TField("A", "Nauca_IDA"))
            SQl.Selected(New TField("A", "Nauca_IFAM"))
            SQl.Selected(New TField("A", "Nauca_Especifico"))
            SQl.Selected(New TField("A", "Nauca_Otro"))
            SQl.Selected(New TField("A", "Nauca_Ganancia_Estimada"))
            SQl.Selected(New TField("A", "Nauca_Sobretasa"))
            SQl.Selected(New TField("A", "Nauca_Venta"))
            SQl.Selected(New TField("A", "Usuario_id"))
            SQl.From(New TFrom("Nauca_x_Pais", "A", True))
            SQl.From(New TFrom("Pais", "P", True))

            SQl.Where(New TField("A", "Pais_Id"), OperadoresFiltros.Igual, New TField("P", "Pais_Id"))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQl.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))
            SQl.Where(New TField("A", "Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))
            ' A successful query with no rows still returns False; callers must check _Eof or
            ' _MsgError to tell "not found" (Eof True, message "No hay datos", Col reset) from a
            ' query error.
            If SQl.Open Then
                If SQl.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0).Rows(0), so it has to run after the result
                    ' table is added here.
                    _Data.Tables.Add(SQl.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SQl.MSG_Error, "ListKey")
                _MsgError = SQl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same key lookup as ListKey but without the Pais join, so it still finds a row whose country
    ''' is not in Pais; Nauca_Nombre and Nauca_Fec_Actualizacion are selected but Record_Load does
    ''' not copy them into Col.
    ''' </summary>
    Public Function ListKeyCalculo() As Boolean
        Try
            Dim SQl As New TQuery(_Transaccion.Conexion)

            SQl.Selected(New TField("A", "Emp_Id"))
            SQl.Selected(New TField("A", "Nauca_Id"))
            SQl.Selected(New TField("A", "Pais_Id"))
            SQl.Selected(New TField("A", "Nauca_Nombre"))
            SQl.Selected(New TField("A", "Nauca_DAI"))
            SQl.Selected(New TField("A", "Nauca_Selectivo"))
            SQl.Selected(New TField("A", "Nauca_Ley6946"))
            SQl.Selected(New TField("A", "Nauca_IDA"))
            SQl.Selected(New TField("A", "Nauca_IFAM"))
            SQl.Selected(New TField("A", "Nauca_Especifico"))
            SQl.Selected(New TField("A", "Nauca_Otro"))
            SQl.Selected(New TField("A", "Nauca_Ganancia_Estimada"))
            SQl.Selected(New TField("A", "Nauca_Sobretasa"))
            SQl.Selected(New TField("A", "Nauca_Venta"))
            SQl.Selected(New TField("A", "Nauca_Fec_Actualizacion"))
            SQl.Selected(New TField("A", "Usuario_id"))
            SQl.From(New TFrom("Nauca_x_Pais", "A", True))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQl.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))
            SQl.Where(New TField("A", "Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))

            If SQl.Open Then
                If SQl.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQl.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SQl.MSG_Error, "ListKeyCalculo")
                _MsgError = SQl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a display result with caption aliases, always restricted to Param.Empresa and joined
    ''' to Pais on country and company, ordered by country name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim SQl As New TQuery(_Transaccion.Conexion)

            SQl.Selected(New TField("A", "Pais_Id", "País"))
            SQl.Selected(New TField("P", "Pais_Nombre", "Nombre"))
            SQl.Selected(New TField("A", "Nauca_DAI", "DAI"))
            SQl.Selected(New TField("A", "Nauca_Selectivo", "Selectivo"))
            SQl.Selected(New TField("A", "Nauca_Ley6946", "[Ley 6946]"))
            SQl.Selected(New TField("A", "Nauca_IDA", "IDA"))
            SQl.Selected(New TField("A", "Nauca_IFAM", "IFAM"))
            SQl.Selected(New TField("A", "Nauca_Especifico", "[Imp. Específico]"))
            SQl.Selected(New TField("A", "Nauca_Otro", "Otros"))
            SQl.Selected(New TField("A", "Nauca_Ganancia_Estimada", "[Ganancia Estimada]"))
            SQl.Selected(New TField("A", "Nauca_Sobretasa", "Sobretasa"))
            SQl.Selected(New TField("A", "Nauca_Venta", "Venta"))
            SQl.From(New TFrom("Nauca_x_Pais", "A", True))
            SQl.From(New TFrom("Pais", "P", True))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQl.Where(New TField("A", "Pais_Id"), OperadoresFiltros.Igual, New TField("P", "Pais_Id"))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            ' Ninguno filters by Nauca_Id equal to Param.Id, Nombre filters country names similar
            ' to Param.Nombre, and any other filter type adds no extra condition, returning every
            ' row for the company.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Ninguno Then
                SQl.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                SQl.Where(New TField("P", "Pais_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            SQl.OrdenBy(New TField("P", "Pais_Nombre"), TipoOrden.Ascendente)
            ' Unlike ListKey, an empty result is still success: with 0 rows _Eof becomes True and
            ' True is returned; Col is reset rather than loaded, so it reflects no row afterwards.
            If SQl.Open Then
                _Eof = SQl.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQl.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, SQl.MSG_Error, "List")
                _MsgError = SQl.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns typed records instead of filling _Data; Nauca_Id is compared with Param.Nombre and
    ''' the filter type is not consulted.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNauca_x_Pais)
        Try
            Dim SQl As New TQuery(_Transaccion.Conexion)

            Dim myList As New List(Of TRegNauca_x_Pais)

            SQl.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            SQl.Selected(New TField("A", "Nauca_Id", "Id"))
            SQl.Selected(New TField("A", "Pais_Id"))
            SQl.Selected(New TField("P", "Pais_Nombre"))
            SQl.Selected(New TField("A", "Nauca_DAI"))
            SQl.Selected(New TField("A", "Nauca_Selectivo"))
            SQl.Selected(New TField("A", "Nauca_Ley6946"))
            SQl.Selected(New TField("A", "Nauca_IDA"))
            SQl.Selected(New TField("A", "Nauca_IFAM"))
            SQl.Selected(New TField("A", "Nauca_Especifico"))
            SQl.Selected(New TField("A", "Nauca_Otro"))
            SQl.Selected(New TField("A", "Nauca_Ganancia_Estimada"))
            SQl.Selected(New TField("A", "Nauca_Sobretasa"))
            SQl.Selected(New TField("A", "Nauca_Venta"))
            SQl.From(New TFrom("Nauca_x_Pais", "A", True))
            SQl.From(New TFrom("Pais", "P", True))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQl.Where(New TField("A", "Pais_Id"), OperadoresFiltros.Igual, New TField("P", "Pais_Id"))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            SQl.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))

            SQl.OrdenBy(New TField("P", "Pais_Nombre"), TipoOrden.Ascendente)
            If SQl.Open Then
                ' Each row becomes a new record; Nauca_Id is read through its alias "Id", and
                ' Emp_Id and Usuario_Id are left unset on the items.
                myList = (From A In SQl.Data.Rows
                Select New TRegNauca_x_Pais With {
                    .Nauca_Id = A("Id"),
                    .Pais_Id = A("Pais_Id"),
                    .Pais_Nombre = A("Pais_Nombre"),
                    .Ley6946 = A("Nauca_Ley6946"),
                    .Otro = A("Nauca_Otro"),
                    .Selectivo = A("Nauca_Selectivo"),
                    .Sobretasa = A("Nauca_Sobretasa"),
                    .Venta = A("Nauca_Venta"),
                    .DAI = A("Nauca_DAI"),
                    .IDA = A("Nauca_IDA"),
                    .IFAM = A("Nauca_IFAM"),
                    .Especifico = A("Nauca_Especifico"),
                    .Ganancia_Estimada = A("Nauca_Ganancia_Estimada")
                }).ToList()
            Else
                ' The throw is caught by the handler below, so a failed query yields Nothing while
                ' an empty result yields an empty list; callers must test for Nothing.
                Throw New Exception(SQl.MSG_Error)
            End If

            Return myList
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the Nauca table rather than Nauca_x_Pais, with no Pais join, so Pais_Nombre stays
    ''' unset on the returned records.
    ''' </summary>
    Public Function Lista_ConID(ByVal Param As ParamFilter) As List(Of TRegNauca_x_Pais)
        Try
            Dim SQl As New TQuery(_Transaccion.Conexion)
            Dim myList As New List(Of TRegNauca_x_Pais)
            SQl.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            SQl.Selected(New TField("A", "Nauca_Id", "Id"))
            SQl.Selected(New TField("A", "Pais_Id", "Pais_Id"))
            SQl.Selected(New TField("A", "Nauca_Ley6946"))
            SQl.Selected(New TField("A", "Nauca_Otro"))
            SQl.Selected(New TField("A", "Nauca_Selectivo"))
            SQl.Selected(New TField("A", "Nauca_Sobretasa"))
            SQl.Selected(New TField("A", "Nauca_Venta"))
            SQl.Selected(New TField("A", "Nauca_DAI"))
            SQl.Selected(New TField("A", "Nauca_IDA"))
            SQl.Selected(New TField("A", "Nauca_IFAM"))
            SQl.Selected(New TField("A", "Nauca_Especifico"))
            SQl.Selected(New TField("A", "Nauca_Ganancia_Estimada"))
            SQl.From(New TFrom("Nauca", "A", True))
            SQl.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Ninguno matches Nauca_Id against Param.Id_String, Nombre matches Nauca_Nombre
            ' similar to Param.Nombre, and other filter types return all rows for Param.Empresa,
            ' ordered by Nauca_Nombre.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Ninguno Then
                SQl.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(Param.Id_String))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                SQl.Where(New TField("A", "Nauca_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            SQl.OrdenBy(New TField("A", "Nauca_Nombre"), TipoOrden.Ascendente)
            If SQl.Open Then

                myList = (From A In SQl.Data.Rows
                Select New TRegNauca_x_Pais With {
                    .Nauca_Id = A("Id"),
                    .Pais_Id = A("Pais_Id"),
                    .Ley6946 = A("Nauca_Ley6946"),
                    .Otro = A("Nauca_Otro"),
                    .Selectivo = A("Nauca_Selectivo"),
                    .Sobretasa = A("Nauca_Sobretasa"),
                    .Venta = A("Nauca_Venta"),
                    .DAI = A("Nauca_DAI"),
                    .IDA = A("Nauca_IDA"),
                    .IFAM = A("Nauca_IFAM"),
                    .Especifico = A("Nauca_Especifico"),
                    .Ganancia_Estimada = A("Nauca_Ganancia_Estimada")
                }).ToList()
            Else
                ' As in Lista, this throw is caught locally and turns into a Nothing return with
                ' the message logged and kept in _MsgError.
                Throw New Exception(SQl.MSG_Error)
            End If

            Return myList
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies only the first row of the first table into Col, so it requires at least one row; both
    ''' callers check RowCount &gt; 0 first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)

        ' Key columns are assigned with no DBNull check, so they are expected to be present in
        ' every row.
        _Cols.Emp_Id = Row.Item("Emp_Id")
        _Cols.Nauca_Id = Row.Item("Nauca_Id")
        _Cols.Pais_Id = Row.Item("Pais_Id")

        ' Each rate column and Usuario_id maps DBNull to 0; for example a null Nauca_DAI leaves
        ' DAI at 0, while 12.5 is copied as is.
        _Cols.DAI = IIf(IsDBNull(Row.Item("Nauca_DAI")) = False, Row.Item("Nauca_DAI"), 0)
        _Cols.Selectivo = IIf(IsDBNull(Row.Item("Nauca_Selectivo")) = False, Row.Item("Nauca_Selectivo"), 0)
        _Cols.Ley6946 = IIf(IsDBNull(Row.Item("Nauca_Ley6946")) = False, Row.Item("Nauca_Ley6946"), 0)
        _Cols.IDA = IIf(IsDBNull(Row.Item("Nauca_IDA")) = False, Row.Item("Nauca_IDA"), 0)
        _Cols.IFAM = IIf(IsDBNull(Row.Item("Nauca_IFAM")) = False, Row.Item("Nauca_IFAM"), 0)
        _Cols.Especifico = IIf(IsDBNull(Row.Item("Nauca_Especifico")) = False, Row.Item("Nauca_Especifico"), 0)
        _Cols.Otro = IIf(IsDBNull(Row.Item("Nauca_Otro")) = False, Row.Item("Nauca_Otro"), 0)
        _Cols.Ganancia_Estimada = IIf(IsDBNull(Row.Item("Nauca_Ganancia_Estimada")) = False, Row.Item("Nauca_Ganancia_Estimada"), 0)
        _Cols.Sobretasa = IIf(IsDBNull(Row.Item("Nauca_Sobretasa")) = False, Row.Item("Nauca_Sobretasa"), 0)
        _Cols.Venta = IIf(IsDBNull(Row.Item("Nauca_Venta")) = False, Row.Item("Nauca_Venta"), 0)
        _Cols.Usuario_Id = IIf(IsDBNull(Row.Item("Usuario_id")) = False, Row.Item("Usuario_id"), 0)
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Computes MAX(Nauca_id) + 1 over rows matching all three keys, including Nauca_Id itself;
    ''' with an existing row whose Nauca_Id is 5 the result is 6, and with no matching row MAX is
    ''' DBNull and the result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQl As New TQuery(_Transaccion.Conexion)
        SQl.Selected(New TMax(New TField("A", "Nauca_id"), "Maximo"))
        SQl.From(New TFrom("Nauca_x_Pais", "A", True))
        SQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        SQl.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))
        SQl.Where(New TField("Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))
        If SQl.Open Then
            If IsDBNull(SQl.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return SQl.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the other data methods, a failed query here throws to the caller instead of
            ' logging and returning a value.
            Throw New Exception(SQl.MSG_Error)
        End If

    End Function

End Class
