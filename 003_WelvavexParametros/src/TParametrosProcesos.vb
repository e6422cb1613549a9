' Reads and rewrites the process-file settings held as name/value rows in Proceso_Parametros and
' copies them into the Proceso_Definicion assembly columns. The constructor wraps the given
' connection in a TTransaction, which both public methods use. Load queries every parameter row
' and hands the resulting DataTable to the private Load, which fills Param. Save replaces all
' parameter rows and then updates every process definition, all inside one transaction. Failures
' return False and leave the text in MSG_Error.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TParametrosProcesos
#Region "Campos del procesos de sistema"
    Private _Transaccion As Welvavex.AccesoDatos.TTransaction
    ''' <summary>
    ''' Holds the values that Load fills and Save writes; the setter lets a caller swap in a whole
    ''' record before calling Save.
    ''' </summary>
    Private _Param As TRegParamProcesos
    Private _MsgError As String
    ''' <summary>
    ''' These constants are both the Parametro_Nombre keys written by Save and the names matched by
    ''' the private Load, so the two methods must keep using the same strings.
    ''' </summary>
    Private Const ps_ArchivoSAP As String = "ArchivoSAP"
    Private Const ps_ArchivoLDCOM As String = "ArchivoLDCOM"
#End Region

    Sub New(pConexion As Welvavex.AccesoDatos.Acceso_Generico)
        _Transaccion = New Welvavex.AccesoDatos.TTransaction(pConexion)
        _Param = New TRegParamProcesos
    End Sub

    Public Property Param As TRegParamProcesos
        Get
            Return _Param
        End Get
        Set(value As TRegParamProcesos)
            _Param = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' No filter is applied, so every row of Proceso_Parametros is read; rows with names other than
    ''' the two known ones are ignored later.
    ''' </summary>
    Public Function Load() As Boolean
        Try
            Dim lQuery As New Welvavex.AccesoDatos.TQuery(_Transaccion.Conexion)

            lQuery.Selected(New Welvavex.AccesoDatos.TField("A", "Parametro_Nombre"))
            lQuery.Selected(New Welvavex.AccesoDatos.TField("A", "Parametro_Valor"))
            lQuery.From(New Welvavex.AccesoDatos.TFrom("Proceso_Parametros", "A", True))

            If lQuery.Open Then
                Load(lQuery.Data)
                Return True
            Else
                ' Open failing returns False without throwing, and the message is logged with
                ' "Load" as its source.
                Save_Msg(Me, lQuery.MSG_Error, "Load")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function Save() As Boolean
        Try
            ' The delete, both inserts and the update all run on this one transaction, so any
            ' thrown error rolls back the whole set and the old rows remain.
            _Transaccion.BeginTransaction()
            Dim lInsert As New Welvavex.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim lDelete As New Welvavex.AccesoDatos.TDelete(_Transaccion.Conexion)

            ' The delete has no Where clause, so it clears the entire table before the two fresh
            ' rows are inserted.
            lDelete.Table = "Proceso_Parametros"
            If Not lDelete.Execute() Then Throw New Exception(lDelete.MSG_Error)

            ' One TInsert is reused for both rows; the private Save clears it first.
            Save(lInsert, ps_ArchivoLDCOM, Param.ArchivoLDCOM)
            Save(lInsert, ps_ArchivoSAP, Param.ArchivoSAP)

            ' Each CASE reads a process's type column and picks the matching file. For example, a
            ' row whose Proceso_Tipo_Origen is "InterfacesJDE" gets Param.ArchivoSAP, and any
            ' unlisted type gets "Indefinido".
            Dim lCase_Origen As New Welvavex.AccesoDatos.TCase(New Welvavex.AccesoDatos.TField("Proceso_Tipo_Origen"), New Welvavex.AccesoDatos.TValue("Indefinido"))
            lCase_Origen.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesLDCOM"), New Welvavex.AccesoDatos.TValue(Param.ArchivoLDCOM))
            lCase_Origen.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesSAP"), New Welvavex.AccesoDatos.TValue(Param.ArchivoSAP))
            lCase_Origen.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesJDE"), New Welvavex.AccesoDatos.TValue(Param.ArchivoSAP))
            Dim lCase_Destino As New Welvavex.AccesoDatos.TCase(New Welvavex.AccesoDatos.TField("Proceso_Tipo_Destino"), New Welvavex.AccesoDatos.TValue("Indefinido"))
            lCase_Destino.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesLDCOM"), New Welvavex.AccesoDatos.TValue(Param.ArchivoLDCOM))
            lCase_Destino.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesSAP"), New Welvavex.AccesoDatos.TValue(Param.ArchivoSAP))
            lCase_Destino.AddWhen(New Welvavex.AccesoDatos.TValue("InterfacesJDE"), New Welvavex.AccesoDatos.TValue(Param.ArchivoSAP))

            Dim lUpdate As New Welvavex.AccesoDatos.TUpdate(_Transaccion.Conexion)
            ' No Where clause is set, so every Proceso_Definicion row is updated.
            lUpdate.Table = "Proceso_Definicion"
            lUpdate.SetValue("Proceso_Assembly_Origen", lCase_Origen)
            lUpdate.SetValue("Proceso_Assembly_Destino", lCase_Destino)
            If Not lUpdate.Execute Then Throw New Exception(lUpdate.MSG_Error)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rollback runs after logging, so MSG_Error holds the original exception text.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Private Sub Save(pInsert As Welvavex.AccesoDatos.TInsert, pCampo As String, pValor As String)
        ' Clear drops the columns from the previous call so they do not pile up on the shared
        ' insert object.
        pInsert.Clear()
        pInsert.Table = "Proceso_Parametros"
        pInsert.Into("Parametro_Nombre", New Welvavex.AccesoDatos.TValue(pCampo))
        pInsert.Into("Parametro_Valor", New Welvavex.AccesoDatos.TValue(pValor))
        ' The update time is taken from the client clock through Now.
        pInsert.Into("Parametro_Fec_Actualizacion", New Welvavex.AccesoDatos.TValue(Now))

        If Not pInsert.Execute Then
            ' Prefixing the parameter name shows which row failed, for example "ArchivoSAP "
            ' followed by the insert error.
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub
    Private Sub Load(pData As DataTable)
        If pData.Rows.Count > 0 Then
            For Each lRow As DataRow In pData.Rows
                ' The cell value is compared with each constant. Names matching neither constant
                ' are skipped, and if a name appears twice, the later row wins.
                Select Case lRow("Parametro_Nombre")
                    Case ps_ArchivoSAP
                        Param.ArchivoSAP = lRow("Parametro_Valor")
                    Case ps_ArchivoLDCOM
                        Param.ArchivoLDCOM = lRow("Parametro_Valor")
                End Select
            Next

        Else
            ' Blanks are set only when the table is empty. With rows present, a missing name keeps
            ' whatever value Param already had.
            Param.ArchivoSAP = ""
            Param.ArchivoLDCOM = ""
        End If
    End Sub
End Class
