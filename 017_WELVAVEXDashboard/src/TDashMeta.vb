' Rebuilds the DSB_Meta table from a list of records. Metas_Insert clears the table with Remove,
' then loads each entry into the shared _Cols record and calls Insert, which turns that record
' into one row. Both run on the base class's _Transaccion connection. Any failure ends the run
' with False and the message in _MsgError. Modify, ListKey, List and Record_Load are empty, and
' GetNext_Identity returns 0.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TDashMeta
    Inherits TManagerTable

    ''' <summary>
    ''' Working record read by Insert and overwritten field by field by Metas_Insert for each list
    ''' entry.
    ''' </summary>
    Private _Cols As TRegMetasDashboard

    Public Property Col() As TRegMetasDashboard
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMetasDashboard)
            _Cols = value
        End Set
    End Property


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegMetasDashboard
    End Sub

    ''' <summary>
    ''' Builds one insert from _Cols. Compared with the merma insert, there are no Meta_Porc or
    ''' Ajuste_Inv columns. It returns False with _MsgError set on a command error or exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "DSB_Meta"
            Comm.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Comm.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' Periodo is stored in the Venta_Periodo column, and the sale amounts below go to
            ' Venta_-prefixed columns.
            Comm.Into("Venta_Periodo", New TValue(_Cols.Periodo))
            Comm.Into("Suc_Nombre", New TValue(_Cols.Suc_Nombre))
            Comm.Into("Suc_Direccion", New TValue(_Cols.Suc_Direccion))
            Comm.Into("Tipo_Sucursal_Id", New TValue(_Cols.Tipo_Sucursal_Id))
            Comm.Into("Tipo_Sucursal_Nombre", New TValue(_Cols.Tipo_Sucursal_Nombre))
            Comm.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            Comm.Into("Zona_Nombre", New TValue(_Cols.Zona_Nombre))
            Comm.Into("Nivel1_Nombre", New TValue(_Cols.Nivel1_Nombre))
            Comm.Into("Nivel2_Nombre", New TValue(_Cols.Nivel2_Nombre))
            Comm.Into("Nivel3_Nombre", New TValue(_Cols.Nivel3_Nombre))
            Comm.Into("Venta_Exento", New TValue(_Cols.Exento))
            Comm.Into("Venta_Descuento", New TValue(_Cols.Descuento))
            Comm.Into("Venta_Gravado", New TValue(_Cols.Gravado))
            Comm.Into("Venta_Impuesto", New TValue(_Cols.Impuesto))
            Comm.Into("Meta_Dias_Habiles", New TValue(_Cols.Meta_Dias_Habiles))
            Comm.Into("Meta_Dias_Transacurridos", New TValue(_Cols.Meta_Dias_Transacurridos))
            Comm.Into("Meta_Monto", New TValue(_Cols.Meta_Monto))
            ' Getdate() is sent as a field expression, so the database server stamps the
            ' generation time of every inserted row.
            Comm.Into("Meta_Fecha_Generacion", New TField("Getdate()"))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Insert")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The delete has no condition attached, so it targets the whole DSB_Meta table. Metas_Insert
    ''' uses it to empty the table first.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "DSB_Meta"


            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Empties the table, then inserts pListaMetas in order. An empty list leaves the table empty
    ''' and returns True. A failure partway leaves the rows inserted before it in place and skips
    ''' the rest.
    ''' </summary>
    Public Function Metas_Insert(ByVal pListaMetas As List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)) As Boolean
        Try

            If Not Remove() Then
                Throw New Exception(MSG_Error)
            End If

            For Each Reg As TRegMetasDashboard In pListaMetas
                ' The nineteen fields copied here are exactly the ones Insert reads, so a field
                ' added to one side needs adding to the other.
                _Cols.Emp_Id = Reg.Emp_Id
                _Cols.Suc_Id = Reg.Suc_Id
                _Cols.Periodo = Reg.Periodo
                _Cols.Suc_Nombre = Reg.Suc_Nombre
                _Cols.Suc_Direccion = Reg.Suc_Direccion
                _Cols.Tipo_Sucursal_Id = Reg.Tipo_Sucursal_Id
                _Cols.Tipo_Sucursal_Nombre = Reg.Tipo_Sucursal_Nombre
                _Cols.Zona_Id = Reg.Zona_Id
                _Cols.Zona_Nombre = Reg.Zona_Nombre
                _Cols.Nivel1_Nombre = Reg.Nivel1_Nombre
                _Cols.Nivel2_Nombre = Reg.Nivel2_Nombre
                _Cols.Nivel3_Nombre = Reg.Nivel3_Nombre
                _Cols.Exento = Reg.Exento
                _Cols.Descuento = Reg.Descuento
                _Cols.Gravado = Reg.Gravado
                _Cols.Impuesto = Reg.Impuesto
                _Cols.Meta_Dias_Habiles = Reg.Meta_Dias_Habiles
                _Cols.Meta_Dias_Transacurridos = Reg.Meta_Dias_Transacurridos
                _Cols.Meta_Monto = Reg.Meta_Monto


                ' The exception carries the failure into the catch below, which logs it and sets
                ' _MsgError before returning False.
                If Not Insert() Then Throw New Exception(MSG_Error)
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
