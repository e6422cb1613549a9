' Base for reports that fill a named DataSet from a query, a union or stored procedures. The
' constructor binds all of these to one transaction, chosen by the replica flag of the parameters.
' A subclass overrides Generar_Query to build its source and LlenarDataSet to copy each result
' into _Datos. Generar then runs the first source that is not Nothing and stops there.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public MustInherit Class TReporteBase

    Protected _SQL As String
    Protected _Param As TParamRep
    Protected _Datos As DataSet
    Protected _Msg_error As String
    Protected _Transaccion As TTransaction

    Protected _Query As TQuery
    Protected _Union As TUnion
    Protected _Store_Procedure As TStoreProcedure
    Protected _Store_Procedure1 As TStoreProcedure

#Region " Propiedades "

    Public ReadOnly Property Sql() As String
        Get
            Return _SQL
        End Get
    End Property

    Public ReadOnly Property Datos() As DataSet
        Get
            Return _Datos
        End Get
    End Property

    Public ReadOnly Property Msg_error() As String
        Get
            Return _Msg_error
        End Get
    End Property

    Public ReadOnly Property Transaccion() As TTransaction
        Get
            Return _Transaccion
        End Get
    End Property

#End Region

    Sub New(pParamRep As TParamRep, pDataSetName As String)
        _Param = pParamRep

        If pParamRep.Consulta_BD_Replica Then
            _Transaccion = New TTransaction("LDREPORTEREPLICA")
        Else
            _Transaccion = New TTransaction("LDOPERACION")
        End If

        ' _Query and _Union start non-Nothing, so Generar uses _Query unless Generar_Query sets it
        ' to Nothing. Reaching the stored procedure requires clearing both.
        _Query = New TQuery(_Transaccion.Conexion)
        _Union = New TUnion(_Transaccion.Conexion)
        _Store_Procedure = New TStoreProcedure(_Transaccion.Conexion)
        _Store_Procedure1 = Nothing

        _Datos = New DataSet(pDataSetName)
        _Msg_error = ""

    End Sub
    Public Overridable Function Generar() As Boolean
        Try

            Generar_Query()

            ' On success Save_SQL receives the executed SQL and _Param.Tipo. On failure the
            ' failing SQL and error stay in Sql and Msg_error.
            If Not IsNothing(_Query) Then
                If _Query.Open Then
                    Save_SQL(_Query.SQL, _Param.Tipo)
                    LlenarDataSet(_Query.Data)
                    Return True
                Else
                    Save_Msg(Me, _Query.MSG_Error, "Generar")
                    Me._SQL = _Query.SQL
                    Me._Msg_error = _Query.MSG_Error
                    Return False
                End If

            End If

            If Not IsNothing(_Union) Then
                If _Union.Open Then
                    Save_SQL(_Union.SQL, _Param.Tipo)
                    LlenarDataSet(_Union.Data)
                    Return True
                Else
                    Save_Msg(Me, _Union.MSG_Error, "Generar")
                    Me._SQL = _Union.SQL
                    Me._Msg_error = _Union.MSG_Error
                    Return False
                End If

            End If


            If Me._Store_Procedure.Execute Then
                Save_SQL(_Store_Procedure.SQL, _Param.Tipo)
                LlenarDataSet(_Store_Procedure.Data)


                ' The second procedure runs only after the first succeeded, and its table is
                ' renamed SP1 so LlenarDataSet can tell the results apart. If it fails, Generar
                ' returns False even though the first result was already passed on.
                If Not IsNothing(Me._Store_Procedure1) Then

                    If Me._Store_Procedure1.Execute Then
                        _Store_Procedure1.Data.TableName = "SP1"
                        LlenarDataSet(_Store_Procedure1.Data)
                    Else
                        Save_Msg(Me, _Store_Procedure1.MSG_Error, "Generar")
                        Me._SQL = _Store_Procedure1.SQL
                        Me._Msg_error = _Store_Procedure1.MSG_Error
                        Return False
                    End If

                End If

                Return True
            Else
                Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")
                Me._SQL = _Store_Procedure.SQL
                Me._Msg_error = _Store_Procedure.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._Msg_error = ex.Message
            Return False
        End Try
    End Function

    Protected Overridable Sub Generar_Query()

    End Sub
    ''' <summary>
    ''' Does nothing by default, so Datos stays empty unless a subclass overrides it.
    ''' </summary>
    Protected Overridable Sub LlenarDataSet(Dt As DataTable)

    End Sub

End Class
