' Keeps rows of the Factura_Observacion_Archivo table, keyed by Emp_Id and Archivo_Orden, behind
' the TManagerTable insert, modify, remove and read operations, and also runs one stored
' procedure. Every statement is built from the record held in Col, so the caller fills Col's key
' fields first. ListKey copies the matching row back into Col through Record_Load, while List
' leaves its rows in _Data and resets Col. All statements run on the connection of _Transaccion,
' and failures are not thrown to the caller: they are logged with Save_Msg, kept in _MsgError and
' returned as False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TFacturaObservacionArchivo
    Inherits TManagerTable
    ''' <summary>
    ''' _Cols is the working record shared by every operation: Insert, Modify, Remove and ListKey
    ''' read its key, Insert writes the new Archivo_Orden into it, and ListKey and List refill or
    ''' reset it.
    ''' </summary>
    Private _Cols As New TRegFacturaObservacionArchivo()

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region " Propiedades "
    ''' <summary>
    ''' Setting Col swaps the whole record object, so later calls read the new instance and no
    ''' longer touch the old one.
    ''' </summary>
    Public Property Col() As TRegFacturaObservacionArchivo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFacturaObservacionArchivo)
            _Cols = value
        End Set
    End Property
#End Region

#Region " ManagerTable "
    ''' <summary>
    ''' Adds the record in Col as a new row. Archivo_Orden is always replaced by GetNext_Identity,
    ''' so a value set by the caller is ignored, and after success Col holds the assigned key; for
    ''' example, a company whose highest order is 7 gets 8. If GetNext_Identity throws, the catch
    ''' reports it and nothing is inserted.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)

            ' Emp_id must already be set, because the next order is counted per company.
            _Cols.Archivo_Orden = CInt(GetNext_Identity())

            Ins.Table = "Factura_Observacion_Archivo"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Ins.Into("Archivo_Orden", New TValue(_Cols.Archivo_Orden))
            Ins.Into("Archivo_Tipo", New TValue(_Cols.Archivo_Tipo))
            Ins.Into("Archivo_Valor", New TValue(_Cols.Archivo_Valor))
            Ins.Into("Archivo_Tamano", New TValue(_Cols.Archivo_Tamano))
            ' The update time comes from the local clock through Now and is not copied back into
            ' Col.
            Ins.Into("Archivo_Fec_Actualizacion", New TValue(Now))

            If Ins.Execute Then
                Return (True)
            Else
                Call Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Updates type, value and size of the row matching Col's Emp_id and Archivo_Orden; the key
    ''' columns appear only in the filter, so Modify cannot change them.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Modify_ As New TUpdate(_Transaccion.Conexion)
            Modify_.Table = "Factura_Observacion_Archivo"
            Modify_.SetValue("Archivo_Tipo", New TValue(_Cols.Archivo_Tipo))
            Modify_.SetValue("Archivo_Valor", New TValue(_Cols.Archivo_Valor))
            Modify_.SetValue("Archivo_Tamano", New TValue(_Cols.Archivo_Tamano))
            Modify_.SetValue("Archivo_Fec_Actualizacion", New TValue(Now))

            Modify_.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Modify_.Where(New TField("Archivo_Orden"), OperadoresFiltros.Igual, New TValue(_Cols.Archivo_Orden))

            If Modify_.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, Modify_.MSG_Error, "Modify")
                _MsgError = Modify_.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Both key fields must be set in Col, and Col is not cleared after the delete.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)
            Sql.Table = "Factura_Observacion_Archivo"
            ' The filter uses Emp_Id and Archivo_Orden, so only the one file row is deleted.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Archivo_Orden"), OperadoresFiltros.Igual, New TValue(_Cols.Archivo_Orden))

            If Sql.Execute Then
                Return (True)
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the one row for Col's key. On a match, _Data is replaced with the result and Col is
    ''' loaded through Record_Load. With no row, it sets _Eof, stores "No hay datos" and blanks Col,
    ''' then returns False just like a failed query, so callers can tell the two cases apart only
    ''' through _Eof or _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Archivo_Orden"))
            Sql.Selected(New TField("A", "Archivo_Tipo"))
            Sql.Selected(New TField("A", "Archivo_Valor"))
            Sql.Selected(New TField("A", "Archivo_Tamano"))

            Sql.From(New TFrom("Factura_Observacion_Archivo", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("A", "Archivo_Orden"), OperadoresFiltros.Igual, New TValue(_Cols.Archivo_Orden))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added so that _Data holds only this result,
                    ' which is the first table that Record_Load reads.
                    Call Clear()
                    _Data.Tables.Add(Sql.Data)
                    Call Record_Load()
                    Return (True)
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return (False)
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Loads every file row of the company in Param.Empresa into _Data. Unlike ListKey, it returns
    ''' True even when nothing matches, signals an empty result only through _Eof, and resets Col
    ''' instead of loading a row.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Tabla As String = "Vacio"

            ' Agregando los campos que se van a utilizar
            Sql.Clear()
            ' The ID column is the constant 0 on every row, not a stored key.
            Sql.Selected(New TField("", "0", "ID"))
            Sql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Sql.Selected(New TField("A", "Archivo_Orden", "Archivo_Orden"))
            Sql.Selected(New TField("A", "Archivo_Tipo", "Archivo_Tipo"))
            Sql.Selected(New TField("A", "Archivo_Valor", "Archivo_Valor"))
            Sql.Selected(New TField("A", "Archivo_Tamano", "Archivo_Tamano"))

            Sql.From(New TFrom("Factura_Observacion_Archivo", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Call Clear()
                _Data.Tables.Add(Sql.Data)
                _Data.DataSetName = Tabla
                _MsgError = ""
                _Cols.Initialize()

                Return (True)
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Runs the procedure Factura_Observacion_Genera_Archivo with company, document type and client
    ''' as input parameters, in that order. It returns a DataSet whose result table is named
    ''' "Tabla", an empty DataSet when the procedure gives no table, or Nothing after an execution
    ''' error, which is thrown into the catch so that it is logged and kept in _MsgError.
    ''' </summary>
    Public Function Genera_Archivo(ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal Cliente_id As Integer) As DataSet
        Try
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)
            Dim Datos As New DataSet

            SP.ResultData = True
            SP.SpName = "Factura_Observacion_Genera_Archivo"
            SP.Param(New TValue(pEmp_Id), TTipoParamSP.Input)
            SP.Param(New TValue(pTipoDoc_Id), TTipoParamSP.Input)
            SP.Param(New TValue(Cliente_id), TTipoParamSP.Input)

            If SP.Execute Then
                If Not IsNothing(SP.Data) Then
                    If Datos.Tables.Count = 0 Then
                        SP.Data.TableName = "Tabla"
                        Datos.Tables.Add(SP.Data)
                    Else
                        Datos.Tables(0).Merge(SP.Data.Copy())
                    End If
                End If
            Else
                Throw New Exception(SP.MSG_Error)
            End If

            Return (Datos)
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (Nothing)
        End Try
    End Function

#Region "Funciones Privadas"
    ''' <summary>
    ''' Copies the first row of _Data's first table into Col. It relies on ListKey having just
    ''' placed a non-empty result in _Data, since it reads Rows(0) directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim rw As DataRow

        _Cols.Initialize()

        rw = _Data.Tables(0).Rows(0)

        _Cols.Emp_id = rw("Emp_id")
        _Cols.Archivo_Orden = rw("Archivo_Orden")

        _Cols.Archivo_Tipo = rw("Archivo_Tipo")
        _Cols.Archivo_Valor = rw("Archivo_Valor")
        _Cols.Archivo_Tamano = rw("Archivo_Tamano")

        rw = Nothing
    End Sub

    ''' <summary>
    ''' The next Archivo_Orden is the company's highest value plus one, e.g. rows 1, 2 and 4 give 5.
    ''' A company with no rows gives 1; a query that does not open throws its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Archivo_Orden"), "Maximo"))
        Sql.From(New TFrom("Factura_Observacion_Archivo", "A", True))
        ' Filtering on Emp_id numbers each company separately, so two companies can each have
        ' order 1.
        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return (1)
            Else
                Return (Sql.Data.Rows(0)("Maximo") + 1)
            End If
        End If

        ' Reached only when the query fails to open; Insert's catch turns this into a False
        ' result.
        Throw New Exception(Sql.MSG_Error)
    End Function
#End Region

End Class
