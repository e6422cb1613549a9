' Builds and runs cash-register closing queries for the TOperacionCaja table manager.
' obtenerDocumentosDeCierre_X joins ticket headers and invoice headers of one closing and returns
' them in a new DataSet, leaving the object's own _Data alone. ListCierres_X and ListCierres_Z
' instead load their rows into the shared _Data, set _Eof and reset _Cols. All three record
' failures through Save_Msg. The list methods call Clear before adding their table, so each call
' replaces whatever an earlier list left in _Data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Catalogos.Catalogos
Imports WELVAVEX.MENSAJES
Imports System.Data

Partial Public Class TOperacionCaja
    Inherits TManagerTable


#Region "Funciones propias"
    ''' <summary>
    ''' Returns a DataSet with a single table holding the union of ticket and invoice headers for
    ''' one closing, or Nothing when the query fails or throws.
    ''' </summary>
    Function obtenerDocumentosDeCierre_X(ByVal pEmpID As Integer, ByVal pCadenaID As Integer, ByVal pSucID As Integer, ByVal pCajaID As Integer, ByVal pCierreID As Integer) As DataSet
        Try

            ' Stores the branch and register on the shared _Cols state as a side effect; the
            ' queries below take the parameters directly.
            _Cols.Suc_id = pSucID
            _Cols.Caja_id = pCajaID

            Dim mData As New DataSet
            Dim mSql As New TUnion(_Transaccion.Conexion)

            Dim Qr1 As New TQuery(_Transaccion.Conexion)
            Dim Qr2 As New TQuery(_Transaccion.Conexion)

            ' Net amount is gravado minus discount, Venta adds exento, and Total adds tax. For
            ' example, gravado 100, discount 10, exento 20 and tax 13 give VentaTotal 90, Venta
            ' 110 and Total 123.
            Dim VentaTotal As New TExpOperation(New TField("FE", "Factura_Gravado_Bruto"), OperacionExp.Resta, New TField("FE", "Factura_Descuento"))
            Dim Venta As New TExpOperation(New TField("FE", "Factura_Exento_Bruto"), OperacionExp.Suma, VentaTotal, "Venta")
            Dim Total As New TExpOperation(Venta, OperacionExp.Suma, New TField("FE", "Factura_Impuesto"), "Total")

            ' The ticket half of the union. SubDocumento is joined on company, document type and
            ' subdocument, which supplies the consecutive type shown as SubDoc_Tipo.
            With Qr1
                .Selected(New TField("S", "SubDoc_Tipo_Consecutivo", "SubDoc_Tipo"))
                .Selected(New TField("FE", "Emp_id", "Emp_id"))
                .Selected(New TField("FE", "Suc_Id", "Suc_Id"))
                .Selected(New TField("FE", "TipoDoc_Id", "TipoDoc_Id"))
                .Selected(New TField("FE", "Caja_Id", "Caja_Id"))
                .Selected(New TField("FE", "Factura_Id", "Factura_Id"))
                .Selected(New TField("FE", "Factura_Numero", "FNumero"))
                .Selected(Venta)
                .Selected(New TField("FE", "Factura_Impuesto", "Impuesto"))
                .Selected(Total)
                .From(New TFrom("Ticket_encabezado", "FE", True))
                .From(New TFrom("SubDocumento", "S", True))
                .Where(New TField("FE", "Emp_Id"), , New TValue(pEmpID))
                .Where(New TField("FE", "Suc_Id"), , New TField(pSucID))
                .Where(New TField("FE", "Caja_Id"), , New TField(pCajaID))
                .Where(New TField("FE", "Cierre_Id"), , New TField(pCierreID))
                .Where(New TField("S", "Emp_id"), , New TField("FE", "Emp_id"))
                .Where(New TField("S", "Doc_id"), , New TField("FE", "TipoDoc_id"))
                .Where(New TField("S", "SubDoc_id"), , New TField("FE", "SubDoc_id"))
                ' Leaves out headers whose subdocument consecutive type is in the listed set. Qr2
                ' repeats the same filter so both halves select the same kind of documents.
                .Where(New TField("S", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.No_En, New TConjunto("'TC','CF','FC','NC','ND'"))
            End With


            ' The invoice half must select the same columns in the same order and with the same
            ' aliases as Qr1, otherwise the union cannot align them. It reuses the Venta and Total
            ' expressions built above.
            With Qr2
                .Selected(New TField("S", "SubDoc_Tipo_Consecutivo", "SubDoc_Tipo"))
                .Selected(New TField("FE", "Emp_id", "Emp_id"))
                .Selected(New TField("FE", "Suc_Id", "Suc_Id"))
                .Selected(New TField("FE", "TipoDoc_Id", "TipoDoc_Id"))
                .Selected(New TField("FE", "Caja_Id", "Caja_Id"))
                .Selected(New TField("FE", "Factura_Id", "Factura_Id"))
                .Selected(New TField("FE", "Factura_Numero", "FNumero"))
                .Selected(Venta)
                .Selected(New TField("FE", "Factura_Impuesto", "Impuesto"))
                .Selected(Total)
                .From(New TFrom("Factura_encabezado", "FE", True))
                .From(New TFrom("SubDocumento", "S", True))
                .Where(New TField("FE", "Emp_Id"), , New TValue(pEmpID))
                .Where(New TField("FE", "Suc_Id"), , New TField(pSucID))
                .Where(New TField("FE", "Caja_Id"), , New TField(pCajaID))
                .Where(New TField("FE", "Cierre_Id"), , New TField(pCierreID))
                .Where(New TField("S", "Emp_id"), , New TField("FE", "Emp_id"))
                .Where(New TField("S", "Doc_id"), , New TField("FE", "TipoDoc_id"))
                .Where(New TField("S", "SubDoc_id"), , New TField("FE", "SubDoc_id"))
                .Where(New TField("S", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.No_En, New TConjunto("'TC','CF','FC','NC','ND'"))
            End With


            ' Tickets are added first and invoices second.
            mSql.AddSql(Qr1)
            mSql.AddSql(Qr2)

            If mSql.Open Then

                ' Only the union result goes into the returned DataSet; _Data and _Eof are not
                ' touched by this method.
                mData.Tables.Add(mSql.Data)
                Return mData
            Else
                ' On failure the error is both logged and kept in _MsgError for the caller.
                Call Save_Msg(mSql.MSG_Error)
                _MsgError = mSql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            ' In this path only Save_Msg records the exception; _MsgError keeps its previous
            ' value.
            Call Save_Msg(ex.Message, ex.Source)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the closings of one company and branch that are in state CLOSE and not yet assigned to
    ''' a Z closing (Cierre_Z_id 0). Returns True and fills _Data on success.
    ''' </summary>
    Function ListCierres_X(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            ' Caja and Usuario display the id joined to the name with " - ", for example register
            ' 3 named Principal gives "3 - Principal".
            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), New TField("C", "Caja_Nombre"), "Caja", " - ")
            Dim Usuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), New TField("B", "Usuario_Nombre"), "Usuario", " - ")
            With mSql

                .Selected(New TField("A", "Operacion_Id", "Operacion_Id"))
                .Selected(New TField("A", "Cierre_id", "Cierre_id"))
                .Selected(New TDateTOString(New TField("A", "Cierre_Fecha_Cierre"), FormatoFechas.YYYYMMddHHmmss, "Fecha"))
                .Selected(Caja)
                .Selected(Usuario)
                .Selected(New TField("A", "Cierre_Estado", "Estado"))

                .From(New TFrom("Caja_Cierre", "A", True))
                .From(New TFrom("Seg_Usuario", "B", True))
                .From(New TFrom("Caja", "C", True))

                ' Seg_Usuario and Caja are joined through the closing's user, company, branch and
                ' register, so a closing without a matching user or register row is not listed.
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("B", "Usuario_Id"), , New TField("A", "Usuario_Id"))
                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("C", "Caja_Id"), , New TField("A", "Caja_Id"))
                .Where(New TField("A", "Cierre_Z_id"), , New TValue("0"))
                .Where(New TField("A", "Cierre_Estado"), , New TValue("CLOSE"))

                ' Rows come grouped by register and, within each register, in closing time order.
                .OrdenBy("A", "Caja_id")
                .OrdenBy("A", "Cierre_Fecha_Cierre")
                ' _Eof is True when no rows came back. Clear runs before the new table is added,
                ' so _Data holds only this result, and _Cols.Initialize resets the column state
                ' for the new list.
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Call Save_Msg(.MSG_Error)
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch err As Exception
            Call Save_Msg(err.Message, err.Source)
            _MsgError = err.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists Z closings of one company and branch made in the current calendar year and month that
    ''' are not yet part of a monthly closing (Cierre_Z_Mensual_id 0).
    ''' </summary>
    Function ListCierres_Z(ByVal Param As ParamFilter) As Boolean
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), New TField("C", "Caja_Nombre"), "Caja", " - ")
            Dim Usuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), New TField("B", "Usuario_Nombre"), "Usuario", " - ")
            With mSql
                .Selected(New TField("A", "Cierre_id", "Cierre_id"))
                .Selected(New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMddHHmmss, "Fecha"))
                ' Year and month are returned as separate columns alongside the formatted date.
                .Selected(New TDatePart(New TField("A", "Cierre_Fecha"), PartOfDate.YYYY, "Fecha_Anio"))
                .Selected(New TDatePart(New TField("A", "Cierre_Fecha"), PartOfDate.MM, "Fecha_Mes"))
                .Selected(Caja)
                .Selected(Usuario)
                .From(New TFrom("Caja_Cierre_Z", "A", True))
                .From(New TFrom("Seg_Usuario", "B", True))
                .From(New TFrom("Caja", "C", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("B", "Usuario_Id"), , New TField("A", "Usuario_Id"))
                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("C", "Caja_Id"), , New TField("A", "Caja_Id"))
                ' The month filter compares date parts of Cierre_Fecha with Now formatted as text.
                ' In March of a given year the comparison is against that year and "03", so it
                ' always follows the clock of the machine running this code.
                .Where(New TDatePart(New TField("Cierre_Fecha"), PartOfDate.YYYY, ""), , New TValue(Now.ToString("yyyy")))
                .Where(New TDatePart(New TField("Cierre_Fecha"), PartOfDate.MM, ""), , New TValue(Now.ToString("MM")))
                .Where(New TField("A", "Cierre_Z_Mensual_id"), , New TValue("0"))

                .OrdenBy("A", "Caja_id")
                .OrdenBy("A", "Cierre_Fecha")
                ' Same success handling as ListCierres_X: _Eof reflects an empty result, and _Data
                ' is replaced by this table.
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Call Save_Msg(.MSG_Error)
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch err As Exception
            ' Unlike obtenerDocumentosDeCierre_X, this exception path also stores the message in
            ' _MsgError.
            Call Save_Msg(err.Message, err.Source)
            _MsgError = err.Message
            Return False
        End Try
    End Function

#End Region

End Class
