Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


''' <summary>
''' Log of report executions, one row per printed document. It decides whether a print is the
''' original or a copy.
''' </summary>
Public Class TBitacoraEjecucion
    Inherits TManagerTable

    Dim _Cols As New TRegBitacoraEjecucionReporte

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegBitacoraEjecucionReporte
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegBitacoraEjecucionReporte)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)
            With Ins
                .Table = "Bitacora_Ejecucion_Reporte"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Report_ID", New TValue(_Cols.Report_ID))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                ' Both dates take the clock at insert time. Obtener_Registro_X_Fecha matches
                ' Fec_Consulta by equality, so it finds a row only with this exact value.
                .Into("Fec_Consulta", New TValue(Now))
                .Into("Bitacora_Fecha", New TValue(Now))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Documento_Id", New TValue(_Cols.Documento_Id))
                .Into("Documento_Tipo", New TValue(_Cols.Documento_Tipo))


                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Ins.MSG_Error, "Insert")
                    _MsgError = Ins.MSG_Error
                    Return False
                End If

            End With

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    Public Overrides Function ListKey() As Boolean

        Return True
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

        Return True
    End Function

    Public Function Obtener_Registro_X_Fecha(Param As TParamRep) As Boolean

        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                ' At most two rows come back. Only whether any row exists is used to set _Eof.
                .Top = 2
                .Selected(New TField("A", "Report_ID"))
                .From(New TFrom("Bitacora_Ejecucion_Reporte", "A"))
                .Where(New TField("A", "Fec_Consulta"), OperadoresFiltros.Igual, New TValue(Param.Fecha_Inicio))

                If Qry.Open Then
                    _Eof = (Qry.RowCount <= 0)
                    Clear()
                    Qry.Data.TableName = "Bitacora_Ejecucion"
                    _Data.Tables.Add(Qry.Data)
                    _MsgError = ""
                    Return True
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Obtener_Registro_X_Fecha")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Logs a row only when none exists yet for this report, document and type. The first print is
    ''' then recorded once, and every later print finds that row and counts as a copy. True for an
    ''' original (logged) or a copy, with _MsgError "** ORIGINAL **" or "** COPIA **"; False when the
    ''' lookup or the insert fails, with the error in _MsgError.
    ''' </summary>
    Public Function Valida_Reimpresion_Reporte() As Boolean
        Try


            'Contar los reportes en la bitacora
            If Obtener_Registro_X_TipoDocumento() = True Then
                'No hay registros se imprime el original 
                Return Insert()
            End If
            Return _MsgError = "** COPIA **"

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when no matching row exists, which means an original. A copy and a query failure
    ''' both return False. Callers must read _MsgError ("** COPIA **" or the error text) to tell
    ''' them apart.
    ''' </summary>
    Public Function Obtener_Registro_X_TipoDocumento() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Report_ID"))
                .From(New TFrom("Bitacora_Ejecucion_Reporte", "A"))
                ' All three keys must match. The same Documento_Id under another Documento_Tipo is
                ' checked separately.
                .Where(New TField("A", "Report_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Report_ID))
                .Where(New TField("A", "Documento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Documento_Id))
                .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Documento_Tipo))

                If Qry.Open Then
                    'Se verifica si trajo un registro
                    If Qry.RowCount = 0 Then
                        'Es el primer registro se imprime el original 
                        _Eof = False
                        _MsgError = "** ORIGINAL **"
                        Return True
                    Else
                        'no es el primer registro se imprime el duplicado
                        _Eof = True
                        _MsgError = "** COPIA **"
                        Return False
                    End If
                Else
                    Save_Msg(Me, Qry.MSG_Error, "Obtener_Registro_X_TipoDocumento")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            End With
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    'Sobrecarga de metodos

    Protected Overrides Sub Record_Load()
        'Do Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
