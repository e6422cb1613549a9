Imports WELVAVEX.ControlBussness
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)> _
Public Class WCFPlanLealtad
    Implements IWCFPlanLealtad

    ''' <summary>
    ''' Metodo de registro del Socio
    ''' </summary>
    ''' <param name="pTarjeta">Numero de tarjeta a registrar</param>
    ''' <param name="pNombre">Nombre a Registrar</param>
    ''' <param name="pClave">Contraseña del cliente</param>
    ''' <param name="pCorreo">Correo electronico del socio</param>
    ''' <returns>resultado de Socio_Id = operacion OK</returns>
    Function Socio_Frecuente_Registro(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As String Implements IWCFPlanLealtad.Socio_Frecuente_Registro
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_Registro(pTarjeta, pNombre, pClave, pCorreo)
    End Function

    ''' <summary>
    ''' Metodo para el Registro Solo de E-Commerce
    ''' </summary>
    ''' <param name="pTarjeta">No_Usado</param>
    ''' <param name="pNombre">Nombre del Socio</param>
    ''' <param name="pClave">Password del Socio</param>
    ''' <param name="pCorreo">Correo electronico del socio</param>
    ''' <returns> Mensaje String</returns>
    Function Socio_Frecuente_Registro_Ecommerce(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As String Implements IWCFPlanLealtad.Socio_Frecuente_Registro_Ecommerce
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_Registro_Ecommerce(pTarjeta, pNombre, pClave, pCorreo)
    End Function

    ''' <summary>
    ''' Metodo de Registro retorna el ID del Socio
    ''' </summary>
    ''' <param name="pTarjeta">Tarjeta del Socio</param>
    ''' <param name="pNombre">Nombre del Socio a registrar</param>
    ''' <param name="pClave">Contraseña del Socio</param>
    ''' <param name="pCorreo">Correo electronico del socio</param>
    ''' <returns>Registro del Socio Frecuente retorna el ID del Socio</returns>
    Function Socio_Frecuente_Registro_ID(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As WELVAVEX.AccesoTablas.TRegSocioFrecuente Implements IWCFPlanLealtad.Socio_Frecuente_Registro_ID
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_RegistroID(pTarjeta, pNombre, pClave, pCorreo)
    End Function

    ''' <summary>
    ''' Metodo de Cambio de Contraseña del Socio Frecuente
    ''' </summary>
    ''' <param name="pConexion">Conexion del Socio</param>
    ''' <param name="pSocio_Id">ID del Socio Frecuente</param>
    ''' <param name="pClaveNueva">Nueva Contraseña del Socio</param>
    ''' <returns>Regresa la confirmacion del cambio de contraseña</returns>
    Function Socio_Frecuente_CambiarClave(pConexion As String, ByVal pSocio_Id As Long, ByVal pClaveNueva As String) As String Implements IWCFPlanLealtad.Socio_Frecuente_CambiarClave
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.Socio_Frecuente_CambiarClave(pConexion, pSocio_Id, pClaveNueva)
        Return Resultado
    End Function

    ''' <summary>
    ''' Metodo de Validación de Clave del Socio Frecuente
    ''' </summary>
    ''' <param name="pConexion">Conexion del Socio</param>
    ''' <param name="pSocio_Id">ID del Socio Frecuente</param>
    ''' <param name="pClave">Contraseña del Socio</param>
    ''' <returns>Regresa la confirmación de la contraseña del socio</returns>
    Function Socio_Frecuente_ValidaClave(pConexion As String, ByVal pSocio_Id As Long, ByVal pClave As String) As String Implements IWCFPlanLealtad.Socio_Frecuente_ValidaClave
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.Socio_Frecuente_ValidaClave(pConexion, pSocio_Id, pClave)
        Return Resultado
    End Function

    ''' <summary>
    ''' Metodo para retornar el Socio Frecuente cuando Google Cloud Connect utiliza el Campo Key
    ''' </summary>
    ''' <param name="Socio_Id">Usuario Registrado en el SQLCloud</param>
    ''' <returns>Retorna el Socio ID</returns>
    Function Socio_Frecuente_ListKey(ByVal Socio_Id As Long) As WELVAVEX.AccesoTablas.TRegSocioFrecuente Implements IWCFPlanLealtad.Socio_Frecuente_ListKey
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_ListKey(Socio_Id)
    End Function

    ''' <summary>
    ''' Obtener Datos del Socio Frecuente
    ''' </summary>
    ''' <param name="pID_Ingreso">ID del Socio Frecuente</param>
    ''' <param name="pClave">Contraseña del Socio Frecuente</param>
    ''' <returns>Datos del Socio Frecuente</returns>
    Function Socio_Frecuente_Ingreso(ByVal pID_Ingreso As String, ByVal pClave As String) As WELVAVEX.AccesoTablas.TRegSocioFrecuente Implements IWCFPlanLealtad.Socio_Frecuente_Ingreso
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_Ingreso(pID_Ingreso, pClave)
    End Function

    ''' <summary>
    ''' Obtener Datos del Socio Frecuente
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pID_Ingreso">ID del Socio Frecuente</param>
    ''' <param name="pClave">Contraseña del Socio Frecuente</param>
    ''' <returns>Datos del Socio Frecuente</returns>
    Function Socio_Frecuente_Ingreso_Ecommerce(ByVal pConexion As String, ByVal pID_Ingreso As String, ByVal pClave As String) As WELVAVEX.AccesoTablas.TRegSocioFrecuente Implements IWCFPlanLealtad.Socio_Frecuente_Ingreso_Ecommerce
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_Ingreso_Ecommerce(pID_Ingreso, pClave)
    End Function

    ''' <summary>
    ''' Validar el correo electrónico
    ''' </summary>
    ''' <param name="pCorreo">Correo a validar</param>
    ''' <returns>Resultado final</returns>
    Function Socio_Frecuente_ReiniciarClave(ByVal pCorreo As String) As WELVAVEX.AccesoTablas.TRegSocioFrecuente Implements IWCFPlanLealtad.Socio_Frecuente_ReiniciarClave
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_ReiniciarClave(pCorreo)
    End Function

    ''' <summary>
    ''' Consultas las tarjetas del cliente
    ''' </summary>
    ''' <param name="pConexion">Conexión asignada al cliente</param>
    ''' <param name="pSocio_Id">ID del Socio</param>
    ''' <returns>Retorna la lista de todas las tarjetas del Socio</returns>
    Function Socio_Frecuente_ConsultaTarjeta(pConexion As String, ByVal pSocio_Id As Long) As List(Of WELVAVEX.AccesoTablas.TRegSocioFrecuenteXTarjeta) Implements IWCFPlanLealtad.Socio_Frecuente_ConsultaTarjeta
        Dim Resultado As List(Of WELVAVEX.AccesoTablas.TRegSocioFrecuenteXTarjeta) = Nothing
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.Socio_Frecuente_ConsultaTarjeta(pConexion, pSocio_Id)
        Return Resultado
    End Function

    ''' <summary>
    ''' Consultar las Tarjetas Adicionales que se tengan en el modulo de Ecommerce
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pSocio_Id">ID del Socio Frecuente</param>
    ''' <param name="pTarjeta">Numero de Tarjeta a Buscar</param>
    ''' <returns>Resultado sobre las Tarjetas Adicionales</returns>
    Function Socio_Frecuente_TarjetaAdicional(pConexion As String, ByVal pSocio_Id As Long, ByVal pTarjeta As String) As List(Of WELVAVEX.AccesoTablas.TRegMonederoTarjetaPlanLealtad) Implements IWCFPlanLealtad.Socio_Frecuente_TarjetaAdicional
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_TarjetaAdicional(pConexion, pSocio_Id, pTarjeta)
    End Function

    ''' <summary>
    ''' Consultar tarjetas de un socio frecuente
    ''' </summary>
    ''' <param name="pSocio_Id">ID de la persona</param>
    Function Socio_Frecuente_ConsultaPrincipal(pConexion As String, ByVal pSocio_Id As Long) As WELVAVEX.AccesoTablas.TRegSocioFrecuenteXTarjeta Implements IWCFPlanLealtad.Socio_Frecuente_ConsultaPrincipal
        Dim Resultado As WELVAVEX.AccesoTablas.TRegSocioFrecuenteXTarjeta = Nothing
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.Socio_Frecuente_ConsultaPrincipal(pConexion, pSocio_Id)
        Return Resultado
    End Function

    ''' <summary>
    ''' Actualizar información de un socio
    ''' </summary>
    ''' <param name="pDatos">Información a actualizar</param>
    ''' <returns>Resultado final</returns>
    Function Socio_Frecuente_Modify(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegSocioFrecuente) As String Implements IWCFPlanLealtad.Socio_Frecuente_Modify
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Socio_Frecuente_Modify(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Actualiza los Datos del Socio Frecuente por el Ecommerce
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pSocio_Id">Socio Id a Actualizar</param>
    ''' <param name="pNommbre">Nombre del Socio</param>
    ''' <param name="pFecNacDia">Dia de su Fecha de Nacimiento</param>
    ''' <param name="pFecNacMes">Mes de su Fecha de Nacimiento</param>
    ''' <param name="pFecNacAno">Año de su Fecha de Nacimiento</param>
    ''' <param name="pFiltro1">Revista 1</param>
    ''' <param name="pFiltro2">Revista 2</param>
    ''' <returns>Resultado de la Actualizacion</returns>
    Function Socio_Frecuente_ActualizaDatosApp(pConexion As String, ByVal pSocio_Id As Integer, ByVal pNommbre As String, ByVal pFecNacDia As Integer, ByVal pFecNacMes As Integer, ByVal pFecNacAno As Integer, ByVal pFiltro1 As Integer, ByVal pFiltro2 As Integer) As String Implements IWCFPlanLealtad.Socio_Frecuente_ActualizaDatosApp
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.Socio_Frecuente_ActualizaDatosApp(pConexion, pSocio_Id, pNommbre, pFecNacDia, pFecNacMes, pFecNacAno, pFiltro1, pFiltro2)
        Return Resultado
    End Function



#Region "Generador Correos HTML"
    ''' <summary>
    ''' Generador Correos HTML
    ''' </summary>
    ''' <param name="pTipoEmail">Tipo de Correo</param>
    ''' <returns>HTML del correo</returns>
    Function General_HTML_Correo_Contactenos(ByVal pTipoEmail As Integer, ByVal pNombre As String, ByVal pAsunto As String, ByVal pCorreo As String, ByVal pMensaje As String) As String Implements IWCFPlanLealtad.General_HTML_Correo_Contactenos
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.General_HTML_Correo_Contactenos(pTipoEmail, pNombre, pAsunto, pCorreo, pMensaje)
        Return Resultado
    End Function

    ''' <summary>
    ''' Generador Correos HTML
    ''' </summary>
    ''' <param name="pTipoEmail">Tipo de Correo</param>
    ''' <param name="pSocio_Id">Numero del Socio</param>
    ''' <param name="pMensaje">Mensaje que se mandara</param>
    Function General_HTML_Correo_Reiniciar(ByVal pTipoEmail As Integer, ByVal pSocio_Id As Long, ByVal pMensaje As String) As String Implements IWCFPlanLealtad.General_HTML_Correo_Reiniciar
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.General_HTML_Correo_Reiniciar(pTipoEmail, pSocio_Id, pMensaje)
        Return Resultado
    End Function

    ''' <summary>
    ''' Generador Correos HTML
    ''' </summary>
    ''' <param name="pTipoEmail">Tipo de Correo</param>
    ''' <param name="pSocio_Id">Numero del Socio</param>
    ''' <param name="pMensaje">Mensaje que se mandara</param>
    ''' <param name="pAsunto">Asunto</param>
    ''' <returns>Resultado</returns>
    Function General_HTML_Correo_Registro(pTipoEmail As Integer, pSocio_Id As Long, pMensaje As String, ByVal pAsunto As String) As String Implements IWCFPlanLealtad.General_HTML_Correo_Registro
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Resultado = _Func.General_HTML_Correo_Registro(pTipoEmail, pSocio_Id, pMensaje, pAsunto)
        Return Resultado
    End Function

#End Region

#Region "Monedero - Tarjetas"

    ''' <summary>
    ''' Función para consultar el registro de una Monedero
    ''' </summary>
    ''' <param name="pTarjeta_Id">Numero de la tarjeta</param>
    ''' <returns>Resultado final del proceso.</returns>
    Function Monedero_Tarjeta_ListKey(pConexion As String, pTarjeta_Id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjetaPlanLealtad Implements IWCFPlanLealtad.Monedero_Tarjeta_ListKey
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_ListKey(pConexion, pTarjeta_Id)
    End Function

    ''' <summary>
    ''' Función para Consultar el saldo de una tarjeta Gifts Card
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pTarjeta_Id">Numero de la tarjeta</param>
    ''' <returns>Regresa un objeto de tipo TRegMonederoTarjetaPlanLealtad</returns>
    Function Monedero_Tarjeta_ConsultaGifsCard(pConexion As String, ByVal pTarjeta_Id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjetaPlanLealtad Implements IWCFPlanLealtad.Monedero_Tarjeta_ConsultaGifsCard
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Consulta_GifsCard(pConexion, pTarjeta_Id)
    End Function

    ''' <summary>
    ''' Función para Recargar una tarjeta Gifts Card
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pTarjeta_Id">Numero de la tarjeta</param>
    ''' <param name="pMonto">Monto a Recargar</param>
    ''' <returns>Resultado de la Recarga</returns>
    Function Monedero_Tarjeta_RecargaGifsCard(pConexion As String, ByVal pTarjeta_Id As String, ByVal pMonto As Double) As String Implements IWCFPlanLealtad.Monedero_Tarjeta_RecargaGifsCard
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_RecargaGifsCard(pConexion, pTarjeta_Id, pMonto)
    End Function

    ''' <summary>
    ''' Función para activar una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexión despues de identificada la empresa</param>
    ''' <param name="pEmp_Id">Numero de Empresa</param>
    ''' <param name="pPlan_Id">Identificador del Plan</param>
    ''' <param name="pRangoInicial">Numero de la tarjeta desde (sin verificador)</param>
    ''' <param name="pRangoFinal">Numero de la tarjeta hasta (sin verificador)</param>
    ''' <param name="pCategoria">Categoria del Monedero</param>
    ''' <param name="pDescripcion">Descripcion del Monedero</param>
    ''' <returns>Fecha de vencimiento del plan</returns>
    Function Monedero_Tarjeta_Activacion(pConexion As String, ByVal pEmp_Id As Integer, pPlan_Id As Integer, pRangoInicial As Integer, pRangoFinal As Integer, ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As String Implements IWCFPlanLealtad.Monedero_Tarjeta_Activacion
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Activacion(pConexion, pEmp_Id, pPlan_Id, pRangoInicial, pRangoFinal, pUsuario, pCategoria, pDescripcion)
    End Function

    Function Monedero_Tarjeta_Activacion_Monto(pConexion As String, ByVal pEmp_Id As Integer, pPlan_Id As Integer, pRangoInicial As Integer, pRangoFinal As Integer, pMonto As Integer, ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As String Implements IWCFPlanLealtad.Monedero_Tarjeta_Activacion_Monto
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Activacion_Monto(pConexion, pEmp_Id, pPlan_Id, pRangoInicial, pRangoFinal, pMonto, pUsuario, pCategoria, pDescripcion)
    End Function

    ''' <summary>
    ''' Función para abonar una bonificación a una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la Empresa</param>
    ''' <param name="pSuc_Id">Numero de la Sucursal</param>
    ''' <param name="pCaja_Id">Numero de la caja</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <param name="pTicket">Numero del ticket</param>
    ''' <param name="pProducto">Productos adquiridos</param>
    ''' <returns>Resultado final del proceso</returns>
    Function Monedero_Tarjeta_Bonifica(pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, ByVal pCaja_Id As Integer, pPlan_Id As Integer, pTarjeta As String, pTicket As Long, pProducto As List(Of WELVAVEX.AccesoTablas.ClsProducto)) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_Bonifica
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Bonifica(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto)
    End Function

    ''' <summary>
    ''' Función para Consultar la Bonificacion a una tarjeta de Cliente
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la Empresa</param>
    ''' <param name="pSuc_Id">Numero de la Sucursal</param>
    ''' <param name="pCaja_Id">Numero de la caja</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <param name="pTicket">Numero del ticket</param>
    ''' <param name="pProducto">Productos adquiridos</param>
    ''' <returns>Resultado final del proceso</returns>
    Function Consulta_Descuento_Monedero(pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, ByVal pCaja_Id As Integer, pPlan_Id As Integer, pTarjeta As String, pTicket As Long, pProducto As List(Of WELVAVEX.AccesoTablas.ClsProducto)) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Consulta_Descuento_Monedero
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Consulta_Descuento_Monedero(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto)
    End Function

    ''' <summary>
    ''' Función para reversar la bonificación a una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la Empresa</param>
    ''' <param name="pSuc_Id">Numero de la Sucursal</param>
    ''' <param name="pCaja_Id">Numero de la caja</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <param name="pTicket">Numero del ticket</param>
    ''' <param name="pProducto">Productos adquiridos</param>
    ''' <returns>Resultado finañ del proceso</returns>
    Function Monedero_Tarjeta_Reverso_Bonifica(pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, ByVal pCaja_Id As Integer, pPlan_Id As Integer, pTarjeta As String, pTicket As Long, pProducto As List(Of WELVAVEX.AccesoTablas.ClsProducto)) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_Reverso_Bonifica
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Reverso_Bonifica(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto)
    End Function

    ''' <summary>
    ''' Función para abonar el pago de puntos a una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pSuc_id">Numero de la sucursal</param>
    ''' <param name="pCaja_Id">Numero de la caja</param>
    ''' <param name="pTicket">Numero del ticket</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <param name="pReferencia">Numero de la referencia (Solo si es pago a terceros, de lo contrario se puede dejar vacio)</param>
    ''' <param name="pMonto">Monto a abonar</param>
    ''' <returns>Resultado final del proceso</returns>
    Function Monedero_Tarjeta_Pago(pConexion As String, ByVal pEmp_Id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pTicket As Long, pPlan_Id As Integer, pTarjeta As String, pReferencia As String, pMonto As Double, ByVal pUsuario As Integer) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_Pago
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Pago(pConexion, pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario)
    End Function

    Function Monedero_Tarjeta_PagoOC(pConexion As String, ByVal pEmp_Id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pTicket As Long, pPlan_Id As Integer, pTarjeta As String, pReferencia As String, pMonto As Double, ByVal pUsuario As Integer) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_PagoOC
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_PagoOC(pConexion, pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario)
    End Function

    ''' <summary>
    ''' Función para reversar una bonificación a una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pSuc_id">Numero de la sucursal</param>
    ''' <param name="pCaja_Id">Numero de la caja</param>
    ''' <param name="pTicket">Numero del ticket</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <param name="pReferencia">Numero de la referencia anteriormente utilizada</param>
    ''' <param name="pMonto">Monto a reversar</param>
    ''' <returns>Resultado final del proceso</returns>
    Function Monedero_Tarjeta_Reverso_Pago(pConexion As String, ByVal pEmp_Id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pTicket As Long, pPlan_Id As Integer, pTarjeta As String, pReferencia As String, pMonto As Double, ByVal pUsuario As Integer) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_Reverso_Pago
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Reverso_Pago(pConexion, pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario)
    End Function

    ''' <summary>
    ''' Función para obtener la lista de tarjetas según el plan
    ''' </summary>
    ''' <param name="pConexion">Conexión</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pMonedero_Id">ID del plan</param>
    ''' <returns>Lista de todas las tarjetas que pertenecen a un plan</returns>
    Function Monedero_Tarjeta_Lista_x_Plan(pConexion As String, ByVal pEmp_Id As Integer, pMonedero_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMonederoTarjetaPlanLealtad) Implements IWCFPlanLealtad.Monedero_Tarjeta_Lista_x_Plan
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Lista_x_Plan(pConexion, pEmp_Id, pMonedero_Id)
    End Function

    ''' <summary>
    ''' Función para reiniciar puntos de una lista de tarjetas de un plan
    ''' </summary>
    ''' <param name="pConexion">Conexión</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pMonedero_Id">ID del plan</param>
    ''' <param name="pListaTarjeta">Lista de tarjetas</param>
    ''' <returns>Resultado final del proceso (Cantidad de movimientos realizados)</returns>
    Function Monedero_Tarjeta_Reinicia_Tarjetas(pConexion As String, ByVal pEmp_Id As Integer, pMonedero_Id As Integer, pListaTarjeta As List(Of String), ByVal pUsuario As Integer) As String Implements IWCFPlanLealtad.Monedero_Tarjeta_Reinicia_Tarjetas
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Reinicia_Tarjetas(pConexion, pEmp_Id, pMonedero_Id, pListaTarjeta, pUsuario)
    End Function

    ''' <summary>
    ''' Función para Trasladar una lista de tarjetas al monedero seleccionado
    ''' </summary>
    ''' <param name="pConexion">Conexión</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pMonedero_Origen_Id"> ID del plan de origen</param>
    ''' <param name="pMonedero_Destino_Id"> ID del plan de destino</param>
    ''' <param name="pListaTarjeta">Lista de tarjetas</param>
    ''' <returns>Resultado final del proceso (Cantidad de tarjetas traladadas)</returns>
    Function Monedero_Tarjeta_Trasladar_Tarjetas(pConexion As String, ByVal pEmp_Id As Integer, pMonedero_Origen_Id As Integer, pMonedero_Destino_Id As Integer, pListaTarjeta As List(Of String)) As String Implements IWCFPlanLealtad.Monedero_Tarjeta_Trasladar_Tarjetas
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Trasladar_Tarjetas(pConexion, pEmp_Id, pMonedero_Origen_Id, pMonedero_Destino_Id, pListaTarjeta)
    End Function

    ''' <summary>
    ''' Función para Reiniciar una tarjeta
    ''' </summary>
    ''' <param name="pConexion">Conexión</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pPlan_Id">ID del plan</param>
    ''' <param name="pTarjeta">Numero de la tarjeta (con verificador)</param>
    ''' <returns>Resultado final del proceso</returns>
    Function Monedero_Tarjeta_Reinicio(pConexion As String, ByVal pEmp_Id As Integer, pPlan_Id As Integer, pTarjeta As String, ByVal pUsuario As Integer) As WELVAVEX.AccesoTablas.TRegMonederoTarjetasMov Implements IWCFPlanLealtad.Monedero_Tarjeta_Reinicio
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Monedero_Tarjeta_Reinicio(pConexion, pEmp_Id, pPlan_Id, pTarjeta, pUsuario)
    End Function

#End Region

#Region "Monderos"

    ''' <summary>
    ''' Función para obtener todas las planes de la empresa
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <returns>Lista de todos los planes</returns>
    Function MonederoPlan_Lista(pConexion As String, ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMonederoPlanLealtad) Implements IWCFPlanLealtad.MonederoPlan_Lista
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.MonederoPlan_Lista(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' Función para obtener todas las planes de la empresa segun el tipo de plan
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pTipoPLan_Id">Id de tipo de plan</param>
    ''' <returns>Lista de todos los planes</returns>
    Function MonederoPlan_Lista_x_TipoPLan(pConexion As String, ByVal pEmp_Id As Integer, pTipoPLan_Id As Integer, pConArticulos As Boolean) As List(Of WELVAVEX.AccesoTablas.TRegMonederoPlanLealtad) Implements IWCFPlanLealtad.MonederoPlan_Lista_x_TipoPlan
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.MonederoPlan_Lista_x_TipoPlan(pConexion, pEmp_Id, pTipoPLan_Id, pConArticulos)
    End Function

    ''' <summary>
    ''' Función para Anular un plan
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pTipoPLan_Id">Id de tipo de plan</param>
    ''' <returns>Resultado final del proceso</returns>
    Function MonederoPlan_Anular(pConexion As String, ByVal pEmp_Id As Integer, pTipoPLan_Id As Integer) As String Implements IWCFPlanLealtad.MonederoPlan_Anular
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.MonederoPlan_Anular(pConexion, pEmp_Id, pTipoPLan_Id)
    End Function

    ''' <summary>
    ''' Función para Vencer un plan
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Numero de la empresa</param>
    ''' <param name="pTipoPLan_Id">Id de tipo de plan</param>
    ''' <returns>Resultado final del proceso</returns>
    Function MonederoPlan_Vence(pConexion As String, ByVal pEmp_Id As Integer, pTipoPLan_Id As Integer) As String Implements IWCFPlanLealtad.MonederoPlan_Vence
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.MonederoPlan_Vence(pConexion, pEmp_Id, pTipoPLan_Id)
    End Function
#End Region

#Region "Filtros"

    ''' <summary>
    ''' Función para obtener la lista de los filtros
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <returns>Lista de filtros</returns>
    Function Filtro_Lista(pConexion As String) As WELVAVEX.AccesoTablas.TRegListaFiltro Implements IWCFPlanLealtad.Filtro_Lista
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro_Lista(pConexion)
    End Function

#Region "Filtro 1"
    Function Filtro1_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro1_Insert
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro1_Insert(pConexion, pDatos)
    End Function

    Function Filtro1_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro1_Update
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro1_Update(pConexion, pDatos)
    End Function

    Function Filtro1_Delete(pConexion As String, pFiltro_Id As Integer) As String Implements IWCFPlanLealtad.Filtro1_Delete
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro1_Delete(pConexion, pFiltro_Id)
    End Function
#End Region

#Region "Filtro 2"
    Function Filtro2_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro2_Insert
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro2_Insert(pConexion, pDatos)
    End Function

    Function Filtro2_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro2_Update
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro2_Update(pConexion, pDatos)
    End Function

    Function Filtro2_Delete(pConexion As String, pFiltro_Id As Integer) As String Implements IWCFPlanLealtad.Filtro2_Delete
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro2_Delete(pConexion, pFiltro_Id)
    End Function
#End Region

#Region "Filtro 3"
    Function Filtro3_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro3_Insert
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro3_Insert(pConexion, pDatos)
    End Function

    Function Filtro3_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro3_Update
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro3_Update(pConexion, pDatos)
    End Function

    Function Filtro3_Delete(pConexion As String, pFiltro_Id As Integer) As String Implements IWCFPlanLealtad.Filtro3_Delete
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro3_Delete(pConexion, pFiltro_Id)
    End Function
#End Region

#Region "Filtro 4"
    Function Filtro4_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro4_Insert
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro4_Insert(pConexion, pDatos)
    End Function

    Function Filtro4_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro4_Update
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro4_Update(pConexion, pDatos)
    End Function

    Function Filtro4_Delete(pConexion As String, pFiltro_Id As Integer) As String Implements IWCFPlanLealtad.Filtro4_Delete
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro4_Delete(pConexion, pFiltro_Id)
    End Function
#End Region

#Region "Filtro 5"
    Function Filtro5_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro5_Insert
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro5_Insert(pConexion, pDatos)
    End Function

    Function Filtro5_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegFiltro) As String Implements IWCFPlanLealtad.Filtro5_Update
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro5_Update(pConexion, pDatos)
    End Function

    Function Filtro5_Delete(pConexion As String, pFiltro_Id As Integer) As String Implements IWCFPlanLealtad.Filtro5_Delete
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Filtro5_Delete(pConexion, pFiltro_Id)
    End Function
#End Region
#End Region

#Region "Parametro del Sistema"

    ''' <summary>
    ''' Función para guardar los parametros generales del sistema
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pDatos">Información a actualizar</param>
    ''' <returns>Resultado final</returns>
    Function ParametroGeneral_Save(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegParamGeneralesPL) As String Implements IWCFPlanLealtad.ParametroGeneral_Save
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.ParametroGeneral_Save(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Función para obtener los parametros generales del sistema
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <returns>Lista de todos los parametros generales del sistema</returns>
    Function ParametroGeneral_List(pConexion As String) As WELVAVEX.AccesoTablas.TRegParamGeneralesPL Implements IWCFPlanLealtad.ParametroGeneral_List
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.ParametroGeneral_List(pConexion)
    End Function

    Function ParametroGeneral_SetFiltroMenu(pConexion As String, pFiltro As String, pFiltroMenu As String) As String Implements IWCFPlanLealtad.ParametroGeneral_SetFiltroMenu
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.ParametroGeneral_SetFiltroMenu(pConexion, pFiltro, pFiltroMenu)
    End Function

    ''' <summary>
    ''' Aumentar el documento
    ''' </summary>
    ''' <param name="pConexion">Conexion del cliente</param>
    Function Aumento_Documento(pConexion As String) As String Implements IWCFPlanLealtad.Aumento_Documento
        Dim _Func As New WELVAVEX.ControlBussness.TPlanLealtad
        Return _Func.Aumento_Documento(pConexion)
    End Function
#End Region

End Class
