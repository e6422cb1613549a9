Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

Public Enum EReciboTipo
    Cliente
    Cuenta
    Vendedor
End Enum

Public Enum EEstado_Orden
    PENDIENTES
    RUTA
    TERMINADAS
End Enum

Public Enum EReciboFormaPago
    Efectivo
    Cheque
    Transferencia
    Tarjeta
End Enum

Public Enum EReciboDetalleTipoDocumento
    ''' <summary>
    ''' Explicit value, unlike the other receipt codes, so it stays 13 whatever members are added.
    ''' </summary>
    Factura = 13
End Enum

''' <summary>
''' The first four members have the same names and values, 0 to 3, as EReciboFormaPago.
''' </summary>
Public Enum EReciboCuentasContables
    Efectivo
    Cheque
    Transferencia
    Tarjeta
    CuentaBancariaDeposito
    Comision
    Retension
End Enum

Public Enum EstadoIncidencia
    Ingreso
    Salida
End Enum

Public Enum EmailFormat
    Html
    Text
End Enum

Public Enum TSubTipoConsecutivo
    TC
    FC
    CF
    ND
    NC
    AN
End Enum

'07/10/2014
Public Enum TTipoCalculoPrecio
    Precio_Fijo
    Costo_Desc_PP
    Costo_Desc
    Costo
End Enum

'Tipos de parametros para llenar objetos sin reflection (aún)
Public Enum TParam
    ''' <summary>
    ''' Values run from 0 by position, so inserting a member shifts every later value.
    ''' </summary>
    Codigo
    Nombre
    Empresa
    Sucursal
    EmpresaSucursal
    Tipo_Suma_Resta
    Tipo_Traslado
    Tipo_Costo
    Tipo_Suma
    Tipo_Resta
    Ninguno
    AcceptCheques
    TipoElemento
    Estado
    Cliente
    Ruta
    CEDI
    SubPedido
    Comision
    Activo
    Frecuente
    Impreso
    Preparado
    Local
    Exterior
    Articulo
    Tecnico
    CadenayNombre
    Recurso
    Casa
    Categoria
    SubCategoria
    Cadena
    Rol
    Autorizador
    PorProveedor
    TipoCliente
    TipoClienteyNombre
    IdyNombre
    IdyCadena
    NombreExacto = 39
    CodigoExacto
    Id = Codigo
End Enum


Public Enum TTipoAnalisisCajas
    Activas_Abiertas_Offline
    Activas_Cerradas
    Activas_Abiertas_Online
    Inactivas
End Enum

Public Enum TTMes
    ''' <summary>
    ''' Ninguno takes 0, so each month's value equals its month number, e.g. Marzo = 3.
    ''' </summary>
    Ninguno
    Enero
    Febrero
    Marzo
    Abril
    Mayo
    Junio
    Julio
    Agosto
    Septiembre
    Octubre
    Noviembre
    Diciembre
End Enum

Public Enum OrigenDescuento As Integer
    ''' <summary>
    ''' 0 is also the default of an unset field of this type.
    ''' </summary>
    No_Tipificado = 0

    Programas_Descuento = 1 'Java compatibility reserved.

    Descuento_Linea = 2 'Desc_v_Linea, master + detalle, IMPORTANTE! Java usa +2, Descuentos Lugares.
    Descuento_Documento = 3 'Desc_DV_Doc, master + detalle, IMPORTANTE! Java usa +2, Descuentos Lugares.
    Descuento_Cliente = 4 'DescuentoVenta_Cliente, master + detalle.
    Descuento_PromocionCupon = 5
    Descuento_Laboratorio = 6
    Descuento_Venta_Bajo_Costo = 7
    Descuento_Lealtad = 8 'Desc_v_Lealtad, solamente master, detalle a nivel de Cliente - Cadena - MarcaItem - si se integra WELVAVEX.Polizas.
End Enum

Public Enum TFacturaClase
    Normal = 0
    Servicio = 1
    ''' <summary>
    ''' Values 2 and 3 have no member.
    ''' </summary>
    DescLaboratorio = 4
End Enum

Public Enum TCampoCustomTables
    ''' <summary>
    ''' Starting at 1 leaves 0, the default value, without a member.
    ''' </summary>
    Articulo = 1
    Cliente
    Proveedor
End Enum

Public Enum TFormatoPais
    CostaRica
    ElSalvador
    Guatemala
    Honduras
    Nicaragua
End Enum

End Namespace
