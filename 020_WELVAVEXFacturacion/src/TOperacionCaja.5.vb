' Collects the documents tied to one cash-register closing, and records or removes that register's
' cash shortfall for the closing. obtenerDocumentosDeCierre builds one SQL union from ticket
' headers, invoice headers and several receipt sources. Each source is reduced to the same four
' columns. It then attaches payment forms for the RCR rows. Almacenar_Cierre_Faltante and
' Eliminar_Cierre_Faltante key the Caja_Cierre_Faltante row on the company, branch, register,
' operation and closing held in _Cols. Because obtenerDocumentosDeCierre overwrites _Cols.Suc_id
' and _Cols.Caja_id, a later insert or delete on the same object uses the branch and register that
' were last queried.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.INVENTARIO
Imports WELVAVEX.CONTABILIDAD
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES


Partial Public Class TOperacionCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Returns a DataSet whose first table lists the closing's documents as ID, TipoDoc, Total and
    ''' En_linea. A second table with payment forms for the RCR receipts is added when
    ''' Cargar_Forma_Pago_Recibo returns one. On a failed query or an exception it returns Nothing
    ''' after logging through Save_Msg.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre(ByVal pEmpID As Integer, pCadenaID As Integer, ByVal pSucID As Integer, ByVal pCajaID As Integer, ByVal pCierreID As Integer) As DataSet
        Try

            ' These assignments change shared state. Almacenar_Cierre_Faltante and
            ' Eliminar_Cierre_Faltante read _Cols.Suc_id and _Cols.Caja_id as keys, so afterwards
            ' they target this branch and register.
            _Cols.Suc_id = pSucID
            _Cols.Caja_id = pCajaID
            Dim _dsDocs As New DataSet
            Dim mSql As New TUnion(_Transaccion.Conexion)

            Dim mSqlFac As New TUnion(_Transaccion.Conexion)
            Dim mSqlFac11 As New TQuery(_Transaccion.Conexion)
            Dim mSqlFac12 As New TQuery(_Transaccion.Conexion)

            Dim msqlRC As New TQuery(_Transaccion.Conexion)
            Dim msqlRCAn As New TQuery(_Transaccion.Conexion)
            Dim msqlRCAplicado As New TQuery(_Transaccion.Conexion)
            Dim msqlRCAper As New TQuery(_Transaccion.Conexion)
            Dim msqlRCCie As New TQuery(_Transaccion.Conexion)

            'requerimiento de tipo documento caso
            Dim mCaseTipoDoc As New TCase(
                           New TField("FE", "TipoDoc_ID"),
                           Nothing, "TipoDoc")
            ' Translates the numeric document type into the code shown in the TipoDoc column, so a
            ' header with TipoDoc_ID 4 appears as FCR. The else argument is passed as Nothing, so
            ' no explicit code is given for IDs outside 1 to 5.
            With mCaseTipoDoc
                .AddWhen(New TValue(1), New TValue("FCO"))
                .AddWhen(New TValue(2), New TValue("APA"))
                .AddWhen(New TValue(3), New TValue("DEV"))
                .AddWhen(New TValue(4), New TValue("FCR"))
                .AddWhen(New TValue(5), New TValue("DVC"))
            End With

            ' Every branch of the union must yield the same four columns in the same order: ID,
            ' TipoDoc, Total, and an empty En_linea. Ticket headers and invoice headers share the
            ' alias FE and the same type mapping.
            With mSqlFac11
                .Selected(New TField("FE", "Factura_Id", "ID"))
                .Selected(mCaseTipoDoc)
                .Selected(New TField("FE", "Factura_Total", "Total"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("Ticket_encabezado", "FE", True))
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("FE", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
            End With
            With mSqlFac12
                .Selected(New TField("FE", "Factura_Id", "ID"))
                .Selected(mCaseTipoDoc)
                .Selected(New TField("FE", "Factura_Total", "Total"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("Factura_encabezado", "FE", True))
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("FE", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
            End With
            'Seleccion de Recibos Normales
            With msqlRC
                ' Receipts from the Recibo table are always labelled REC and carry their full
                ' total.
                .Selected(New TField("RE", "Recibo_ID", "ID"))
                .Selected(New TValue("REC", "TipoDoc"))
                .Selected(New TField("RE", "Recibo_Total", "Total"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("Recibo", "RE", True))
                .Where(New TField("RE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("RE", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("RE", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("RE", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
            End With
            'Seleccion de RCR cuando es pagado desde el punto de venta
            With msqlRCAplicado
                ' These accounts-receivable payments (Tipo_Id 2) are filtered on pCadenaID rather
                ' than pEmpID. The rows labelled RCR are the ones later passed to
                ' Cargar_Forma_Pago_Recibo.
                .Selected(New TField("RC", "Recibo_ID", "ID"))
                .Selected(New TValue("RCR", "TipoDoc"))
                .Selected(New TField("RC", "Recibo_Monto", "Total"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("CXC_Recibo", "RC", True))
                .Where(New TField("RC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pCadenaID))
                .Where(New TField("RC", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("RC", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("RC", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
                .Where(New TField("RC", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(2)) 'TIPO RECIBO POR CXC(PAGO) TIPO -2
            End With
            'msqlRCAn
            ' se cambio la suc_id pagp del Recibo x la suc_id actual del recibo de anulacion para evitar que aparezca en la caja que la pago y no en la que lo anulo.
            With msqlRCAn
                ' Matching on the annulment columns makes an annulment count in the closing where
                ' it was annulled. The amount is negated, so a 250.00 receipt contributes -250.00
                ' to this closing's list.
                .Selected(New TField("RC", "Recibo_ID", "ID"))
                .Selected(New TValue("REC(AN)", "TipoDoc"))
                .Selected(New TExpOperation(New TField("RC", "Recibo_Monto"), OperacionExp.Mult, New TValue(-1), "Total")) 'MULTIPLICO POR -1 para sacar negativo
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("CXC_Recibo", "RC", True))
                .Where(New TField("RC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("RC", "Suc_Id_Anula"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("RC", "Caja_Id_Anula"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("RC", "Cierre_Id_Anula"), OperadoresFiltros.Igual, New TField(pCierreID))
                .Where(New TField("RC", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3)) 'TIPO RECIBO POR CXC_RECIBO POR (ANULACION) TIPO -3
            End With

            ' Tipo_Id 3 rows are selected again here by their ordinary branch, register and
            ' closing columns, labelled REC with a positive amount. A receipt whose ordinary and
            ' annulment columns both point to this closing therefore shows once positive and once
            ' negative. Recibo_Monto is not aliased, but in a SQL union the column names come from
            ' the first branch, so the value still lands in Total.
            With msqlRCCie
                .Selected(New TField("RC", "Recibo_ID", "ID"))
                .Selected(New TValue("REC", "TipoDoc"))
                .Selected(New TField("RC", "Recibo_Monto"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("CXC_Recibo", "RC", True))
                .Where(New TField("RC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("RC", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("RC", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("RC", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
                .Where(New TField("RC", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3)) 'TIPO RECIBO POR CXC_Recibo POR (ANULACION) TIPO -3
            End With
            ' Cash-opening receipts, identified by TTipoRecibo.APERTURA_CAJA. The ordering by ID
            ' and then TipoDoc is attached to this last branch and refers to the output aliases
            ' with an empty table prefix.
            With msqlRCAper
                .Selected(New TField("RC", "Recibo_ID", "ID"))
                .Selected(New TValue("REC", "TipoDoc"))
                .Selected(New TField("RC", "Recibo_Monto"))
                .Selected(New TValue("", "En_linea"))
                .From(New TFrom("CXC_Recibo", "RC", True))
                .Where(New TField("RC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                .Where(New TField("RC", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSucID))
                .Where(New TField("RC", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCajaID))
                .Where(New TField("RC", "Cierre_Id"), OperadoresFiltros.Igual, New TField(pCierreID))
                .Where(New TField("RC", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(TTipoRecibo.APERTURA_CAJA))
                .OrdenBy("", "ID", TipoOrden.Ascendente)
                .OrdenBy("", "TipoDoc", TipoOrden.Ascendente)
            End With
            ' Turning Aplicar_Union_All off affects only the ticket and invoice union; the outer
            ' mSql keeps its own setting.
            mSqlFac.Aplicar_Union_All = False
            mSqlFac.AddSql(mSqlFac11)
            mSqlFac.AddSql(mSqlFac12)

            ' The combined headers go in first, so their aliases name the columns of the whole
            ' result.
            mSql.AddSql(mSqlFac)

            mSql.AddSql(msqlRC)
            mSql.AddSql(msqlRCAplicado)
            mSql.AddSql(msqlRCAn)
            mSql.AddSql(msqlRCCie)
            mSql.AddSql(msqlRCAper)
            If mSql.Open Then
                ' mSql.Data becomes the first table. Its RCR rows, sorted by ID, are then handed
                ' to Cargar_Forma_Pago_Recibo with pCadenaID, the same value used to filter those
                ' receipts.
                _dsDocs.Tables.Add(mSql.Data)

                'AGREGA FORMA DE PAGO 
                Dim mDtb As DataTable = Cargar_Forma_Pago_Recibo(pCadenaID, mSql.Data.Select("TipoDoc='RCR'", "ID"))
                ' A DataTable can belong to only one DataSet, so a copy is added. When the lookup
                ' returns Nothing, the DataSet holds only the document table.
                If Not IsNothing(mDtb) Then _dsDocs.Tables.Add(mDtb.Copy)


                Return _dsDocs
            Else
                ' Logs the query error under this method's name and keeps it in _MsgError for the
                ' caller.
                Save_Msg(Me, mSql.MSG_Error, "obtenerDocumentosDeCierre")
                _MsgError = mSql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            ' Unlike the failed-query path, an exception leaves _MsgError unchanged.
            Save_Msg(Me, ex.Message, ex.Source)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inserts the shortfall for the closing identified by _Cols only when
    ''' Existe_Caja_Cierre_Faltante reports no existing row. If a row exists, it returns True and
    ''' leaves the stored amounts untouched, so storing a changed shortfall needs
    ''' Eliminar_Cierre_Faltante first. Returns False when the insert fails or throws, with the
    ''' error in _MsgError.
    ''' </summary>
    Public Function Almacenar_Cierre_Faltante(ByVal pFaltante As Double, pFaltante_Permitido As Double) As Boolean
        Dim mBln As Boolean = False
        Try
            Dim mAplicar As Boolean = False
            mAplicar = Existe_Caja_Cierre_Faltante()
            '1. Verificar si existe
            'Cuando es un nuevo registro...!
            If Not mAplicar Then
                Dim mSqlInCaj As New TInsert(_Transaccion.Conexion)
                With mSqlInCaj
                    .Table = "Caja_Cierre_Faltante"
                    .Into("Emp_Id", New TValue(_Cols.Emp_id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_id))
                    .Into("Caja_Id", New TValue(_Cols.Caja_id))
                    .Into("Operacion_Id", New TValue(_Cols.Operacion_id))
                    .Into("Cierre_Id", New TValue(_Cols.Cierre_id))
                    .Into("Usuario_Id", New TValue(_Cols.Usuario_id))
                    .Into("Caja_Faltante", New TValue(pFaltante))
                    .Into("Caja_Faltante_Permitido", New TValue(pFaltante_Permitido))
                    ' The shortfall is marked for application only when it strictly exceeds the
                    ' allowance. For example, 15.00 against 10.00 stores True, while 10.00 against
                    ' 10.00 stores False.
                    .Into("Caja_Faltante_Aplicar", New TValue(pFaltante > pFaltante_Permitido))
                    ' New rows start unapplied, with Asiento_Id 0 and the current local time from
                    ' Now.
                    .Into("Caja_Faltante_Aplicado", New TValue(False))
                    .Into("Asiento_Id", New TValue(0))
                    .Into("Caja_Faltante_Fecha", New TValue(Now))

                    If .Execute Then
                        ' On success, _MsgError still receives the insert's MSG_Error value.
                        _MsgError = mSqlInCaj.MSG_Error
                        mBln = True
                    Else
                        Save_Msg(Me, mSqlInCaj.MSG_Error, "Insert")
                        _MsgError = mSqlInCaj.MSG_Error
                        mBln = False
                    End If
                End With
            Else
                ' An existing row counts as success without being changed.
                mBln = True
            End If

            Return mBln
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the shortfall row matching the company, branch, register, operation and closing in
    ''' _Cols; Usuario_Id is not part of the match. Returns False, with _MsgError set, on a failed
    ''' delete or an exception.
    ''' </summary>
    Public Function Eliminar_Cierre_Faltante() As Boolean
        Try
            Dim mSql As New TDelete(_Transaccion.Conexion)
            With mSql
                .Table = "Caja_Cierre_Faltante"
                ' These five keys are the same _Cols values that Almacenar_Cierre_Faltante writes.
                ' A row inserted by that method under the same _Cols values is therefore the one
                ' removed here.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Operacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
                .Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, mSql.MSG_Error, "Delete")
                    _MsgError = mSql.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
