' Writes and reads entries of the Taller_Asignacion_Tecnico_Bitacora table, keyed by company,
' workshop, repair, technician and a running Asignacion_Id. Insert takes its values from Col and
' gets the running number from GetNext_Identity, which counts per company, workshop, repair and
' technician. List fetches the rows matching all five key values in Col, and Record_Load copies
' the first such row back into Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Public Class TTallerAsignacionTecnicoBitacora : Inherits TManagerTable
#Region " Campos "
    ''' <summary>
    ''' Insert, List and GetNext_Identity read their key values from this record, and Record_Load
    ''' writes into it.
    ''' </summary>
    Dim _Cols As TRegTallerAsignacionTecnicoBitacora = New TRegTallerAsignacionTecnicoBitacora
#End Region

#Region " Inicializador "
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region " Propiedades "
    Public Property Col() As TRegTallerAsignacionTecnicoBitacora
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegTallerAsignacionTecnicoBitacora)
            _Cols = Value
        End Set
    End Property
#End Region


#Region " TManagerTabla "

    Public Overrides Function Insert() As Boolean
        Try
            Dim QCommand As New TInsert(_Transaccion.Conexion)

            QCommand.Table = "Taller_Asignacion_Tecnico_Bitacora"
            QCommand.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            QCommand.Into("Taller_Id", New TValue(_Cols.Taller_Id))
            QCommand.Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
            QCommand.Into("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
            ' The number is taken just before the insert from the rows already stored. With
            ' assignments 1 and 2 present for a technician on a repair, the new row gets 3. If
            ' that query fails, the exception reaches the Catch below and Insert returns False
            ' with the message kept.
            QCommand.Into("Asignacion_Id", New TValue(GetNext_Identity()))
            QCommand.Into("Asignacion_Fecha", New TValue(_Cols.Fecha))
            ' The timestamp comes from the clock of the machine running this code, not from the
            ' database server.
            QCommand.Into("TATB_Fec_Actualizacion", New TValue(Now))

            If QCommand.Execute() Then
                Return True
            Else
                Save_Msg(Me, QCommand.MSG_Error, "Insert")
                _MsgError = QCommand.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
             Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
       
    End Function

    Public Overrides Function Remove() As Boolean
        Try
           Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Public Overrides Function ListKey() As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not read. The filter comes entirely from Col and matches all five key columns. True
    ''' is returned even for an empty result, and _Eof tells the caller whether any row came back.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
      
            Dim QCommand As New TQuery(_Transaccion.Conexion)

            QCommand.Selected(New TField("A", "Emp_Id"))
            QCommand.Selected(New TField("A", "Taller_Id"))
            QCommand.Selected(New TField("A", "Reparacion_Id"))
            QCommand.Selected(New TField("A", "Tecnico_Id"))
            QCommand.Selected(New TField("A", "Asignacion_Id"))
            QCommand.From(New TFrom("Taller_Asignacion_Tecnico_Bitacora", "A"))

            QCommand.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QCommand.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            QCommand.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            QCommand.Where(New TField("A", "Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))
            QCommand.Where(New TField("A", "Asignacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asignacion_Id))

            If QCommand.Open Then
                _Eof = QCommand.RowCount <= 0

                Me.Clear()
                _Data.Tables.Add(QCommand.Data)
                _MsgError = ""

                ' The key values in Col are reset after the query, so they must be set again
                ' before another List, Insert or GetNext_Identity call.
                _Cols.Initialize()
                Return True

            Else
                Save_Msg(Me, QCommand.MSG_Error, "List")
                _MsgError = QCommand.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reads only the five key columns of the first row, which are all List selects. A null key
    ''' column makes its cast throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Taller_Id = CInt(.Item("Taller_Id"))
            _Cols.Reparacion_Id = CLng(.Item("Reparacion_Id"))
            _Cols.Tecnico_Id = CLng(.Item("Tecnico_Id"))
            _Cols.Asignacion_Id = CInt(.Item("Asignacion_Id"))

        End With
    End Sub


    ''' <summary>
    ''' Returns the highest Asignacion_Id for the four key columns plus one. It returns 1 when no
    ''' row matches (the MAX is null); a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Max As New TQuery(_Transaccion.Conexion)

        Max.Selected(New TMax(New TField("A", "Asignacion_Id"), "Maximo"))
        Max.From(New TFrom("Taller_Asignacion_Tecnico_Bitacora", "A"))

        Max.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Max.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
        Max.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
        Max.Where(New TField("A", "Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))


        If Max.Open Then
            ' MAX without grouping always returns one row, so Rows(0) exists even when no
            ' assignment matches.
            If IsDBNull(Max.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Max.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Max.MSG_Error)
        End If
    End Function
#End Region

End Class
