' Rebuilds the DSB_Merma table from a list of in-memory records. Mermas_Insert first empties the
' table through Remove, then copies each list entry into the shared _Cols record and calls Insert,
' which maps that record onto table columns. Both steps use the connection held in the base
' class's _Transaccion. The first failure stops the run and returns False, with its message kept
' in _MsgError. Modify, ListKey, List and Record_Load do nothing, and GetNext_Identity returns 0.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TDashMerma
    Inherits TManagerTable

    ''' <summary>
    ''' Single working record shared by Insert and Mermas_Insert. Insert reads whatever it holds at
    ''' call time, so it must be filled before each call.
    ''' </summary>
    Private _Cols As TRegMermasDashboard

    Public Property Col() As TRegMermasDashboard
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMermasDashboard)
            _Cols = value
        End Set
    End Property


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegMermasDashboard
    End Sub

    ''' <summary>
    ''' Writes one row built from _Cols and returns True on success. On a command error or exception
    ''' it logs the message, stores it in _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "DSB_Merma"
            Comm.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Comm.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' The record's Periodo goes into the Venta_Periodo column, and Exento, Descuento,
            ' Gravado and Impuesto below likewise land in Venta_-prefixed columns.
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
            Comm.Into("Meta_Porc", New TValue(_Cols.Meta_Porc))
            Comm.Into("Ajuste_Inv", New TValue(_Cols.Ajuste_Inv))
            ' The timestamp is passed as the server expression Getdate() through TField instead of
            ' a TValue, so each row gets the database server's clock at insert time rather than
            ' the client's.
            Comm.Into("Merma_Fecha_Generacion", New TField("Getdate()"))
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
    ''' No condition is added to the delete command, so it is built against DSB_Merma as a whole.
    ''' Mermas_Insert relies on this to clear the table before reloading it.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "DSB_Merma"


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
    ''' Replaces the table content with pListaMermas, inserting entries in list order after Remove.
    ''' An empty list only clears the table and returns True. If the third insert fails, the first
    ''' two rows are already written and the remaining entries are skipped.
    ''' </summary>
    Public Function Mermas_Insert(ByVal pListaMermas As List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)) As Boolean
        Try

            ' A failed delete aborts before any insert is attempted.
            If Not Remove() Then
                Throw New Exception(MSG_Error)
            End If

            For Each Reg As TRegMermasDashboard In pListaMermas
                ' Fields are copied one by one into the existing _Cols instead of replacing it. A
                ' record assigned through Col is therefore overwritten, and after the loop it
                ' holds the last list entry.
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
                _Cols.Meta_Porc = Reg.Meta_Porc
                _Cols.Ajuste_Inv = Reg.Ajuste_Inv

                ' Throwing routes both delete and insert failures into the single catch below,
                ' which logs and stores the message.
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
