' Exposes chart-of-accounts and cost-centre operations as thin wrappers around
' InterfazConta.TCatalogoConta and TCentroCostoConta, each built with the inherited transaction
' connection plus a second connection. Some methods validate pConexion and pass that same
' connection twice. Others open an ERP TTransaction as the second connection. Where several back
' ends exist, they load TParametrosGeneral from that ERP connection and branch on
' Interfaz_Financiera between the SIIGO/Contapyme/ContaSimpleWeb calls and the SAP calls. Every
' method closes the connections it used in Finally. Failures surface only through the return
' value: a message string, an error DataSet from GenereDSError, or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Each call stands alone: state lives only in the inherited _Transaccion connection and in
''' per-call locals, and that connection is closed at the end of every method, so no call can count
''' on it remaining open from an earlier one.
''' </summary>
Public Class TContabilidad
    Inherits TControlBusiness

    ''' <summary>
    ''' Hands the Contabilidad member of GalvoVel to TControlBusiness; _Transaccion, ValidarConexion
    ''' and GenereDSError used throughout this class all come from that base.
    ''' </summary>
    Sub New()
        MyBase.New(GalvoVel.Contabilidad)
    End Sub

    ''' <summary>
    ''' Returns an empty string on success; otherwise it returns the accessor's MSG_Error, the fixed
    ''' "Conexion invalid!" text, or the exception message, so callers test for an empty result.
    ''' </summary>
    Public Function CatalogoConta_Insert(pConexion As String, pDatos As AccesoTablas.TRegCatalogoConta) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                ' Passing the validated connection as both arguments means no ERP TTransaction is
                ' opened on this path.
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, _Transaccion.Conexion)
                oAcceso.Col = pDatos
                If Not oAcceso.Insert Then
                    result = oAcceso.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            ' Closes the base connection even when validation failed or Insert threw.
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' SAP variant of the insert: the accessor's second connection comes from a TTransaction built
    ''' for GalvoVel.ERP, and Insert_SAP replaces Insert; the return contract is the same
    ''' empty-string-on-success form.
    ''' </summary>
    Public Function CatalogoConta_InsertSAP(pConexion As String, pDatos As AccesoTablas.TRegCatalogoConta) As String
        Dim result As String = ""

        ' Created before Try, so an exception from the TTransaction constructor propagates to the
        ' caller instead of becoming the returned message, and the Finally below does not run for
        ' it.
        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col = pDatos
            If Not oAcceso.Insert_SAP Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            ' Both connections are closed in this order; an exception from the first Close would
            ' skip the second.
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Bulk form: the whole DataSet goes to Insert_SAP_Masivo in one call, so a single Boolean and
    ''' a single message stand for all of its rows.
    ''' </summary>
    Public Function CatalogoConta_InsertSAP_Masivo(pConexion As String, pDatos As DataSet) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            If Not oAcceso.Insert_SAP_Masivo(pDatos) Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same flow and return contract as CatalogoConta_Insert, with Modify as the accessor call on
    ''' the record copied into Col.
    ''' </summary>
    Public Function CatalogoConta_Update(pConexion As String, pDatos As AccesoTablas.TRegCatalogoConta) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, _Transaccion.Conexion)
                oAcceso.Col = pDatos
                If Not oAcceso.Modify Then
                    result = oAcceso.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only the ID is set on the accessor's own Col before Remove; pID goes through CStr because
    ''' Col.ID is filled with text elsewhere (pID As String in CatalogoConta_ListKey_Tipos), e.g. 42
    ''' becomes "42".
    ''' </summary>
    Public Function CatalogoConta_Delete(pConexion As String, pID As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, _Transaccion.Conexion)
                oAcceso.Col.ID = CStr(pID)
                If Not oAcceso.Remove Then
                    result = oAcceso.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the accessor's filled Col when ListKey succeeds; a false result, an invalid
    ''' connection and any exception all yield Nothing, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function CatalogoConta_ListKey(pConexion As String, pID As Long) As AccesoTablas.TRegCatalogoConta
        Dim result As AccesoTablas.TRegCatalogoConta = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, _Transaccion.Conexion)
                oAcceso.Col.ID = CStr(pID)
                If oAcceso.ListKey Then
                    result = oAcceso.Col
                End If
            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Every failing branch, including an invalid connection and an exception, wraps its message
    ''' with GenereDSError, so callers receive a DataSet in each of those cases and must inspect it
    ''' to detect an error.
    ''' </summary>
    Public Function CatalogoConta_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, _Transaccion.Conexion)
                ' On success oAcceso.Data is handed back as is, holding whatever List placed there
                ' for pParam.
                If oAcceso.List(pParam) Then
                    result = oAcceso.Data
                Else
                    result = GenereDSError(oAcceso.MSG_Error)
                End If
            Else
                result = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Picks the back end from Interfaz_Financiera read over the ERP connection. For SIIGO,
    ''' Contapyme or ContaSimpleWeb the company key is pCadena_Id; for SAP it is pEmp_id, and
    ''' pCadena_Id becomes an argument instead. For example, pCadena_Id = 3 and pEmp_id = 7 give
    ''' Empresa 3 on the first path, but Empresa 7 plus argument 3 on SAP.
    ''' </summary>
    Public Function Lista_Tipos_Ajuste(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            ' If the parameters fail to load, or the interface matches no Case, no branch runs and
            ' the method returns Nothing rather than an error DataSet.
            If oParam.Load Then
                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
                        oAcceso.Col.Empresa = pCadena_Id
                        If oAcceso.Lista_Tipos_Ajuste Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                    Case TTipoInterfaz.SAP
                        Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
                        oAcceso.Col.Empresa = pEmp_id
                        If oAcceso.Lista_Tipos_Ajuste_SAP(pCadena_Id) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If

                End Select
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Always takes the SAP-style form, with Empresa from pEmp_id and pCadena_Id as argument,
    ''' without loading parameters, so its behaviour does not depend on Interfaz_Financiera.
    ''' </summary>
    Public Function Lista_Tipos_Ajuste_Manual(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try
            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col.Empresa = pEmp_id
            If oAcceso.Lista_Tipos_Ajuste_Manual(pCadena_Id) Then
                result = oAcceso.Data
            Else
                result = GenereDSError(oAcceso.MSG_Error)
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The accessor is built once before the Select; SAP calls List_NivelesSAP and the other three
    ''' interfaces call List_Niveles with the same filter. A failed Load or an unmatched interface
    ''' leaves the result as Nothing.
    ''' </summary>
    Public Function CatalogoConta_List_Niveles(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        If oAcceso.List_Niveles(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                    Case TTipoInterfaz.SAP
                        If oAcceso.List_NivelesSAP(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                End Select
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' pCuenta is set for both back ends, but the keys differ: non-SAP looks up by Cuenta with
    ''' Empresa = pCadena, SAP with Empresa = pEmpresa and Cadena = pCadena. For example, pEmpresa =
    ''' 2 and pCadena = 5 give Empresa 5 on non-SAP, and Empresa 2 with Cadena 5 on SAP. Any
    ''' failure, including an exception, returns Nothing.
    ''' </summary>
    Public Function CatalogoConta_ListKey_Cuenta(pConexion As String, pCuenta As String, pEmpresa As Integer, pCadena As Integer) As AccesoTablas.TRegCatalogoConta
        Dim result As AccesoTablas.TRegCatalogoConta = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
                oAcceso.Col.Cuenta = pCuenta

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        oAcceso.Col.Empresa = pCadena
                        If oAcceso.ListKey_Cuenta Then
                            result = oAcceso.Col
                        End If
                    Case TTipoInterfaz.SAP
                        oAcceso.Col.Empresa = pEmpresa
                        oAcceso.Col.Cadena = pCadena

                        If oAcceso.ListKey_CuentaSAP Then
                            result = oAcceso.Col
                        End If
                End Select

            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' SAP-only lookup with no parameter load: ID, Empresa and Cadena together key
    ''' ListKey_Tipos_Ajuste_SAP, and the filled Col is returned on success, Nothing otherwise.
    ''' </summary>
    Public Function CatalogoConta_ListKey_Tipos(pConexion As String, pID As String, pEmpresa As Integer, pCadena As Integer) As AccesoTablas.TRegCatalogoConta
        Dim result As AccesoTablas.TRegCatalogoConta = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col.ID = pID
            oAcceso.Col.Empresa = pEmpresa
            oAcceso.Col.Cadena = pCadena

            If oAcceso.ListKey_Tipos_Ajuste_SAP Then
                result = oAcceso.Col
            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Writes pDatos through Modify_Tipo_Asientos with the ERP connection as second argument; it
    ''' returns an empty string on success, else the accessor or exception message.
    ''' </summary>
    Public Function CatalogoConta_Update_TipoAsiento(pConexion As String, pDatos As AccesoTablas.TRegCatalogoConta) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col = pDatos
            If Not oAcceso.Modify_Tipo_Asientos Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Counterpart of CatalogoConta_Update_TipoAsiento for new records, via
    ''' Insert_SAP_Tipo_Asiento.
    ''' </summary>
    Public Function CatalogoConta_Insert_TipoAsiento(pConexion As String, pDatos As AccesoTablas.TRegCatalogoConta) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col = pDatos
            If Not oAcceso.Insert_SAP_Tipo_Asiento Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Bulk insert of adjustment types from a DataSet; one message covers the whole set.
    ''' </summary>
    Public Function CatalogoConta_InsertSAPTipoAsiento_Masivo(pConexion As String, pDatos As DataSet) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)
            If Not oAcceso.Insert_SAP_Tipo_Asiento_Masivo(pDatos) Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same interface dispatch as CatalogoConta_List_Niveles, using List_Busqueda or
    ''' List_BusquedaSAP, and likewise returns Nothing when no branch runs.
    ''' </summary>
    Public Function CatalogoConta_List_Busqueda(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCatalogoConta(_Transaccion.Conexion, cnxcia.Conexion)

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        If oAcceso.List_Busqueda(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                    Case TTipoInterfaz.SAP
                        If oAcceso.List_BusquedaSAP(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                End Select
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

#Region "Centro de Costos"

    ''' <summary>
    ''' Cost-centre lookup mirroring CatalogoConta_ListKey_Cuenta: pCuenta fills Centro_Costo.
    ''' Non-SAP sets Empresa = pCadena and calls ListKey. SAP sets Empresa = pEmpresa and Cadena =
    ''' pCadena and passes pDimension to ListKey_SAP, so pDimension only matters on the SAP path.
    ''' </summary>
    Public Function CentroCostoConta_ListKey(pConexion As String, pCuenta As String, pEmpresa As Integer, pCadena As Integer, pDimension As Integer) As AccesoTablas.TRegCentroCosto
        Dim result As AccesoTablas.TRegCentroCosto = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)
                oAcceso.Col.Centro_Costo = pCuenta

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        oAcceso.Col.Empresa = pCadena
                        If oAcceso.ListKey Then
                            result = oAcceso.Col
                        End If
                    Case TTipoInterfaz.SAP
                        oAcceso.Col.Empresa = pEmpresa
                        oAcceso.Col.Cadena = pCadena
                        If oAcceso.ListKey_SAP(pDimension) Then
                            result = oAcceso.Col
                        End If
                End Select

            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' SAP-style cost-centre lookup that skips the parameter load, so Interfaz_Financiera is not
    ''' consulted and no dimension is passed.
    ''' </summary>
    Public Function CentroCostoConta_ListKey_Manual(pConexion As String, pCuenta As String, pEmpresa As Integer, pCadena As Integer) As AccesoTablas.TRegCentroCosto
        Dim result As AccesoTablas.TRegCentroCosto = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")
        Try

            Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col.Centro_Costo = pCuenta

            oAcceso.Col.Empresa = pEmpresa
            oAcceso.Col.Cadena = pCadena
            If oAcceso.ListKey_SAP_Manual Then
                result = oAcceso.Col
            End If


        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Dispatches on Interfaz_Financiera between List_Niveles and List_NivelesSAP on
    ''' TCentroCostoConta; a failed Load or an unmatched interface returns Nothing.
    ''' </summary>
    Public Function CentroCostoConta_List_Niveles(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        If oAcceso.List_Niveles(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                    Case TTipoInterfaz.SAP
                        If oAcceso.List_NivelesSAP(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                End Select
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Calls List_NivelesSAP_Manual directly, whatever interface is configured; failures become an
    ''' error DataSet.
    ''' </summary>
    Public Function CentroCostoConta_List_Niveles_Manual(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)
            If oAcceso.List_NivelesSAP_Manual(pParam) Then
                result = oAcceso.Data
            Else
                result = GenereDSError(oAcceso.MSG_Error)
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts one cost centre through Insert_SAP_CC; it returns an empty string on success.
    ''' </summary>
    Public Function CentroCostoConta_Insert_Manual(pConexion As String, pDatos As AccesoTablas.TRegCentroCosto) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try
            Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)
            oAcceso.Col = pDatos
            If Not oAcceso.Insert_SAP_CC Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Bulk cost-centre insert: the DataSet goes to Insert_SAP_CC_Masivo in one call, yielding one
    ''' message for the whole set.
    ''' </summary>
    Public Function CentroCostoConta_Insert_Masivo(pConexion As String, pDatos As DataSet) As String
        Dim result As String = ""

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)
            If Not oAcceso.Insert_SAP_CC_Masivo(pDatos) Then
                result = oAcceso.MSG_Error
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists names using the same interface dispatch as CentroCostoConta_List_Niveles, and likewise
    ''' returns Nothing when no branch runs.
    ''' </summary>
    Public Function CentroCostoConta_ListNombres(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Dim cnxcia As New TTransaction(GalvoVel.ERP.ToString, "")

        Try

            Dim oParam As New Welvavex.Parametros.TParametrosGeneral(cnxcia.Conexion)
            If oParam.Load Then
                Dim oAcceso As New InterfazConta.TCentroCostoConta(_Transaccion.Conexion, cnxcia.Conexion)

                Select Case oParam.Param.Interfaz_Financiera
                    Case TTipoInterfaz.SIIGO, TTipoInterfaz.Contapyme, TTipoInterfaz.ContaSimpleWeb
                        If oAcceso.List_Nombres(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                    Case TTipoInterfaz.SAP
                        If oAcceso.List_NombresSAP(pParam) Then
                            result = oAcceso.Data
                        Else
                            result = GenereDSError(oAcceso.MSG_Error)
                        End If
                End Select
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            cnxcia.Conexion.Close()
        End Try

        Return result
    End Function

#End Region

End Class
