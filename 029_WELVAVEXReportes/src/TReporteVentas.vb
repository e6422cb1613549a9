' Lists the sales report kinds, grouped by inline comments into sales, Apartados, Productos,
' Clientes, Caja and Contabilidad reports.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Newtonsoft.Json

''' <summary>
''' Members have no explicit values, so they number from 0 in declaration order; inserting one
''' shifts every later value.
''' </summary>
Public Enum TReporteVentas
    CorteVentas
    VentasXHora
    VentasXVendedor
    VentasConDescuento
    VentasXPromocion
    'Apartados
    ApartadosConSaldo
    ApartadosVencidos
    ApartadosAVencer
    'Productos
    VentasXCategoria
    VentasXSubcategoria
    VentasXDepartamento
    VentasXMarca
    VentasXProveedor
    VentasXArticulo
    'Clientes 
    ClientesXHora
    ListaClientes
    ClientesAtendidosXSucursal
    'Caja
    VentasXCaja
    'Contabilidad
    CostoDeVentas
    UtilidadesXCategoria
    UtilidadesXSubcategoria
    UtilidadadesXDepartamento
    UtilidadesXCategoriaDetallado
    UtilidadesXSubcategoriaDetallado
    UtilidadadesXDepartamentoDetallado

End Enum
